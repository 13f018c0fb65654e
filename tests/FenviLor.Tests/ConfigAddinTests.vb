''' <summary>
''' The settings dialog with its outside parts, opened as the start opens it: the server detect
''' (answered by the discovery stand-in on 127.0.0.1) and a CRM integration through the contacts
''' add-in that the build puts beside the program (addinContacts.dll).
''' </summary>
Public Class ConfigAddinTests

  ''' <summary>
  ''' The add-in's contacts file holds two contacts: one with first and last names, one with only a
  ''' display name. Each work number is written with a space, so a search typed without the space
  ''' shows that the add-in compares numbers apart from their spacing.
  ''' </summary>
  Private Const ContactsXml As String =
    "<Contacts><Contact><Id>C1</Id><FirstName>Ava</FirstName><LastName>Morris</LastName><Telephone><Work>01632 960501</Work></Telephone></Contact>" &
    "<Contact><Id>C2</Id><DisplayName>Brook Surgery</DisplayName><Telephone><Work>01632 960502</Work></Telephone></Contact></Contacts>"

  <Fact>
  Public Sub DetectFillsInTheAddressOfTheServerThatAnswers()
    Fixture.SignIn()
    Common.SaveSetting("Machine\DetectAddress", "127.0.0.1")
    RunDialog(Sub(f)
                Dim txtServer As Control = Find(f, "setServer")
                txtServer.Text = ""
                CType(Find(f, "setServerDetect"), Button).PerformClick()
                ' The detect answers after the click has returned, so the box is polled until
                ' something is filled in, not read straight away.
                WaitFor(Function() Len(txtServer.Text) > 0)
                Assert.Equal("127.0.0.1", txtServer.Text)
              End Sub)
  End Sub

  <Fact>
  Public Sub TestSearchFindsTheNumberInTheAddinsContactsAndShowsTheContact()
    Fixture.SignIn()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "Contacts.xml")
    ' Written into the fixture's folder before the dialog opens, so the add-in is given a file it
    ' can read.
    IO.File.WriteAllText(sFile, ContactsXml)
    RunDialog(Sub(f)
                ChooseAddin(f, sFile)
                Find(f, "setAppTestTel").Text = "01632960501"
                CType(Find(f, "setAppTestSearch"), Button).PerformClick()
                Assert.True(Find(f, "setAppTestResult").Text.Contains("LastName=Morris"), Find(f, "setAppTestResult").Text)

                CType(Find(f, "setAppTestShow"), Button).PerformClick()
                Dim fContact As Form = Nothing
                ' The Show click opens the contact window without handing it back, so it is found
                ' by its form name among the open forms, polling until it appears.
                WaitFor(Function()
                          For Each fOpen As Form In Application.OpenForms
                            If fOpen.Name = "ContactsFileContact" Then fContact = fOpen
                          Next
                          Return fContact IsNot Nothing
                        End Function)
                Assert.NotNull(fContact)
                ' The window's title joins the matched contact's first and last names. It is
                ' closed here so it stays open neither into the dialog's close nor into later
                ' tests.
                Assert.Equal("Ava Morris", fContact.Text)
                fContact.Close()
              End Sub)
  End Sub

  <Fact>
  Public Sub TestSearchOnAContactsFileThatCannotBeReadSaysSoAndOffersNoContact()
    Fixture.SignIn()
    RunDialog(Sub(f)
                ' A path that is never written, so the add-in's read fails. The result must say
                ' so, and Show stays disabled because no contact was found.
                ChooseAddin(f, IO.Path.Combine(Fixture.Folder, "Missing.xml"))
                Find(f, "setAppTestTel").Text = "01632960501"
                CType(Find(f, "setAppTestSearch"), Button).PerformClick()
                Assert.True(Find(f, "setAppTestResult").Text.Contains("cannot be read"), Find(f, "setAppTestResult").Text)
                Assert.False(Find(f, "setAppTestShow").Enabled)
              End Sub)
  End Sub

End Class

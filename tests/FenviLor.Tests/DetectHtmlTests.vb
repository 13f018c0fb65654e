''' <summary>
''' The recording wizard (frmRecDetect) on open pages of the browser stand-in and on this program's
''' windows, the template pages of HtmlFile, the skinned border (frmOuter), the labelled input
''' (ctlInput) and the built-in pictures when no branding is loaded.
''' </summary>
Public Class DetectHtmlTests

  Private Const Pages As String =
    "<Pages><Page Url=""http://127.0.0.1/crm/payment.aspx?id=7"" Title=""Card payment"">" &
    "<Page Url=""http://127.0.0.1/crm/cardframe.aspx"" Title=""Card number"" /></Page>" &
    "<Page Url=""http://127.0.0.1/news/"" Title=""News"" Busy=""true"" /></Pages>"

  Private Const Calls As String =
    "<Form><Calls><Call><Number>201</Number><Duration>30</Duration></Call><Call><Number>202</Number><Duration>90</Duration></Call>" &
    "<Call><Number>203</Number><Duration>60</Duration></Call></Calls></Form>"

  '--- the recording wizard

  <Fact>
  Public Sub WizardDetectsAnOpenPageAndFrameAndReturnsItAsAnInternetRule()
    ' The script picks the second starting option and moves two pages on to the page list, selects
    ' entry 1 (the nested frame page), checks that its path alone reaches txtPage, then presses
    ' Next twice more to finish.
    Dim xResult As dbResult = RunWizardOnPages(Sub(f)
                                                 Check(f, "iniRadio2")
                                                 Click(f, "btnNext")
                                                 Click(f, "btnNext")
                                                 Dim lst As ListBox = CType(Find(f, "List"), ListBox)
                                                 ' The list can still be filling when the script
                                                 ' reaches this page, so the script waits for two
                                                 ' entries before it asserts the exact count.
                                                 WaitFor(Function() lst.Items.Count >= 2)
                                                 Assert.Equal(2, lst.Items.Count)
                                                 lst.SelectedIndex = 1
                                                 Click(f, "btnNext")
                                                 Assert.Equal("/crm/cardframe.aspx", Find(f, "txtPage").Text)
                                                 Click(f, "btnNext")
                                                 Click(f, "btnNext")
                                               End Sub)
    Assert.True(xResult.Success)
    Assert.Equal("127.0.0.1", xResult.Packet.Value("Add\Internet\Application"))
    Assert.Equal("/crm/cardframe.aspx", xResult.Packet.Value("Add\Internet\Form"))
    Assert.Equal("Card number", xResult.Packet.Value("Add\Internet\Title"))
    Assert.Equal("1", xResult.Packet.Value("Modify\MuteOn"))
  End Sub

  <Fact>
  Public Sub WizardDragTargetReadsTheWindowOfThisProgramUnderIt()
    ' The target form sits at fixed screen bounds and is shown before the wizard opens, so the
    ' cursor can be moved over its text box during the drag.
    Dim fTarget As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = New Drawing.Rectangle(600, 100, 300, 120), .Text = "Payment"}
    Dim txtCard As New TextBox With {.Location = New Drawing.Point(10, 10), .Width = 200, .Text = "4111 1111"}
    fTarget.Controls.Add(txtCard)
    fTarget.Show()
    Dim xResult As dbResult
    ' Finally closes the target form even when the wizard or its script fails.
    Try
      xResult = RunWizard(Sub(f)
                            Check(f, "iniRadio3")
                            Click(f, "btnNext")
                            Dim picTarget As Control = Find(f, "setDialAppDrag")
                            ' All three mouse events share these arguments with zero coordinates;
                            ' the test moves the real cursor instead, so the drag target must read
                            ' the screen position rather than the event's.
                            Dim e As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
                            Raise(picTarget, "OnMouseDown", e)
                            Cursor.Position = txtCard.PointToScreen(New Drawing.Point(5, 5))
                            ' The cursor move may not show up in Control.MousePosition at once, so
                            ' the script waits until it matches before raising the move and
                            ' release.
                            WaitFor(Function() Control.MousePosition = txtCard.PointToScreen(New Drawing.Point(5, 5)))
                            Raise(picTarget, "OnMouseMove", e)
                            Raise(picTarget, "OnMouseUp", e)
                            Click(f, "btnNext")
                            Click(f, "btnNext")
                          End Sub)
    Finally
      fTarget.Close()
    End Try
    Assert.True(xResult.Success)
    ' The rule records the control's type name as Form, its text as Title and a non-empty
    ' Application.
    Assert.Equal("System.Windows.Forms.TextBox", xResult.Packet.Value("Add\Windows\Form"))
    Assert.Equal("4111 1111", xResult.Packet.Value("Add\Windows\Title"))
    Assert.True(Len(xResult.Packet.Value("Add\Windows\Application")) > 0)
  End Sub

  <Fact>
  Public Sub WizardCustomApplicationPageClosesWithNoRule()
    ' The first Next runs without choosing an option, so the wizard's default choice is used;
    ' infRadio2 then leads to a page naming PhoneHelper.exe, and finishing there leaves Add empty.
    Dim xResult As dbResult = RunWizard(Sub(f)
                                          Click(f, "btnNext")
                                          Check(f, "infRadio2")
                                          Click(f, "btnNext")
                                          Assert.True(Find(f, "infLabel").Text.Contains("PhoneHelper.exe"))
                                          Click(f, "btnNext")
                                        End Sub)
    Assert.True(xResult.Success)
    Assert.Equal(0, xResult.Packet.SubPacket("Add").Count)
  End Sub

  <Fact>
  Public Sub WizardNoneOfTheAbovePageClosesOnClose()
    Dim bOpen As Boolean
    ' bOpen is read inside the script, after the last Next, so it shows whether the wizard closed
    ' itself before RunWizard would close it.
    Dim xResult As dbResult = RunWizard(Sub(f)
                                          Check(f, "iniRadio4")
                                          Click(f, "btnNext")
                                          Click(f, "btnNext")
                                          bOpen = f.Visible
                                        End Sub)
    Assert.False(bOpen)
    Assert.False(xResult.Success)
  End Sub

  <Fact>
  Public Sub WizardEndsWithTheKnownRuleWhenThePageIsAlreadyKnown()
    ' The True argument lets SubPacket create the entry. Its Form has no query, yet the first
    ' page's URL ends in ?id=7, so this test expects the match to ignore the query.
    Dim xKnown As dbPacket = xCombinedSettings.SubPacket("User\Recording\Applications\App1", True)
    xKnown.Value("Type") = "Internet"
    xKnown.Value("Application") = "127.0.0.1"
    xKnown.Value("Form") = "/crm/payment.aspx"
    ' Finally removes the rule so other tests do not see it.
    Try
      Dim xResult As dbResult = RunWizardOnPages(Sub(f)
                                                   Check(f, "iniRadio2")
                                                   Click(f, "btnNext")
                                                   Click(f, "btnNext")
                                                   Dim lst As ListBox = CType(Find(f, "List"), ListBox)
                                                   WaitFor(Function() lst.Items.Count >= 2)
                                                   ' Entry 0 is the payment page that the known rule
                                                   ' matches.
                                                   lst.SelectedIndex = 0
                                                   Click(f, "btnNext")
                                                 End Sub)
      Assert.True(xResult.Success)
      ' The result is the stored rule named App1, and Add is empty, so no new rule is proposed.
      Assert.Equal("App1", xResult.Packet.Name)
      Assert.Equal(0, xResult.Packet.SubPacket("Add").Count)
    Finally
      xKnown.RemoveFromParent()
    End Try
  End Sub

  '--- template pages

  <Fact>
  Public Sub PageIsMadeFromItsTemplateWithIncludesParamsAndSections()
    ' [@PageName] gives the template's file name in capitals, and the include passes "x" and "y"
    ' as param1 and param2.
    WriteTemplate("PAGE.HTM", "<h1>[@PageName] [%Params\Who]</h1>[$include ""PART.HTM"" ""x"" ""y""]")
    ' The condition (1 = 2) is false, so the else part gives "yes", and {{Total}} renders as the
    ' bare word Total.
    WriteTemplate("PART.HTM", "<p>[%param1]-[%param2] [$section s (1 = 2)]no[$else s]yes[$end s] {{Total}}</p>")
    ' The plus sign in the query decodes to a space in Params\Who.
    Dim oPage As New HtmlFile("/page.htm", "?Who=Anna+B", Nothing)
    oPage.Process()
    Assert.True(oPage.Valid)
    Assert.Equal("<h1>PAGE.HTM Anna B</h1><p>x-y yes Total</p>", oPage.GetText())
  End Sub

  <Fact>
  Public Sub PageVarsWithoutADbBlockReadsTheUsersExtraData()
    Fixture.SignIn()
    ' The value is stored for the signed-in user with CanCreate=1, so the row is created if
    ' missing; the template reads the first entity's Value.
    gSession.dbSet("EXTRADATA", New dbFilter("EntityType=USER,EntityId=" & gSession.User.Value("Id") & ",Type=Card"), New dbPacket("Values", "Value=4111"), New dbOptions("CanCreate=1"))
    WriteTemplate("VARS.HTM", "[$PageVars Vars Card]Card [%Vars\Entities\#1\Value]")
    Assert.Equal("Card 4111", Render(New HtmlFile(gSession, "vars.htm", "", Nothing)))
  End Sub

  <Fact>
  Public Sub CountCountsTheListItNames()
    WriteTemplate("COUNT.HTM", "[@Count Calls]")
    ' Calls holds three Call elements, so the count is 3.
    Assert.Equal("3", Render(New HtmlFile("count.htm", "", UCDatabase.StringToPacket(Calls))))
  End Sub

  <Fact>
  Public Sub AggregatesGiveTheMaxMinSumAndAverageOfAField()
    WriteTemplate("TOTALS.HTM", "[@AggregateMax Calls Duration] [@AggregateMin Calls Duration] [@AggregateSum Calls Duration] [@AggregateAve Calls Duration]")
    ' Durations 30, 90 and 60 give a maximum of 90, a minimum of 30, a sum of 180 and an average
    ' of 180 / 3 = 60.
    Assert.Equal("90 30 180 60", Render(New HtmlFile("totals.htm", "", UCDatabase.StringToPacket(Calls))))
  End Sub

  <Fact>
  Public Sub ForLoopWithAShortVariableRepeatsOnlyItsBodyAndKeepsThePageData()
    ' The trailing count still gives 3, which shows the loop variable c leaves the Calls list in
    ' the page data intact.
    WriteTemplate("LOOP.HTM", "<ul>[$for c in Calls]<li>[%c\Number]</li>[$next c]</ul>[@Count Calls]")
    Assert.Equal("<ul><li>201</li><li>202</li><li>203</li></ul>3", Render(New HtmlFile("loop.htm", "", UCDatabase.StringToPacket(Calls))))
  End Sub

  <Fact>
  Public Sub ShippedCallsPageListsTheUsersCallsForTheServersRequest()
    Fixture.SignIn()
    Dim xForm As New dbPacket("Form")
    xForm.Value("Host") = "127.0.0.1:8080"
    ' CALLS.HTM is not written by this test, so the template that ships beside the program is
    ' used.
    Dim sPage As String = Render(New HtmlFile(gSession, "/CALLS.HTM", "?Note=Hi", xForm))
    Assert.Contains("<h1>Anna Berg (201)</h1>", sPage)
    Assert.Contains("Server: 127.0.0.1 - Hi", sPage)
    Assert.Contains("<li>2024-06-04 11:40:30 Anna Berg - Ben Carter 60s</li>", sPage)
  End Sub

  <Fact>
  Public Sub RequestValuesStayTextInTheDbFilterAndTheCheckbox()
    WriteTemplate("FORM.HTM", "[@XmlFilter ""Name""]|[@HtmlCheckBox ""Done"" %Params\Name]")
    ' %27 decodes to an apostrophe, %26 to an ampersand and + to a space.
    Dim sPage As String = Render(New HtmlFile("form.htm", "?Name=O%27Brien+%26+Sons", Nothing))
    Dim xFilter As New Xml.XmlDocument
    xFilter.LoadXml(Split(sPage, "|")(0))
    ' Parsing the filter as XML and getting the decoded text back shows the value was escaped as
    ' XML text.
    Assert.Equal("O'Brien & Sons", xFilter.DocumentElement.InnerText)
    ' In the checkbox attribute the apostrophe becomes &#39; and the ampersand &amp;.
    Assert.Contains("value='O&#39;Brien &amp; Sons'", sPage)
  End Sub

  <Fact>
  Public Sub TimeShowsTheTimeOfDayInTwentyFourHours()
    WriteTemplate("TIME.HTM", "[$Time]|[$Time %Params\At]")
    ' The time is taken before and after rendering, so the test also passes when a minute boundary
    ' falls in between.
    Dim sBefore As String = Now.ToShortTimeString
    Dim asPage() As String = Split(Render(New HtmlFile("time.htm", "?At=2024-06-04+15:07:09", Nothing)), "|")
    Assert.Contains(asPage(0), New String() {sBefore, Now.ToShortTimeString})
    ' 15:07:09 stays 15:07:09, which confirms the 24-hour form with seconds.
    Assert.Equal("15:07:09", asPage(1))
  End Sub

  <Fact>
  Public Sub DbBlockWithABracketFromTheQueryEndsAndKeepsThePageBeforeIt()
    Fixture.SignIn()
    WriteTemplate("FIND.HTM", "<p>Found</p>[$include ""FINDDB.HTM"" %Params\Q]")
    ' The query value "Acme [UK" puts an opening bracket inside the db block.
    WriteTemplate("FINDDB.HTM", "[$db Found <Packet><Entity>COMPANY</Entity><Command>Get</Command><Filter><DisplayName>[%param1]</DisplayName></Filter><Fields><All/></Fields></Packet>]")
    Dim sPage As String = Nothing
    ' Rendering runs on a background thread so a page that never ends fails the join after ten
    ' seconds rather than hanging the test run.
    Dim t As New Threading.Thread(Sub() sPage = Render(New HtmlFile(gSession, "find.htm", "?Q=Acme+%5BUK", Nothing))) With {.IsBackground = True}
    t.Start()
    Assert.True(t.Join(10000), "the page never ended")
    ' Only the text written before the include survives.
    Assert.Equal("<p>Found</p>", sPage)
  End Sub

  '--- skinned border, input, pictures

  <Fact>
  Public Sub BorderMovesItsChildAndClosesWithIt()
    Dim fChild As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = New Drawing.Rectangle(50, 300, 300, 200)}
    fChild.Show()
    Dim fOuter As New frmOuter
    fOuter.Initialize(fChild, "Slider", False)
    fOuter.Show()
    ' Moving the border moves the child to the same location.
    fOuter.Location = New Drawing.Point(120, 320)
    Assert.Equal(New Drawing.Point(120, 320), fChild.Location)
    fChild.Close()
    ' Closing the child disposes the border along with it.
    Assert.True(fOuter.IsDisposed)
  End Sub

  <Fact>
  Public Sub BorderStaysVisibleWhileItsChildIsNormal()
    Dim fChild As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = New Drawing.Rectangle(50, 300, 300, 200)}
    fChild.Show()
    Dim fOuter As New frmOuter
    fOuter.Initialize(fChild, "Slider", False)
    fOuter.Show()
    fOuter.Hide()
    fOuter.Show()
    ' Pump lets pending messages run, so any later hide of the border would show before the
    ' assert.
    Fixture.Pump()
    Assert.True(fOuter.Visible)
    fChild.Close()
  End Sub

  <Fact>
  Public Sub WindowsTheProgramOpensGetTheBorderOfTheBranding()
    ' The current branding is saved and restored in Finally, so later tests, such as the built-in
    ' pictures one, run without this test branding.
    Dim oBranding As UCClient.Interfaces.IBranding = libBranding.Branding
    libBranding.Branding = New TestBranding With {.ImagePrefix = "Slider"}
    Try
      Common.RunAction("Open(Messages)", Nothing)
    Finally
      libBranding.Branding = oBranding
    End Try
    Dim fOuter As frmOuter = Nothing
    ' The border is found among the open forms because RunAction does not return it.
    For Each f As Form In Application.OpenForms
      If TypeOf f Is frmOuter Then fOuter = f
    Next
    Assert.Equal("Messages", fOuter.ChildForm.Text)
    fOuter.ChildForm.Close()
    Assert.True(fOuter.IsDisposed)
  End Sub

  <Fact>
  Public Sub InputShowsItsLabelAndValueAndRaisesChanged()
    Dim ctl As New ctlInput
    Dim nChanged As Integer
    AddHandler ctl.Changed, Sub(s, e) nChanged += 1
    ' Initialize prefixes the label with a colon and gives MULTILINE a height of 100.
    ctl.Initialize("Notes", "MULTILINE", "one")
    Assert.Equal("Notes:", ctl.LabelText)
    Assert.Equal("one", ctl.Value)
    Assert.Equal(100, ctl.Height)
    ctl.Controls("txtValue").Text = "two"
    Assert.Equal("two", ctl.Value)
    ' Two Changed events are counted: one while Initialize sets "one" and one for the edit to
    ' "two".
    Assert.Equal(2, nChanged)
  End Sub

  <Fact>
  Public Sub WithoutBrandingThePicturesAreTheBuiltInOnes()
    Assert.NotNull(Resources.GetPicture("Target16"))
    ' Without branding, a picture name with the Slider prefix is not found.
    Assert.Null(Resources.GetPicture("SliderGrip"))
  End Sub

  '--- helpers

  ''' <summary>Opens the wizard as Settings does and runs the script on it once it is shown.</summary>
  Private Shared Function RunWizard(ByVal fScript As Action(Of frmRecDetect)) As dbResult
    ' AttemptConfigure does not return until the form closes, and the script runs from the Shown
    ' event.
    Dim f As New frmRecDetect
    Dim exFailed As Exception = Nothing
    AddHandler f.Shown, Sub()
                          Try
                            fScript(f)
                          Catch ex As Exception
                            ' An exception thrown inside the Shown handler is kept and rethrown
                            ' after AttemptConfigure returns, so a failed assert fails the test.
                            exFailed = ex
                          End Try
                          ' If the script leaves the wizard open, the handler closes it so
                          ' AttemptConfigure can return.
                          If f.Visible Then f.Close()
                        End Sub
    Dim xResult As dbResult = f.AttemptConfigure("", New dbPacket)
    If exFailed IsNot Nothing Then Throw New Exception(exFailed.Message, exFailed)
    Return xResult
  End Function

  ''' <summary>RunWizard with the browser stand-in listing the pages above.</summary>
  Private Shared Function RunWizardOnPages(ByVal fScript As Action(Of frmRecDetect)) As dbResult
    ' The Pages XML goes to a temporary file, and PagesFile is pointed at it only while the wizard
    ' runs.
    Dim sFile As String = IO.Path.GetTempFileName()
    IO.File.WriteAllText(sFile, Pages)
    Dim sOld As String = SHDocVw.ShellWindows.PagesFile
    SHDocVw.ShellWindows.PagesFile = sFile
    Try
      Return RunWizard(fScript)
    Finally
      ' The old path is restored and the file deleted even if the wizard fails.
      SHDocVw.ShellWindows.PagesFile = sOld
      IO.File.Delete(sFile)
    End Try
  End Function

  ''' <summary>A template in the Html folder beside the program, where GetHtmlFile reads them.</summary>
  Private Shared Sub WriteTemplate(ByVal sName As String, ByVal sText As String)
    ' Templates go into an Html folder beside the assembly that holds HtmlFile, and the folder is
    ' created if it is missing.
    Dim sFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(HtmlFile).Assembly.Location), "Html")
    IO.Directory.CreateDirectory(sFolder)
    IO.File.WriteAllText(IO.Path.Combine(sFolder, sName), sText)
  End Sub

  Private Shared Function Render(ByVal oPage As HtmlFile) As String
    oPage.Process()
    Return oPage.GetText()
  End Function

  Private Shared Sub Click(ByVal f As Form, ByVal sName As String)
    CType(Find(f, sName), Button).PerformClick()
    ' DoEvents runs messages posted by the click before the script's next step.
    Application.DoEvents()
  End Sub

  Private Shared Sub Check(ByVal f As Form, ByVal sName As String)
    CType(Find(f, sName), RadioButton).Checked = True
  End Sub

  ''' <summary>Raises a mouse event on a control as a press, move or release of the button does.</summary>
  Private Shared Sub Raise(ByVal ctl As Control, ByVal sMethod As String, ByVal e As MouseEventArgs)
    ' OnMouseDown, OnMouseMove and OnMouseUp are protected, so reflection with NonPublic and
    ' Instance flags calls them directly.
    GetType(Control).GetMethod(sMethod, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ctl, New Object() {e})
  End Sub

End Class

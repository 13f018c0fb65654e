' Stands in for a CRM / address-book add-in of the program (an addin*.dll beside the program whose
' class implements IDeviceContacts, found by the settings dialog's add-in scan). This one is an
' address book kept in an XML contacts file (format: SampleContacts.xml) that its configuration
' names ("ContactsFile", set in its option panel): it reads the file, searches it, shows a contact
' in a small window and keeps a log.

Namespace AddinContacts

    Public Class ContactsFile
        Implements UCClient.Interfaces.IDeviceContacts

        Public Event DeviceEvent(ByVal Packet As UCClient.dbPacket) Implements UCClient.Interfaces.IDevice.DeviceEvent

        Private m_Config As New UCClient.dbPacket("Configuration")
        Private m_Contacts As UCClient.dbPacket
        Private m_State As String = "IDLE"
        Private m_Log As New UCClient.dbPacket("Log")
        Private m_Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' xConfig: the integration's settings, "Id", "Name" (the address book's name) and
        ' "ContactsFile" (the XML file of contacts).
        Public Function Initialize(ByVal xConfig As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Initialize
            If xConfig IsNot Nothing Then m_Config = xConfig.Clone("Configuration")
            m_Contacts = Nothing
            m_State = "INITIALIZED"
            Log("Contacts file " & CStr(m_Config.Value("ContactsFile")))
            Return New UCClient.dbResult("SUCCESS")
        End Function

        ' Reads the contacts file.
        Public Function Load() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Load
            Dim sFile As String = CStr(m_Config.Value("ContactsFile"))
            Dim xContacts As UCClient.dbPacket = Nothing
            Try
                xContacts = UCClient.UCDatabase.StringToPacket(System.IO.File.ReadAllText(sFile))
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            End Try
            If xContacts Is Nothing OrElse Not xContacts.Valid Then
                m_State = "FAILED"
                Log("Cannot read " & sFile)
                Return New UCClient.dbResult("FAILURE", "NOTLOADED", T("The contacts file '<1>' cannot be read.", sFile))
            End If
            m_Contacts = xContacts
            m_State = "LOADED"
            Log(xContacts.Count & " contacts loaded")
            Return New UCClient.dbResult("SUCCESS")
        End Function

        ' The contacts that meet every condition of Filter: Telephone by its number (digits only;
        ' "+" or "00" and the filter's CountryCallingCode read as the national "0"), any other
        ' field by the text it contains (DisplayName: the name shown, else FirstName LastName).
        ' MaxRows limits the count; Origin, CountryCode, LanguageCode and Blocking do not select.
        ' No match is a FAILURE (NOTFOUND).
        Public Function Search(ByVal sEntityType As String, ByVal Filter As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Search
            If UCase(sEntityType) <> "CONTACT" Then Return New UCClient.dbResult("FAILURE", "NOTSUPPORTED", T("Only contacts can be searched."))
            If m_Contacts Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOTLOADED", T("The address book is not loaded."))
            If Filter Is Nothing Then Filter = New UCClient.dbFilter
            Dim sCode As String = CStr(Filter.Value("CountryCallingCode"))
            Dim nMax As Integer = CInt(Val(CStr(Filter.Value("MaxRows"))))
            Dim xResult As New UCClient.dbPacket("Result")
            Dim xFound As UCClient.dbPacket = xResult.SubPacket("Entities", True)
            For Each xContact As UCClient.dbPacket In m_Contacts.SubPackets
                If nMax > 0 AndAlso xFound.Count >= nMax Then Exit For
                If Matches(xContact, Filter, sCode) Then xFound.Append(xContact.Clone("Contact"))
            Next
            Log("Search " & Replace(Filter.DebugOutput(""), vbCrLf, " ") & "- " & xFound.Count & " found")
            If xFound.Count = 0 Then Return New UCClient.dbResult("FAILURE", "NOTFOUND", T("No contact found."))
            Return New UCClient.dbResult("SUCCESS", xResult)
        End Function

        Private Shared Function Matches(ByVal xContact As UCClient.dbPacket, ByVal Filter As UCClient.dbPacket, ByVal sCode As String) As Boolean
            For Each xCondition As UCClient.dbPacket In Filter.SubPackets
                Dim sValue As String = Trim(xCondition.InnerText)
                If Len(sValue) = 0 Then Continue For
                Select Case UCase(xCondition.Name)
                    Case "MAXROWS", "ORIGIN", "COUNTRYCALLINGCODE", "COUNTRYCODE", "LANGUAGECODE", "BLOCKING"
                    Case "TELEPHONE"
                        Dim bFound As Boolean = False
                        For Each xTel As UCClient.dbPacket In xContact.SubPacket("Telephone").SubPackets
                            If Number(xTel.InnerText, sCode) = Number(sValue, sCode) Then bFound = True
                        Next
                        If Not bFound Then Return False
                    Case "DISPLAYNAME"
                        If InStr(CStr(xContact.Value("DisplayName", Trim(xContact.Value("FirstName") & " " & xContact.Value("LastName")))), sValue, CompareMethod.Text) = 0 Then Return False
                    Case Else
                        If InStr(CStr(xContact.Value(xCondition.Name)), sValue, CompareMethod.Text) = 0 Then Return False
                End Select
            Next
            Return True
        End Function

        ' "+44 1632 960502" and "0044 1632 960502" with calling code 44 give "01632960502".
        Private Shared Function Number(ByVal sTel As String, ByVal sCode As String) As String
            Dim sDigits As String = ""
            For Each c As Char In sTel
                If Char.IsDigit(c) Then sDigits &= c
            Next
            If Trim(sTel).StartsWith("+") Then sDigits = "00" & sDigits
            If Len(sCode) > 0 AndAlso sDigits.StartsWith("00" & sCode) Then sDigits = "0" & Mid(sDigits, Len(sCode) + 3)
            Return sDigits
        End Function

        ' "ShowContact": a window with the contact's details.
        Public Function DoAction(ByVal sAction As String, ByVal sId As String, Optional ByVal xValues As UCClient.dbPacket = Nothing) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.DoAction
            If UCase(sAction) <> "SHOWCONTACT" Then Return New UCClient.dbResult("FAILURE", "NOTSUPPORTED", sAction)
            Dim xContact As UCClient.dbPacket = Nothing
            If m_Contacts IsNot Nothing Then
                For Each xOne As UCClient.dbPacket In m_Contacts.SubPackets
                    If Len(sId) > 0 AndAlso String.Equals(xOne.Id, sId, StringComparison.OrdinalIgnoreCase) Then xContact = xOne
                Next
            End If
            If xContact Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOTFOUND", T("No contact found."))

            UCClient.Device.ShowContact(xContact, "ContactsFileContact")
            Log("Shown contact " & sId)
            Return New UCClient.dbResult("SUCCESS")
        End Function

        Public ReadOnly Property Id As String Implements UCClient.Interfaces.IDevice.Id
            Get
                Return CStr(m_Config.Value("Id", Me.GetType().FullName))
            End Get
        End Property

        Public ReadOnly Property State As String Implements UCClient.Interfaces.IDevice.State
            Get
                Return m_State
            End Get
        End Property

        ' "Name" (of the add-in), "AbName" (of this address book), "ShortName", "Log",
        ' "ConfigurationControls" (the option panels, {Id, Name}) and each panel by its Id.
        Public Function GetProperty(ByVal sName As String) As Object Implements UCClient.Interfaces.IComponent.GetProperty
            Select Case UCase(sName)
                Case "NAME" : Return "Contacts file"
                Case "ABNAME" : Return CStr(m_Config.Value("Name"))
                Case "SHORTNAME" : Return Me.GetType().FullName
                Case "ID" : Return Id
                Case "LOG"
                    SyncLock m_Log
                        Return m_Log.Clone("")
                    End SyncLock
                Case "CONFIGURATIONCONTROLS"
                    Dim xControls As New UCClient.dbPacket("ConfigurationControls")
                    xControls.Append(New UCClient.dbPacket("Control", "Id=ContactsFile,Name=Contacts file"))
                    Return xControls
                Case "CONTACTSFILE"
                    Return New ContactsFileOptions(T("File"))
            End Select
            If m_Properties.ContainsKey(sName) Then Return m_Properties(sName)
            Return Nothing
        End Function

        ' Values (e.g. "Translation", "Branding") are kept for GetProperty.
        Public Sub SetProperty(ByVal sName As String, ByVal vValue As Object) Implements UCClient.Interfaces.IComponent.SetProperty
            m_Properties(sName) = vValue
        End Sub

        Public Function GetPicture(ByVal sName As String, Optional ByVal vData As Object = Nothing) As Object Implements UCClient.Interfaces.IDevice.GetPicture
            Return Nothing
        End Function

        ' A text in the words of the Translation the program passed in, "<1>" replaced by p1.
        Private Function T(ByVal sText As String, Optional ByVal p1 As String = "") As String
            Dim oTranslation As UCClient.Translation = Nothing
            If m_Properties.ContainsKey("Translation") Then oTranslation = TryCast(m_Properties("Translation"), UCClient.Translation)
            If oTranslation IsNot Nothing Then Return oTranslation.Translate(sText, False, p1)
            Return Replace(sText, "<1>", p1)
        End Function

        Private Sub Log(ByVal sText As String)
            SyncLock m_Log
                Dim xEntry As New UCClient.dbPacket("Entry")
                xEntry.Value("Time") = Now
                xEntry.Value("Data") = sText
                m_Log.Append(xEntry)
            End SyncLock
        End Sub

    End Class

    ''' <summary>The option panel "ContactsFile": the path of the contacts file; setValues and
    ''' GetValues are how the settings dialog fills and reads it.</summary>
    Public Class ContactsFileOptions
        Inherits System.Windows.Forms.UserControl

        Private lblFile As New System.Windows.Forms.Label
        Private txtFile As New System.Windows.Forms.TextBox

        Public Sub New(ByVal sCaption As String)
            Size = New System.Drawing.Size(400, 30)
            lblFile.Text = sCaption
            lblFile.AutoSize = True
            lblFile.Location = New System.Drawing.Point(0, 6)
            txtFile.Name = "txtFile"
            txtFile.Location = New System.Drawing.Point(80, 3)
            txtFile.Width = 316
            txtFile.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
            Controls.Add(lblFile)
            Controls.Add(txtFile)
        End Sub

        Public Sub setValues(ByVal xConfig As UCClient.dbPacket)
            txtFile.Text = CStr(xConfig.Value("ContactsFile"))
        End Sub

        Public Function GetValues() As UCClient.dbPacket
            Dim xValues As New UCClient.dbPacket("Values")
            xValues.Value("ContactsFile") = txtFile.Text
            Return xValues
        End Function

    End Class

End Namespace

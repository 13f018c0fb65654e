' Finds pictures, icons and raw bytes among embedded resources, and reads name, version, token and
' file-date details from an assembly into a dbPacket. GetPicture sends names that start with a
' backslash to an account-management device; other names try branding images first, then
' resources. GetImageIndex keeps bitmaps in the shared gImageList keyed by name, so a repeated
' name reuses its index. Each function reports errors through DealError and then resumes at the
' next statement.
Imports System.IO
Imports System.Reflection
Imports UCClient
Imports UCClient.Interfaces

Public Module Resources

  Public gImageList As New ImageList

  Public Function GetPicture(sName As String) As Bitmap
    On Error GoTo eTrap
    Dim oPicture As Object = Nothing

    ' An empty name returns Nothing.
    If Len(sName) = 0 Then Exit Function
    If Left$(sName, 1) = "\" Then
      ' Only names that start with "\ACCOU" are handled; any other backslash name returns Nothing.
      Select Case UCase$(Left$(sName, 6))
      Case "\ACCOU"
        'uses only the InstalledName portion. Must pass to the
        'object for a picture on a page (first object with same InstalledName will work okay)
        sName = Mid$(sName, 11)
        ' The first ten characters are dropped. For a remainder "Dev1\pic", the device key is
        ' "Dev1" and "pic" goes to the device. The appended "\" lets a remainder with no separator
        ' still yield a whole key.
        Dim eDevice As IDevice = Plugins.AccountManagement.Item(Left$(sName, InStr(sName & "\", "\") - 1))
        If eDevice IsNot Nothing Then
          oPicture = eDevice.GetPicture(Mid$(sName, InStr(sName & "\", "\") + 1))
        End If
      End Select

    Else
      ' A branding image takes precedence over an embedded resource of the same name.
      Dim eBitmap As Bitmap = libBranding.GetBrandingImage(sName)
      If eBitmap IsNot Nothing Then Return eBitmap
      ' Spaces are stripped, so "My Pic" looks up "MyPic".
      oPicture = My.Resources.ResourceManager.GetObject(Replace(sName, " ", ""))
    End If
    Return CType(oPicture, Bitmap)

    Exit Function
eTrap:
    DealError(Err.Description & "  @  Resources.Picture")
    Resume Next
  End Function

  Public Function GetIcon(sName As String) As Icon
    On Error GoTo eTrap
    Dim oPicture As Object = My.Resources.ResourceManager.GetObject(sName)
    Dim bmPicture As Bitmap = CType(oPicture, Bitmap)
    ' A missing resource returns Nothing.
    If bmPicture Is Nothing Then Return Nothing
    Return Icon.FromHandle(bmPicture.GetHicon())
    Exit Function
eTrap:
    DealError(Err.Description & "  @  Resources.Picture")
    Resume Next
  End Function

  Public Function GetImageIndex(sPicture As String) As Integer
    On Error GoTo eTrap
    'get the image list index in the gImageList collection for this picture.
    Dim oPicture As Object

    'first check if found
    For i As Integer = 0 To gImageList.Images.Count - 1
      If gImageList.Images.Keys(i) = sPicture Then Return i
    Next i

    oPicture = My.Resources.ResourceManager.GetObject(sPicture)
    ' A name that is neither cached nor a resource gives -1.
    If oPicture Is Nothing Then Return -1

    ' The new image is added last, so its index is Count - 1.
    gImageList.Images.Add(sPicture, CType(oPicture, Bitmap))
    Return gImageList.Images.Count - 1

    Exit Function
eTrap:
    DealError(Err.Description & " @ Resources.GetImageIndex")
    Resume Next
  End Function

  Public Function GetFile(sName As String) As Byte()
    On Error GoTo eTrap
    Return DirectCast(My.Resources.ResourceManager.GetObject(sName), Byte())
    Exit Function
eTrap:
    DealError(Err.Description & " @ Resources.GetFile")
    Resume Next
  End Function

  Public Function FileVersionInfo(sModule As String) As dbPacket
    On Error GoTo eTrap
    Dim dvInfo As dbPacket, eInfo As Assembly = Nothing
    Dim sPath As String = ""
    dvInfo = New dbPacket

    'module and path given? try it
    If Len(sModule) = 0 Then
      eInfo = Assembly.GetExecutingAssembly()

    Else
      'just filename is given? calculate current path and try it
      If Not Path.IsPathRooted(sModule) Then
        ' A relative name is resolved against the executing assembly's folder. GetDirectoryName
        ' leaves a "file:\" prefix on the CodeBase URI, and that prefix is stripped.
        sPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase)
        sPath = Replace(sPath, "file:\", "", , , vbTextCompare) & "\"
      End If

      ' A load failure leaves eInfo Nothing, so the function returns Nothing.
      On Error Resume Next
      eInfo = Assembly.LoadFile(sPath & sModule)
      On Error GoTo eTrap
    End If
    If eInfo Is Nothing Then Exit Function

    ' yyMMdd gives six digits, and Mid from 2 drops the first year digit.
    dvInfo.Value("DateModified") = Mid$(Format$(FileDateTime(eInfo.Location), "yyMMdd"), 2)
    dvInfo.Value("Name") = FileEnd(sModule)

    sPath = ""
    Dim sVersion As String = eInfo.FullName
    ' "Version=" is eight characters long, so the slice begins at the version number, and the
    ' following cut stops at the next comma.
    sModule = Mid$(sVersion, InStr(sVersion & "Version", "Version") + 8)
    dvInfo.Value("Version") = Left$(sModule, InStr(sModule & ",", ",") - 1)

    ' PublicKeyToken=null becomes empty, so unsigned assemblies report no token.
    sModule = Replace(Mid$(sVersion, InStr(sVersion & "Token", "Token") + 6), "null", "")
    dvInfo.Value("Token") = Left$(sModule, InStr(sModule & ",", ",") - 1)

    Return dvInfo
    Exit Function

eTrap:
    DealError(Err.Description & " @ Resources.FileVersionInfo")
    Resume Next
  End Function
End Module

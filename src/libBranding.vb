''' <summary>
''' Holds one module-wide branding plug-in and answers image, integer, colour and text lookups from
''' it, falling back to built-in resources or caller-supplied defaults. LoadBranding must run before
''' the getters can see the plug-in; until then, or when no plug-in is found, Branding stays Nothing
''' and each getter uses its fallback. Each routine reports errors to DealError with its own
''' location tag and resumes after the failing statement.
''' </summary>
Module libBranding

    Public Branding As UCClient.Interfaces.IBranding = Nothing

    Public Sub LoadBranding()
        On Error GoTo derr
        ' Jumping over the handler means it runs only when an error is raised, and Resume Next
        ' then continues after the statement that failed.
        GoTo exits
derr:
        DealError(Err.Description & "  @  libBranding.LoadBranding")
        Resume Next
exits:

        Dim sName As String
        ' The switch is matched case-insensitively anywhere in the command line, so -NoBranding
        ' also stops loading.
        If (InStr(Command(), "-nobranding", CompareMethod.Text) = 0) Then
            ' Dir returns only the first file matching the pattern, so with several Branding*.dll
            ' files just one is loaded.
            sName = Dir(My.Application.Info.DirectoryPath & "\" & "Branding*.dll", FileAttribute.Normal)
            If Len(sName) > 0 Then
                Branding = CType(CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & sName, "BrandingLib.Branding"), UCClient.Interfaces.IBranding)
            End If
        End If

    End Sub

    Public Function GetBrandingImage(ByVal sName As String) As Drawing.Image
        On Error GoTo derr
        GoTo exits
derr:
        DealError(Err.Description & "  @  libBranding.GetBrandingImage")
        Resume Next
exits:

        Dim o As Object = Nothing
        If Len(sName) = 0 Then
            Return My.Resources.Blank1
        End If

        If Not Branding Is Nothing Then
            o = Branding.GetImage(sName, Nothing)
        End If
        If Not o Is Nothing Then
            Return CType(o, System.Drawing.Bitmap)
        End If

        ' Resource names hold no spaces, so "Main Logo" is looked up as "MainLogo"; an unknown
        ' name yields Nothing.
        o = My.Resources.ResourceManager.GetObject(Replace(sName, " ", ""))
        Return CType(o, System.Drawing.Bitmap)
    End Function

    Public Function GetBrandingInteger(ByVal sName As String, ByVal iDefault As Integer) As Integer
        On Error GoTo derr
        GoTo exits
derr:
        DealError(Err.Description & "  @  libBranding.GetBrandingInteger")
        Resume Next
exits:
        If Branding Is Nothing Then
            Return iDefault
        End If
        Return Branding.GetInteger(sName, iDefault)
        ' Reached only when the plug-in throws: Resume Next carries on here.
        Return iDefault
    End Function

    Public Function GetBrandingColor(ByVal sName As String, ByVal cDefault As System.Drawing.Color) As System.Drawing.Color
        On Error GoTo derr
        GoTo exits
derr:
        DealError(Err.Description & "  @  libBranding.GetBrandingColor")
        Resume Next
exits:
        If Branding Is Nothing Then
            Return cDefault
        End If
        Return Branding.GetColor(sName, cDefault)
        ' Reached only when the plug-in throws: Resume Next carries on here.
        Return cDefault
    End Function

    Public Function GetBrandingText(ByVal sName As String, ByVal sDefault As String) As String
        On Error GoTo derr
        GoTo exits
derr:
        DealError(Err.Description & "  @  libBranding.GetBrandingText")
        Resume Next
exits:
        If Branding Is Nothing Then
            Return sDefault
        End If
        Return Branding.GetText(sName, sDefault)
    End Function

End Module

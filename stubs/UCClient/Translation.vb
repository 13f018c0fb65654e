' Stand-in for UCClient.Translation of the outside UCClient library: the user's words, taken from
' the server's TRANSLATION table (Language, Word, Text, optional Product) for the language asked for,
' else the session's.

Namespace UCClient

    Public Class Translation
        Private m_Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private m_Language As String = ""

        ' The words of the signed-in session, if there is one.
        Public Sub New()
            Me.New(Session.Current, "")
        End Sub

        Friend Sub New(ByVal oSession As Session, ByVal sProduct As String, Optional ByVal sLanguage As String = "")
            If oSession Is Nothing OrElse Not oSession.Connected Then Exit Sub
            m_Language = If(Len(sLanguage) > 0, sLanguage, oSession.Language)
            oSession.LoadWords(m_Language, sProduct, m_Words)
        End Sub

        ' The word in the user's language (a menu word is also looked up without its "&"), with
        ' p1 and p2 put in for <1> and <2>.
        Public Function Translate(ByVal sWord As String, Optional ByVal bMenu As Boolean = False, Optional ByVal p1 As String = "", Optional ByVal p2 As String = "") As String
            Dim sText As String = Nothing
            If sWord Is Nothing Then sWord = ""
            If Not m_Words.TryGetValue(sWord, sText) AndAlso Not (bMenu AndAlso m_Words.TryGetValue(Replace(sWord, "&", ""), sText)) Then sText = sWord
            Return Replace(Replace(sText, "<1>", p1 & ""), "<2>", p2 & "")
        End Function

        Private Function Culture() As Globalization.CultureInfo
            If Len(m_Language) > 0 Then
                Try
                    Return Globalization.CultureInfo.GetCultureInfo(m_Language)
                Catch ex As Globalization.CultureNotFoundException
                End Try
            End If
            Return Globalization.CultureInfo.CurrentCulture
        End Function

        ' bDateOnly: the long date ("Friday, 5 January 2024"), else long date and short time.
        Public Function TranslateDateTime(ByVal d As Date, ByVal bDateOnly As Boolean) As String
            Return d.ToString(If(bDateOnly, "D", "f"), Culture())
        End Function

        ' Seconds as the largest nParts units from days down to seconds, zero units left out:
        ' short "1h 5m", "2m 5s", "0s"; long "1 hour 5 minutes".
        Public Function TranslateDuration(ByVal nSeconds As Double, Optional ByVal nParts As Integer = 2, Optional ByVal bLong As Boolean = False) As String
            Dim n As Long = CLng(Math.Max(0, Math.Round(nSeconds)))
            Dim aValues() As Long = {n \ 86400, (n Mod 86400) \ 3600, (n Mod 3600) \ 60, n Mod 60}
            Dim aShort() As String = {"<1>d", "<1>h", "<1>m", "<1>s"}
            Dim aOne() As String = {"<1> day", "<1> hour", "<1> minute", "<1> second"}
            Dim aMany() As String = {"<1> days", "<1> hours", "<1> minutes", "<1> seconds"}
            Dim sResult As String = ""
            Dim iFirst As Integer = 3
            For i As Integer = 0 To 3
                If aValues(i) > 0 Then iFirst = i : Exit For
            Next
            For i As Integer = iFirst To Math.Min(3, iFirst + Math.Max(1, nParts) - 1)
                If aValues(i) = 0 AndAlso i <> iFirst Then Continue For
                Dim sUnit As String = If(Not bLong, aShort(i), If(aValues(i) = 1, aOne(i), aMany(i)))
                sResult &= " " & Translate(sUnit, False, CStr(aValues(i)))
            Next
            Return Mid(sResult, 2)
        End Function

        Public ReadOnly Property RightToLeft As System.Windows.Forms.RightToLeft
            Get
                Return If(Culture().TextInfo.IsRightToLeft, System.Windows.Forms.RightToLeft.Yes, System.Windows.Forms.RightToLeft.No)
            End Get
        End Property
    End Class

End Namespace

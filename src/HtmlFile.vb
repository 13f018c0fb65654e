Imports UCClient
Imports System.Web
Imports System.Text
Imports System.Xml

''' <summary>
''' Turns a page template into output text. Process reads the file and loads query parameters into
''' the shared m_Packet. It then expands [$include] tags and runs [$Db]/[$PageVars] commands into
''' that packet. Finally it replaces every remaining [...] expression, then every {{...}} marker
''' with its translation. Callers construct an instance, call Process, then read the result with
''' GetText or GetBytes. Expressions both read from and write to m_Packet, so a value set or loaded
''' earlier in the text is visible to blocks after it.
''' </summary>
Public Class HtmlFile

    Private m_Session As UCClient.Session
    Private m_Url As String = ""
    ''' <summary>
    ''' Upper-case, backslash-separated name, with leading backslashes and everything up to the last
    ''' "$" removed; Read compares it against "DB.XML".
    ''' </summary>
    Private m_Filename As String = ""
    ''' <summary>
    ''' Raw parameter text; GetParams parses only what follows its first "?".
    ''' </summary>
    Private m_Params As String = ""
    ''' <summary>
    ''' Everything after the first dot of m_Filename, so "A.B.HTM" yields "B.HTM" rather than "HTM".
    ''' </summary>
    Private m_Filetype As String = ""
    ''' <summary>
    ''' Template text, rewritten in place by each processing pass; Read loads it only while it is
    ''' empty.
    ''' </summary>
    Private m_Contents As String = ""
    ''' <summary>
    ''' Set by Process after PreProcess; until then TranslateWord returns its word unchanged.
    ''' </summary>
    Private m_Translation As Translation
    ''' <summary>
    ''' Data tree for the page: query parameters under "Params", command results under their block
    ''' names, and variables written by $SET and $FOR.
    ''' </summary>
    Private m_Packet As dbPacket
    Private m_Render As String = ""

    ''' <summary>
    ''' Builds a page with no session. The name is normalised step by step: "/app/$lang$Home.htm"
    ''' becomes "\APP\$LANG$HOME.HTM", loses its leading backslash, then loses everything through
    ''' each "$", ending as "HOME.HTM" with type "HTM".
    ''' </summary>
    Public Sub New(ByVal sFilename As String, ByVal sParams As String, ByVal pForm As dbPacket)

        ' Every method here uses the same handler: an error is passed to Common.DealError with the
        ' method's name and execution resumes at the next statement, so a failing step leaves its
        ' variables unchanged instead of aborting the page.
        On Error GoTo ErrorHandler

' Jumps over the handler label so its lines run only when an error is raised.
GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.New2")
    Resume Next
StartProcedure:

        m_Session = Nothing

        m_Url = sFilename & sParams
        m_Params = sParams
        m_Filename = Replace(UCase(sFilename), "/", "\")
        ' The appended "x" keeps Left from reading an empty name; the loop removes every leading
        ' backslash.
        Do While Left(m_Filename & "x", 1) = "\"
            m_Filename = Mid(m_Filename, 2)
        Loop

        ' InStr's nonzero position counts as true, so each pass drops the text through the first
        ' "$" until none remain.
        Do While InStr(m_Filename, "$")
            m_Filename = Mid(m_Filename, InStr(m_Filename, "$") + 1)
        Loop

        If InStr(m_Filename, ".") > 0 Then
            m_Filetype = UCase(Mid(m_Filename, InStr(m_Filename, ".") + 1))
        End If

        ' Without a form packet an empty one is created, so later SubPacket and Value calls have a
        ' target.
        If pForm Is Nothing Then
            m_Packet = New dbPacket
        Else
            m_Packet = pForm.Clone("")
        End If

    End Sub


    ''' <summary>
    ''' Same normalisation as the constructor above, but keeps the session, which makes database
    ''' tags, user and policy lookups and session translations available.
    ''' </summary>
    Public Sub New(ByVal scSess As Session, ByVal sFilename As String, ByVal sParams As String, ByVal pForm As dbPacket)

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.New")
    Resume Next
StartProcedure:

        m_Session = scSess

        m_Url = sFilename & sParams
        m_Params = sParams
        m_Filename = Replace(UCase(sFilename), "/", "\")
        Do While Left(m_Filename & "x", 1) = "\"
            m_Filename = Mid(m_Filename, 2)
        Loop

        Do While InStr(m_Filename, "$")
            m_Filename = Mid(m_Filename, InStr(m_Filename, "$") + 1)
        Loop

        If InStr(m_Filename, ".") > 0 Then
            m_Filetype = UCase(Mid(m_Filename, InStr(m_Filename, ".") + 1))
        End If

        If pForm Is Nothing Then
            m_Packet = New dbPacket
        Else
            m_Packet = pForm.Clone("")
        End If

    End Sub

    ''' <summary>
    ''' Wrapping the type as "." &amp; type &amp; "," makes only whole list entries match. "HTM"
    ''' finds ".HTM," but "HT" or an empty type does not. "HTML" does not match either, since only
    ''' ".DHTML," contains those letters.
    ''' </summary>
    Public ReadOnly Property RequiresProcess()
        Get
            If InStr(".HTM,.DHTML,.HXML,.XML,.HTI,.HTC,", "." & m_Filetype & ",") > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True once Read or Process has left any text in m_Contents.
    ''' </summary>
    Public ReadOnly Property Valid()
        Get
            If m_Contents Is Nothing Then
                Return 0
            End If

            Return (m_Contents.Length > 0)
        End Get
    End Property

    ''' <summary>
    ''' Runs before expression expansion, in two phases. First all [$include] tags are replaced by
    ''' other files' text. Then every [$Db] and [$PageVars] tag is sent as a command and removed,
    ''' with its result stored in m_Packet for the expressions that ProcessHTML resolves afterwards.
    ''' </summary>
    Private Sub PreProcess()

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.PreProcess")
    Resume Next
StartProcedure:

        Dim lIndex As Integer
        Dim xDoc As New XmlDocument
        Dim sDbType As String
        Dim vFilter As String
        Dim vFields As String
        Dim sBlock As String
        Dim sName As String
        Dim sOptions As String
        Dim lPos As Integer
        Dim lLength As Integer
        Dim dbRslt As dbResult
        Dim sReplacement As String

        ' Keeps the filter documents loaded below from fetching external resources such as DTDs.
        xDoc.XmlResolver = Nothing

        lIndex = 1
        Do While lIndex > 0

            '''
            ''' [$include page param1 param2]
            '''
            lIndex = InStr(1, m_Contents, "[$include ", vbTextCompare)
            ' Each pass handles the first remaining tag, found case-insensitively, so tags inside
            ' included text are expanded on later passes; the loop ends only when none remain.
            If lIndex = 0 Then
                Exit Do
            End If

            ' Only the first 200 characters are scanned for the closing bracket. lLength is that
            ' bracket's offset, e.g. 16 for "[$include a b c]", so the splice below resumes right
            ' after it.
            sBlock = GetBlock(Mid(m_Contents, lIndex, 200), lLength)
            ' Skips the "$include" word; the three operands are then cut off in turn with
            ' GetBlock, and the remainder is trimmed before the next.
            sOptions = Trim(Mid(sBlock, InStr(sBlock & " ", " ") + 1))
            sName = GetBlock(sOptions, lPos)
            sOptions = Trim(Mid(sOptions, lPos + 1))
            vFilter = GetBlock(sOptions, lPos)
            sOptions = Trim(Mid(sOptions, lPos + 1))
            vFields = GetBlock(sOptions, lPos)

            If Left(sName, 1) = """" Then
                sName = ResolveExpression(sName)
            End If

            vFilter = ResolveExpression(vFilter)
            vFields = ResolveExpression(vFields)

            sReplacement = ""
            ' The included file's "[%param1]" and "[%param2]" placeholders, matched
            ' case-insensitively, receive the resolved second and third operands as plain text.
            sReplacement = FenviLor.GetHtmlFile(sName)
            sReplacement = Replace(sReplacement, "[%param1]", vFilter, , , vbTextCompare)
            sReplacement = Replace(sReplacement, "[%param2]", vFields, , , vbTextCompare)
            ' Splices the replacement text in place of the whole tag.
            m_Contents = Left(m_Contents, lIndex - 1) & sReplacement & Mid(m_Contents, lIndex + lLength)


        Loop

        ' Pages without database tags return here, so they need no session.
        If InStr(m_Contents, "[$Db ", vbTextCompare) = 0 And InStr(m_Contents, "[$PageVars ", vbTextCompare) = 0 Then
            Exit Sub
        End If

        ' Without a session the tags stay in the text, and ProcessHTML later renders them as
        ' nothing.
        If m_Session Is Nothing Then Exit Sub

        Do While True

            ' All [$Db] tags are run before any [$PageVars] tag, whatever their order in the text.
            lIndex = InStr(m_Contents, "[$Db ", vbTextCompare)
            If lIndex = 0 Then
                lIndex = InStr(1, m_Contents, "[$PageVars ", vbTextCompare)
                If lIndex = 0 Then
                    Exit Do
                End If
            End If

            ' The tag, including its XML command, must close within 8000 characters. GetBlock
            ' strips the brackets, so the first word is "$DB" or "$PAGEVARS".
            sBlock = Mid(m_Contents, lIndex, 8000)
            sBlock = GetBlock(sBlock, lPos)
            sDbType = UCase(Left(sBlock, InStr(sBlock & " ", " ") - 1))
            sOptions = Trim(Mid(sBlock, InStr(sBlock & " ", " ") + 1))

            ' The second word names the subpacket the result is stored under; the rest is the
            ' command XML.
            sName = Trim(Left(sOptions, InStr(sOptions & " ", " ") - 1))
            vFilter = Trim(Mid(sOptions, InStr(sOptions & " ", " ") + 1))

            If sDbType = "$PAGEVARS" Then
                vFilter = ResolveExpression(vFilter)
                ' Builds a Get command for ExtraData of entity type USER and the current user's
                ' Id, with the resolved operand as the Type filter.
                vFilter = "<Packet type='Command'><Entity>ExtraData</Entity><Command>Get</Command><Filter><EntityType>USER</EntityType><EntityId>" & m_Session.User.Value("Id", Nothing) & "</EntityId><Type>" & vFilter & "</Type></Filter><Fields><All/></Fields></Packet>"
            Else
                ' Expressions inside the command XML are expanded first, so filters can use
                ' parameters or results of earlier blocks.
                vFilter = ProcessHTML(vFilter)
            End If

            ' The command sent is the root's inner XML, so a wrapper element such as <Packet> is
            ' dropped and only its children go to the session.
            xDoc.LoadXml(vFilter)

            ' Cleared first: a failing command (errors resume) must not leave the last block's result.
            dbRslt = Nothing
            dbRslt = m_Session.dbSynchCommand(xDoc.DocumentElement.InnerXml)
            If dbRslt.Success Then
                ' Storing the packet under the block's name lets later %name references, COUNT and
                ' $FOR loops read the rows.
                m_Packet.SubPacket(sName, False) = dbRslt.Packet
            End If

            ' Removing the tag lets the next pass find the following one; without it the same
            ' block would be run forever.
            m_Contents = Left(m_Contents, lIndex - 1) & Mid(m_Contents, lIndex + lPos)

        Loop

    End Sub

    ''' <summary>
    ''' Order matters: Read, GetParams, PreProcess, translation setup, ProcessHTML, then Translate.
    ''' bForceProcess lets a file type missing from the RequiresProcess list be processed anyway.
    ''' </summary>
    Sub Process(Optional bForceProcess As Boolean = False)

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.Process")
    Resume Next
StartProcedure:

        If Not RequiresProcess And Not bForceProcess Then Exit Sub

        Read()

        If Len(m_Contents) = 0 Then Exit Sub

        ' A "<NoProcess" marker anywhere, in any letter case, leaves the text exactly as read,
        ' without expansion or translation.
        If InStr(m_Contents, "<NoProcess", vbTextCompare) > 0 Then Exit Sub

        ' Parameters are loaded before PreProcess because include operands and command filters may
        ' refer to %Params values.
        GetParams()
        PreProcess()

        ' Set only after PreProcess, so {{...}} expressions resolved there come back untranslated.
        If m_Session IsNot Nothing Then
            m_Translation = m_Session.GetTranslation(My.Application.Info.ProductName)
        Else
            m_Translation = New Translation()
        End If

        ' Translate runs last so that {{...}} markers produced by functions such as @FORMAT, e.g.
        ' "{{Monday}}", are translated too.
        m_Contents = ProcessHTML(m_Contents)
        Translate()

    End Sub


    ''' <summary>
    ''' Copies text outside brackets unchanged and replaces each top-level [...] block with its
    ''' value, appending both to a StringBuilder. [$for] and [$section] blocks also consume the text
    ''' up to their [$next] or [$end] tag. Nested brackets inside a block are handled by GetBlock's
    ''' level counting.
    ''' </summary>
    Private Function ProcessHTML(ByRef sHtml As String) As String

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.ProcessHTML")
    Resume Next
StartProcedure:

        Dim lIndex As Integer
        Dim sBlock As String
        Dim sEndBlock As String
        Dim lLength As Integer
        Dim lCount As Integer
        Dim sTable As String
        Dim sTableAs As String
        Dim sColumn As String
        Dim lPos As Integer
        Dim lEndIf As Integer
        Dim lElseIf As Integer
        Dim lRowIndex As Integer
        Dim sSplit As String

        Dim sRslt As New StringBuilder

        lPos = 1
        lLength = Len(sHtml)
        lIndex = InStr(lPos, sHtml, "[")
        Do While lIndex > 0
            sRslt.Append(Mid(sHtml, lPos, lIndex - lPos))
            ' GetBlock keeps the brackets and reports the offset of the matching "]". For
            ' "ab[%X]cd", lIndex is 3, the block is "[%X]" with lCount 4, so lPos becomes 7, at
            ' "c". The block must close within 4000 characters.
            sBlock = GetBlock(Mid(sHtml, lIndex, 4000), lCount, True)
            lPos = lIndex + lCount

            ' The first word chooses the handling, e.g. "[$for row in Rows]" gives "[$FOR".
            Select Case UCase(Left(sBlock, InStr(sBlock & " ", " ") - 1))
                Case "[$FOR"
                    ' "[$for " is six characters long, so the loop variable starts at position 7;
                    ' "[$for row in Rows]" gives "row".
                    sColumn = Trim(Mid(sBlock, 7, InStr(7, sBlock & " ", " ", vbTextCompare) - 7))
                    ' Searches for the matching "[$next row" tag and its closing bracket; if no
                    ' bracket is found, the body runs to the end of the text.
                    lRowIndex = InStr(lPos, sHtml, "[$next " & sColumn, vbTextCompare)
                    lRowIndex = InStr(lRowIndex, sHtml, "]", vbTextCompare)
                    If lRowIndex = 0 Then
                        lRowIndex = lLength
                    End If
                    ' The opening tag, body and closing tag go together to ResolveDirective's $FOR
                    ' case, which repeats the body for each row; the closing [$next] tag then
                    ' resolves to nothing.
                    sEndBlock = sBlock & Mid(sHtml, lPos, lRowIndex - lPos + 1)
                    lPos = lRowIndex + 1
                    sSplit = ResolveDirective(sEndBlock)

                ' Handles "[$section Name cond]...[$else Name cond]...[$end Name]". The first
                ' section or else branch whose condition holds is expanded recursively. A missing
                ' condition counts as TRUE, and any non-empty value other than "0", "FALSE" or
                ' "OFF" counts as true.
                Case "[$SECTION"
                    sSplit = ""
                    Do While lPos < lLength
                        ' Drops the trailing "]" so the name and condition can be split off;
                        ' searching from position 5 finds the space after either "[$section" or
                        ' "[$else".
                        sBlock = Left(sBlock, Len(sBlock) - 1)
                        sTable = Trim(Mid(sBlock, InStr(5, sBlock & " ", " ", vbTextCompare)))
                        sTableAs = Trim(Mid(sTable, InStr(sTable & " ", " ") + 1))
                        sTable = Left(sTable, InStr(sTable & " ", " ") - 1)

                        If Len(sTableAs) = 0 Then
                            sTableAs = "TRUE"
                        Else
                            sTableAs = ResolveExpression(sTableAs)
                        End If

                        lElseIf = InStr(lPos, sHtml, "[$else " & sTable, vbTextCompare)
                        lEndIf = InStr(lPos, sHtml, "[$end " & sTable, vbTextCompare)
                        ' A missing else or end tag counts as the end of the text.
                        lElseIf = IIf(lElseIf = 0, lLength, lElseIf)
                        lEndIf = IIf(lEndIf = 0, lLength, lEndIf)
                        If Len(sTableAs) > 0 And sTableAs <> "0" And UCase(sTableAs) <> "FALSE" And UCase(sTableAs) <> "OFF" Then
                            ' Only the text up to the nearer of the next else and end tags is
                            ' expanded; processing then resumes after the end tag's bracket.
                            sEndBlock = Mid(sHtml, lPos, Math.Min(lElseIf, lEndIf) - lPos)
                            sSplit = ProcessHTML(sEndBlock)
                            lPos = InStr(lEndIf, sHtml, "]") + 1
                            Exit Do
                        ElseIf lElseIf < lEndIf Then
                            ' The else tag becomes the new block and the loop tests its own
                            ' condition, so chains of else branches are tried in order.
                            lPos = lElseIf
                            sBlock = Mid(sHtml, lPos, (InStr(lPos, sHtml, "]") - lPos) + 1)
                            lPos = lPos + Len(sBlock)

                        Else
                            lPos = InStr(lEndIf, sHtml, "]") + 1
                            Exit Do
                        End If

                    Loop

                    ' When no bracket follows the end tag, InStr gives 0 and lPos becomes 1;
                    ' resetting it to the text length stops the scan from restarting at the top.
                    If lPos <= 1 Then lPos = lLength


                ' Database tags left by PreProcess, for example when there is no session, produce
                ' no output.
                Case "[$DB", "[$PAGEVARS"
                    sSplit = ""

                Case Else
                    ' Other blocks lose their outer brackets and are resolved, so "[%Params\Id]"
                    ' is resolved as "%Params\Id" and a plain "[b]" comes out as "b".
                    sSplit = ResolveExpression(Mid(sBlock, 2, Len(sBlock) - 2))
            End Select

            sRslt.Append(sSplit)

            lIndex = InStr(lPos, sHtml, "[")
        Loop

        sRslt.Append(Mid(sHtml, lPos))

        Return sRslt.ToString

    End Function


    ''' <summary>
    ''' Loads the query string into m_Packet under "Params". A name may carry attributes after "__".
    ''' For example, "?Id__Type_NUMBER=42" stores "42" in Params\Id with attribute Type="NUMBER",
    ''' which ResolveExpression then returns as a number.
    ''' </summary>
    Public Sub GetParams()

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.GetParams")
    Resume Next
StartProcedure:

        Dim sName As String
        Dim sValue As String
        Dim xParam As dbPacket
        Dim xParams As dbPacket
        Dim sParams As String

        xParams = m_Packet.SubPacket("Params", True)
        ' The appended "?" makes text without a question mark yield an empty string, so no
        ' parameters are read.
        sParams = Mid(m_Params, InStr(m_Params & "?", "?") + 1)
        Do While Len(sParams) > 0

            Dim sEncoded As String = Left(sParams, InStr(sParams & "&", "&") - 1)

            sName = Left(sEncoded, InStr(sEncoded & "=", "=") - 1)   '' Param1
            sEncoded = Mid(sEncoded, InStr(sEncoded & "=", "=") + 1)                 '' Value1

            ' Without "__", sValue is empty and the name is kept whole.
            sValue = Mid(sName, InStr(sName & "__", "__") + 2)                       '' Extra encoded values
            sName = Left(sName, InStr(sName & "__", "__") - 1)


            ' Plus signs become spaces before percent-decoding, so an encoded "%2B" still ends up
            ' as a literal plus.
            sEncoded = Replace(sEncoded, "+", " ")
            Dim sDecoded As String = ""
            Do While Len(sEncoded) > 0
                ' Each "%XX" is replaced by the single character with that hex code, e.g. "a%20b"
                ' becomes "a b".
                sDecoded = sDecoded & Left(sEncoded, InStr(sEncoded & "%", "%") - 1)
                sEncoded = Mid(sEncoded, InStr(sEncoded & "%", "%") + 1)
                If Len(sEncoded) = 0 Then Exit Do

                sDecoded = sDecoded & Chr("&h" & Left(sEncoded, 2))
                sEncoded = Mid(sEncoded, 3)
            Loop

            ' In names, "%2b" becomes "ADD_" and any other "%" becomes "_PERC_". Every underscore
            ' then becomes a path separator, so "Filter_Id" is stored at Params\Filter\Id.
            sName = Replace(sName, "%2b", "ADD_", , , vbTextCompare)
            sName = Replace(sName, "%", "_PERC_")
            xParam = xParams.SubPacket(Replace(sName, "_", "\"), True)
            xParam.InnerText = sDecoded

            ' Each "attr_value" pair between "__" separators becomes an attribute of the
            ' parameter's subpacket; the value is taken raw, without decoding.
            Do While Len(sValue) <> 0
                sName = Left(sValue, InStr(sValue & "__", "__") - 1)
                sEncoded = Mid(sName, InStr(sName & "_", "_") + 1)
                sName = Left(sName, InStr(sName & "_", "_") - 1)
                xParam.Attribute(sName, Nothing) = sEncoded
                sValue = Mid(sValue, InStr(sValue & "__", "__") + 2)
            Loop

            sParams = Mid(sParams, InStr(sParams & "&", "&") + 1)
        Loop

    End Sub

    ''' <summary>
    ''' Loads the template once; later calls keep the text already read or processed.
    ''' </summary>
    Public Sub Read()

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.Read")
    Resume Next
StartProcedure:

        If Len(m_Contents) > 0 Then Exit Sub

        ' "DB.XML" has no file of its own. A template is built whose [$db Results ...] tag sends
        ' the Params packet as a command, and whose [%\Results.xml] reference outputs the result
        ' packet's XML.
        If m_Filename = "DB.XML" Then
            m_Contents = "[$db Results " & m_Packet.SubPacket("Params", False).OuterXml & "][%\Results.xml]"
        Else
            m_Contents = FenviLor.GetHtmlFile(m_Filename)
        End If
    End Sub

    ''' <summary>
    ''' Replaces each {{word}} with TranslateWord's result. Text without "{{" is left untouched. An
    ''' unclosed "{{" is translated as an empty word, and scanning resumes four characters after it.
    ''' </summary>
    Public Sub Translate()

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.Translate")
    Resume Next
StartProcedure:

        Dim sRslt As New StringBuilder
        Dim lStart As Integer
        Dim lEnd As Integer
        Dim lIndex As Integer
        Dim sWord As String

        lIndex = 1
        Do While True

            lStart = InStr(lIndex, m_Contents, "{{")
            If lStart = 0 Then
                If lIndex = 1 Then
                    Exit Sub
                End If
                sRslt.Append(Mid(m_Contents, lIndex))
                Exit Do

            End If
            sRslt.Append(Mid(m_Contents, lIndex, lStart - lIndex))

            lEnd = InStr(lStart, m_Contents, "}}")
            If lEnd = 0 Then
                lEnd = lStart + 2
            End If

            sWord = Mid(m_Contents, lStart + 2, lEnd - lStart - 2)
            sWord = TranslateWord(sWord)
            sRslt.Append(sWord)

            lIndex = lEnd + 2
        Loop

        m_Contents = sRslt.ToString

    End Sub

    Public Function TranslateWord(ByVal sWord As String, Optional ByVal p1 As String = "", Optional ByVal p2 As String = "") As String

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.TranslateWord")
    Resume Next
StartProcedure:

        If m_Translation Is Nothing Then
            Return sWord
        Else
            sWord = sWord.Replace(ControlChars.Cr, "")
            sWord = sWord.Replace(ControlChars.Lf, "")
            sWord = sWord.Replace(ControlChars.Tab, "")
            Return m_Translation.Translate(sWord, False, p1, p2)
        End If


    End Function


    ''' <summary>
    ''' Returns the first group of sText and, through Length, the offset of its last character so
    ''' callers can skip past it. The first character picks the delimiters: brackets and parentheses
    ''' nest, "$" runs to "]", a quote to the next quote, "{{" to "}}", and "%" to the next space. A
    ''' number is read up to the next space through Val. Any other text is returned whole, with
    ''' Length set to its length.
    ''' </summary>
    Public Function GetBlock(ByVal sText As String, Optional ByRef Length As Integer = 0, Optional ByVal KeepSeps As Boolean = False) As String

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.GetBlock")
    Resume Next
StartProcedure:

        Dim sRslt As String = ""
        Dim sStartBlock As String
        Dim sEndBlock As String
        Dim lLevel As Integer
        Dim lIndex As Integer

        sStartBlock = Left(sText & " ", 1)
        lLevel = 1

        Select Case sStartBlock
            Case "["
                sEndBlock = "]"
            Case "("
                sEndBlock = ")"
            Case "%"
                sEndBlock = " "
            Case "$"
                sEndBlock = "]"
            Case """"
                sEndBlock = """"
            Case Else

                If Left(sText & "  ", 2) = "{{" Then
                    sStartBlock = "{{"
                    sEndBlock = "}}"

                Else
                    If InStr("0123456789", Left(sText & " ", 1)) Then
                        lIndex = InStr(sText & " ", " ") - 1
                        sRslt = Val(Left(sText, lIndex))
                        Length = lIndex
                        Return sRslt

                    Else
                        sRslt = sText
                        Length = Len(sText)
                        Return sRslt

                    End If
                End If

        End Select

        ' Text shorter than two characters returns the empty string.
        If Len(sText) < 2 Then Return sRslt

        ' The end delimiter is tested before the start one, so a quote closes at the next quote
        ' without nesting. "(a (b) c) rest" closes at offset 9 and yields "a (b) c".
        For lIndex = 2 To Len(sText)
            If Mid(sText, lIndex, Len(sEndBlock)) = sEndBlock Then
                lLevel = lLevel - 1
                If lLevel <= 0 Then
                    Exit For
                End If

            ElseIf Mid(sText, lIndex, Len(sStartBlock)) = sStartBlock Then
                lLevel = lLevel + 1

            End If
        Next
        ' If no end delimiter is found, the loop leaves lIndex at one past the text's length.
        Length = lIndex

        ' A %-reference keeps its "%": "%Params\Id rest" returns "%Params\Id" with Length 11.
        If sStartBlock = "%" Then
            sRslt = Left(sText, lIndex - 1)
            Return sRslt
        End If

        ' With KeepSeps the delimiters stay on, except that a "$" group loses its closing bracket.
        If KeepSeps Then
            If sStartBlock = "$" Then
                sEndBlock = ""
            End If
            sRslt = sStartBlock & Mid(sText, Len(sStartBlock) + 1, lIndex - Len(sStartBlock) - 1) & sEndBlock
            Return sRslt
        End If

        sRslt = Mid(sText, Len(sStartBlock) + 1, lIndex - Len(sStartBlock) - 1)

        Return sRslt
    End Function

    ''' <summary>
    ''' Turns one expression into a value, chosen by its first character. It handles bracketed
    ''' expressions, $ directives, @ functions, parenthesised equations, {{...}} translations,
    ''' %-references into packet data and quoted literals. Anything else is returned as it stands.
    ''' </summary>
    Public Function ResolveExpression(ByVal sExpr As String) As Object

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.ResolveExpression")
    Resume Next
StartProcedure:

        Dim bFormat As Boolean = False
        Dim sField As String = ""
        Dim xData As dbPacket
        Dim vValue As Object

        If Len(sExpr) = 0 Then Return ""

        Select Case Left(sExpr, 1)
            Case "["
                ' Only a bracket followed by $, @, ( or % is unwrapped and resolved; other
                ' bracketed text is returned with its brackets.
                If InStr("$@(%", Mid(sExpr, 2, 1)) > 0 Then
                    Return ResolveExpression(GetBlock(sExpr))
                Else
                    Return sExpr
                End If

            Case "$"
                Return ResolveDirective(sExpr)

            Case "@"
                Return ResolveFunction(sExpr)

            Case "("
                Return ResolveEquation(GetBlock(sExpr))

            Case "{"
                Return TranslateWord(GetBlock(sExpr))

            Case "%"
                ' Slashes are accepted as path separators, and the flag turns backslashes in the
                ' result back into slashes.
                If InStr(sExpr, "/") Then
                    bFormat = True
                    sExpr = Replace(sExpr, "/", "\")
                End If

                ' Nested expressions inside the reference are expanded first, so a path can be
                ' built from other values.
                If InStr(sExpr, "[") > 0 Then
                    sExpr = ProcessHTML(sExpr)
                End If

                sExpr = Mid(sExpr, 2)
                ' Text after the first dot selects a field: "%Params\Id.Type" reads the Type
                ' attribute of Params\Id.
                sField = Mid(sExpr, InStr(sExpr & ".", ".") + 1)
                sExpr = Left(sExpr, InStr(sExpr & ".", ".") - 1)

                ' The first path segment chooses the source. USER and POLICY read from the
                ' session, SYSTEM and ENTERPRISE give empty text, and any other path is looked up
                ' in m_Packet.
                Select Case UCase(Left(sExpr, InStr(sExpr & "\", "\") - 1))
                    Case "USER"
                        sExpr = Mid(sExpr, InStr(sExpr & "\", "\") + 1)
                        xData = m_Session.User.SubPacket(sExpr, False)
                    Case "POLICY"
                        sExpr = Mid(sExpr, InStr(sExpr & "\", "\") + 1)
                        xData = m_Session.Policy.SubPacket(sExpr, False)
                    Case "SYSTEM"
                        Return ""
                    Case "ENTERPRISE"

                        Return ""

                    Case Else
                        xData = m_Packet.SubPacket(sExpr, False)
                End Select

                If xData Is Nothing Then Return ""

                ' With no field, a packet whose Type attribute is NUMBER yields a number through
                ' Val, so "042" gives 42 and equations compare it numerically.
                If Len(sField) = 0 Then
                    '''
                    '''  Return the value
                    If UCase(xData.Attribute("Type", "")) = "NUMBER" Then
                        vValue = Val(xData.InnerText)
                    Else
                        vValue = xData.InnerText
                    End If

                ElseIf UCase(sField) = "NAME" Then
                    '''
                    '''  Return the packet name
                    vValue = xData.Attribute("Name", xData.Name)

                ElseIf UCase(sField) = "XML" Then
                    Return xData.OuterXml

                ElseIf UCase(sField) = "INNERXML" Then
                    Return xData.InnerXml

                ElseIf UCase(sField) = "MERGE" Then
                    ' MERGE is true only when the text is exactly "*".
                    vValue = (xData.InnerText = "*")


                Else
                    '''
                    '''  Return the attribute
                    vValue = xData.Attribute(sField, Nothing)

                End If

                If bFormat Then
                    Return Replace(vValue, "\", "/")
                End If

                If Len(vValue) = 0 Then
                    Return ""
                End If

                If VarType(vValue) = VariantType.String Then
                    Return vValue

                Else
                    Return vValue

                End If

            ' Quoted text comes back without its quotes and is not resolved further.
            Case """"
                Return GetBlock(sExpr)

            Case Else
                Return sExpr
        End Select

    End Function

    ''' <summary>
    ''' Handles "$name operands" text. The name is the word after "$", upper-cased; unknown names,
    ''' REM and NEXT produce empty text.
    ''' </summary>
    Public Function ResolveDirective(ByVal sExpr As String) As Object

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.ResolveDirective")
    Resume Next
StartProcedure:

        Dim lCount As Integer
        Dim lPos As Integer
        Dim sDirective As String
        Dim sExpr2 As String
        Dim sExpr3 As String
        Dim xData As dbPacket
        Dim sVar As String

        sDirective = UCase(Mid(sExpr, 2, InStr(sExpr & " ", " ") - 2))
        sExpr2 = Mid(sExpr, InStr(sExpr & " ", " ") + 1)
        ResolveDirective = ""

        Select Case sDirective
            Case "XML"
                Dim xNode As New XmlDocument
                Dim sDbName As String
                Dim sPage As String
                Dim upPage As HtmlFile

                xNode.XmlResolver = Nothing

                ' "$xml Name page" builds the other page with this page's session, parameters and
                ' packet, processes it, parses the result as XML and stores it under Name. Process
                ' reads that page only when its type is in the RequiresProcess list.
                sDbName = Left(sExpr2, InStr(sExpr2 & " ", " ") - 1)
                sExpr2 = Trim(Mid(sExpr2, Len(sDbName) + 1))

                sPage = ResolveExpression(sExpr2) & ""
                upPage = New HtmlFile(m_Session, sPage, m_Params, m_Packet)
                upPage.PreProcess()
                upPage.Process()

                sExpr3 = upPage.GetText()
                xNode.LoadXml(sExpr3)
                m_Packet.SubPacket(sDbName, False) = New dbPacket(xNode.DocumentElement)


            Case "IF"
                ' "$if cond then else": each operand is a GetBlock group, so `$if (%A = 1) "yes"
                ' "no"` returns "yes" when the equation gives True. The condition is tested like a
                ' section's: empty text, "0", "FALSE" and "OFF" are false.
                sVar = GetBlock(sExpr2, lPos, True)
                sExpr2 = Trim(Mid(sExpr2, lPos + 1))
                sDirective = ResolveExpression(sVar) & ""

                sVar = GetBlock(sExpr2, lPos, True)
                sExpr2 = Trim(Mid(sExpr2, lPos + 1))

                If Len(sDirective) > 0 And sDirective <> "0" And UCase(sDirective) <> "FALSE" And UCase(sDirective) <> "OFF" Then
                    Return ResolveExpression(sVar)
                Else
                    Return ResolveExpression(sExpr2)
                End If

            ' The second operand is used when HtmlExist rejects the resolved first operand.
            Case "FILEEXIST"
                sVar = GetBlock(sExpr2, lPos)
                sExpr2 = Trim(Mid(sExpr2, lPos + IIf(Left(sExpr2 & " ", 1) = "%", 1, 3)))
                sDirective = ResolveExpression(sVar)
                If Not HtmlExist(sDirective) Then
                    sDirective = ResolveExpression(sExpr2)
                End If

                ResolveDirective = sDirective
                Return ResolveDirective

            ' Wraps a non-empty value in an element named by the second operand or, when there is
            ' none, by FileEnd of the first operand's text.
            Case "XMLEXIST"
                sVar = GetBlock(sExpr2, lPos)
                sExpr2 = Trim(Mid(sExpr2, lPos + IIf(Left(sExpr2 & " ", 1) = "%", 1, 3)))
                sDirective = ResolveExpression(sVar)
                If Len(sExpr2) = 0 Then
                    sExpr2 = FileEnd(sVar)
                End If
                If Len(sDirective & "") > 0 Then
                    sDirective = "<" & sExpr2 & ">" & sDirective & "</" & sExpr2 & ">"
                End If

                ResolveDirective = sDirective
                Return ResolveDirective

            ' Falls back to the second operand when the first resolves to empty text.
            Case "EXIST"
                sVar = GetBlock(sExpr2, lPos)
                sExpr2 = Trim(Mid(sExpr2, lPos + 1))
                sDirective = ResolveExpression(sVar)
                If Len(sDirective) = 0 Then
                    sDirective = ResolveExpression(sExpr2)
                End If

                ResolveDirective = sDirective
                Return ResolveDirective

            ' "$optional Tag expr" gives "<Tag>value</Tag>", or nothing when the value is empty.
            Case "OPTIONAL"
                sVar = Left(sExpr2, InStr(sExpr2 & " ", " ") - 1)
                sExpr2 = Trim(Mid(sExpr2, Len(sVar) + 1))
                sDirective = ResolveExpression(sExpr2)
                If Len(sDirective) > 0 Then
                    ResolveDirective = "<" & sVar & ">" & sDirective & "</" & sVar & ">"
                End If

                Return ResolveDirective

            Case "DATE"
                If Len(sExpr2) > 0 Then
                    sDirective = ResolveExpression(sExpr2)
                    If Len(sDirective) > 0 Then
                        ' A value enclosed in "#" is read by position: year from characters 2 to
                        ' 5, month from 7 and 8, day from 10 and 11. Other text goes through
                        ' CDate.
                        If Left(sDirective & " ", 1) & Right(" " & sDirective, 1) = "##" Then
                            ResolveDirective = DateSerial(Val(Mid(sDirective, 2, 4)), Val(Mid(sDirective, 7, 2)), Val(Mid(sDirective, 10, 2)))
                        Else
                            ResolveDirective = CDate(sDirective)
                        End If
                    End If
                    Return ResolveDirective
                Else
                    ResolveDirective = Today.ToShortDateString
                    Return ResolveDirective
                End If

            Case "TIME"
                If Len(sExpr2) > 0 Then
                    sDirective = ResolveExpression(sExpr2)
                    If Len(sDirective) > 0 Then
                        ' For "#...#" values the time is the text after the first space, with "#"
                        ' removed; other values are formatted as HH:mm:ss.
                        If Left(sDirective & " ", 1) & Right(" " & sDirective, 1) = "##" Then
                            sDirective = Trim(Mid(sDirective, InStr(sDirective & " ", " ") + 1))
                            ResolveDirective = Replace(sDirective, "#", "")
                        Else
                            ResolveDirective = Format(CDate(sDirective), "HH:mm:ss")
                        End If
                    End If
                    Return ResolveDirective
                Else
                    ResolveDirective = Now.ToShortTimeString
                    Return ResolveDirective
                End If

            Case "REM", "REMARK"
                Return ResolveDirective

            Case "COUNT"
                ' Number of child packets under the named path.
                ResolveDirective = m_Packet.SubPacket(sExpr2, False).SubPackets.Count
                Return ResolveDirective

            Case "SET"
                ' "$set Var ...": the variable name is upper-cased. Operands starting with a
                ' quote, @, $, % or ( are resolved in turn and concatenated. Bracketed text is
                ' expanded as template text, and a bare name copies that subpacket.
                sVar = UCase(Left(sExpr2, InStr(sExpr2 & " ", " ") - 1))
                sExpr2 = Mid(sExpr2, InStr(sExpr2 & " ", " ") + 1)

                If InStr("""@$%(", Left(sExpr2, 1)) Then
                    sDirective = ""
                    Do While Len(sExpr2) > 0

                        lPos = 1
                        ' Parentheses are kept so the text is still resolved as an equation. A
                        ' quoted operand loses its quotes, and its inner text is resolved only if
                        ' it starts with one of those characters.
                        sExpr3 = GetBlock(sExpr2, lCount, Left(sExpr2, 1) = "(")
                        sExpr2 = Trim(Mid(sExpr2, lCount + 1))

                        If InStr("""@$%(", Left(sExpr3, 1)) Then
                            sExpr3 = ResolveExpression(sExpr3)
                        End If
                        sDirective = sDirective & sExpr3
                    Loop
                    m_Packet.Value(sVar, True) = sDirective


                ElseIf InStr("[", Left(sExpr2, 1)) Then
                    sDirective = ProcessHTML(sExpr2)
                    m_Packet.Value(sVar, True) = sDirective


                Else
                    m_Packet.SubPacket(sVar, False) = m_Packet.SubPacket(sExpr2, False)

                End If

                Return ResolveDirective

            Case "TRANSLATE"
                ' "$translate word p1 p2": the word is used as given, while both parameters are
                ' resolved.
                sVar = GetBlock(sExpr2, lPos)
                sExpr2 = Trim(Mid(sExpr2, lPos + 1))
                sDirective = GetBlock(sExpr2, lPos, True)
                sExpr2 = Trim(Mid(sExpr2, lPos + IIf(Left(sExpr2 & " ", 1) = "%", 1, 3)))
                ResolveDirective = TranslateWord(sVar, ResolveExpression(sDirective) & "", ResolveExpression(GetBlock(sExpr2, 0, True)) & "")

                Return ResolveDirective

            Case "$FOR"
                Dim sList As String

                ' The text before " in " holds the loop variable and an optional counter name.
                ' "row idx in Rows" sets ROW to each child of Rows and IDX to its position,
                ' counting from 1.
                sVar = UCase(Left(sExpr2, InStr(1, sExpr2 & " in ", " in ", vbTextCompare) - 1))
                sList = Mid(sVar, InStr(sVar & " ", " ") + 1)
                sVar = Left(sVar, InStr(sVar & " ", " ") - 1)
                sExpr2 = Mid(sExpr2, InStr(1, sExpr2 & " in ", " in ", vbTextCompare) + 4)

                ' After the first "]" comes the loop body with its closing [$next] tag, which is
                ' expanded once per row.
                sExpr3 = Mid(sExpr2, InStr(sExpr2 & "]", "]") + 1)
                sExpr2 = Left(sExpr2, InStr(sExpr2 & "]", "]") - 1)
                sDirective = ""
                For Each xData In m_Packet.SubPacket(sExpr2, False).SubPackets
                    lCount = lCount + 1
                    ' Children without an XML element are skipped but still counted.
                    If xData.XmlElement("") IsNot Nothing Then
                        m_Packet.SubPacket(sVar, False) = xData
                        m_Packet.SubPacket(sVar, False).Attribute("Name", Nothing) = xData.Name
                        If Len(sList) > 0 Then
                            m_Packet.Value(sList, Nothing) = lCount
                        End If
                        sDirective = sDirective & ProcessHTML(sExpr3)
                    End If
                Next

                ' The loop variable is removed and the counter cleared, so text after the loop
                ' does not see the last row.
                m_Packet.SubPacket(sVar, False) = Nothing
                If Len(sList) > 0 Then m_Packet.Value(sList, Nothing) = ""

                ResolveDirective = sDirective
                Return ResolveDirective

            Case "NEXT"

            Case Else
        End Select

        Return ResolveDirective


    End Function

    ''' <summary>
    ''' Evaluates "left op right" after its outer parentheses have been stripped. Both sides are
    ''' GetBlock groups resolved as expressions. With no operator the left value is returned, which
    ''' lets callers wrap a plain value in parentheses.
    ''' </summary>
    Public Function ResolveEquation(ByVal sExpr As String) As Object

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.ResolveEquation")
    Resume Next
StartProcedure:

        Dim lIndex As Integer

        Dim sOper1 As String = GetBlock(sExpr, lIndex, True)
        Dim sOper2 As Object = ResolveExpression(sOper1)
        sExpr = Trim(Mid(sExpr, lIndex + 1))

        sOper1 = Trim(Left(sExpr, InStr(sExpr & " ", " ") - 1))
        sExpr = Trim(Mid(sExpr, InStr(sExpr & " ", " ") + 1))
        Dim sOper3 As Object = ResolveExpression(GetBlock(sExpr, 0, True))

        ' A numeric left side converts the right side with Val. So 42 > "7" compares numbers and
        ' gives True, where the strings "42" and "7" would compare the other way.
        Select Case VarType(sOper2)
            Case VariantType.Decimal, VariantType.Double, VariantType.Integer, VariantType.Single, VariantType.Long
                sOper3 = Val(sOper3)
        End Select

        Select Case UCase(sOper1)

            Case "="
                Return (sOper2 = sOper3)

            Case "<"
                Return (sOper2 < sOper3)

            Case ">"
                Return (sOper2 > sOper3)

            Case "<="
                Return (sOper2 <= sOper3)

            Case ">="
                Return (sOper2 >= sOper3)

            Case "<>"
                Return (sOper2 <> sOper3)

            Case "+"
                Return Val(sOper2 & "") + Val(sOper3 & "")

            Case "-"
                Return Val(sOper2 & "") - Val(sOper3 & "")

            Case "/"
                ' Division by zero returns 0.
                If Val(sOper3) = 0 Then
                    Return 0
                Else
                    Return Val(sOper2 & "") / Val(sOper3 & "")
                End If

            Case "*"
                Return Val(sOper2 & "") * Val(sOper3 & "")

            Case "%", "MOD"
                Return Val(Val(sOper2 & "")) Mod Val(Val(sOper3 & ""))

            Case "^"
                Return Val(sOper2 & "") ^ Val(sOper3 & "")

            Case "&"
                Return sOper2 & sOper3

            Case "AND"
                Return (sOper2 And sOper3)

            Case "OR"
                ' Empty operands count as False.
                Return IIf(Len(sOper2) <> 0, sOper2, False) Or IIf(Len(sOper3) <> 0, sOper3, False)

            Case "IN", "INLIST"
                ' Tests comma-list membership, case-insensitively: "b" in "a,b,c" becomes ",b,"
                ' within ",a,b,c," and gives True.
                Return InStr(1, "," & sOper3 & ",", "," & sOper2 & ",", vbTextCompare) > 0

            Case Else
                Return sOper2

        End Select

    End Function

    Public Function ResolveFunction(ByVal sExpr As String) As Object

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.ResolveFunction")
    Resume Next
StartProcedure:

        Dim sFunction As String
        Dim sExpr2 As String
        Dim sExpr3 As String
        Dim sExpr4 As String
        Dim sExpr5 As String
        Dim lCount As Long
        Dim xData As dbPacket
        Dim xFilter As dbPacket
        Dim xParam As dbPacket
        Dim xResponse As dbPacket
        Dim dPercent As Double

        sFunction = UCase(Mid(sExpr, 2, InStr(sExpr & " ", " ") - 2))
        sExpr5 = Mid(sExpr, InStr(sExpr & " ", " ") + 1)

        sExpr2 = GetBlock(sExpr5, lCount, True)
        sExpr5 = Trim(Mid(sExpr5, lCount + 1))
        sExpr3 = GetBlock(sExpr5, lCount, True)
        sExpr5 = Trim(Mid(sExpr5, lCount + 1))
        sExpr4 = GetBlock(sExpr5, lCount, True)
        sExpr5 = Trim(Mid(sExpr5, lCount + 1))
        sExpr = GetBlock(sExpr5, lCount, True)

        ResolveFunction = ""

        Select Case sFunction

            Case "IMAGEPATH"
                '''
                '''  Set the Image rendering place
                ResolveFunction = "res://" & My.Application.Info.DirectoryPath & "\Images.dll/23/"


            Case "PAGENAME"
                ResolveFunction = UCase(FileEnd(m_Filename))

            Case "APPLICATIONNAME"
                ResolveFunction = Common.GetSetting("Machine\ApplicationName", "UnifiedCommunications")

            Case "UCSERVER.IP"

                ' The loopback address is replaced by the session's local address.
                If FenviLor.UCServer = "127.0.0.1" Then
                    ResolveFunction = m_Session.LocalIP
                Else
                    ResolveFunction = FenviLor.UCServer
                End If

            Case "SESSION.ID"
                ResolveFunction = m_Session.Id

            Case "SESSION.LANGUAGE"
                ResolveFunction = m_Session.Language

            Case "USER.ID"
                ResolveFunction = m_Session.User.Value("Id", Nothing)

            Case "HTTPSERVER.PUBLICIP"
                sFunction = m_Packet.Value("Host", Nothing)
                ' Drops any port from the Host value: "host:8080" gives "host".
                ResolveFunction = Left(sFunction, InStr(sFunction & ":", ":") - 1)


            Case "CLIENT.IP"
                lCount = m_Packet.Value("HttpIndex", 0)
                ResolveFunction = m_Session.LocalIP


            Case "HTTPSERVER.LOCALIP"

            Case "AGGREGATEMAX", "AGGREGATEMIN", "AGGREGATESUM", "AGGREGATEAVE"
                ' A plain first operand is taken whole. So "@AggregateSum Rows Amount" arrives as
                ' "Rows Amount" and is split into the packet and the field to total.
                sExpr3 = Trim(Mid(sExpr2, InStr(sExpr2 & " ", " ") + 1))
                sExpr2 = Trim(Left(sExpr2, InStr(sExpr2 & " ", " ") - 1))
                xData = m_Packet.SubPacket(sExpr2, False)
                ResolveFunction = Aggregate(sFunction, xData, sExpr3)

            Case "COUNT"

                ResolveFunction = m_Packet.SubPacket(sExpr2, False).SubPackets.Count

            Case "MODIFYURL"
                sExpr2 = ResolveExpression(sExpr2)
                sExpr3 = ResolveExpression(sExpr3)

                ' "@ModifyUrl "b" "9"" on "page.htm?a=1&b=2&c=3" cuts before "&b=", drops the old
                ' pair and gives "page.htm?a=1&b=9&c=3". A missing parameter is appended with "?"
                ' or "&".
                sExpr = m_Url

                If InStr(1, sExpr, "&" & sExpr2 & "=", vbTextCompare) Then
                    sExpr4 = Left(sExpr, InStr(1, sExpr, "&" & sExpr2 & "=", vbTextCompare) - 1)

                Else
                    sExpr4 = Left(sExpr, InStr(1, sExpr & "?" & sExpr2 & "=", "?" & sExpr2 & "=", vbTextCompare) - 1)

                End If
                sExpr = Mid(sExpr, Len(sExpr4) + 2)
                sExpr = Mid(sExpr, InStr(sExpr & "&", "&") + 1)
                If Len(sExpr) > 0 Then
                    sExpr = "&" & sExpr
                End If

                Return sExpr4 & IIf(InStr(sExpr4, "?") > 0, "&", "?") & sExpr2 & "=" & sExpr3 & sExpr


            Case "PERCENT"
                ' Operands are wrapped as equations, so they may be expressions or plain values.
                ' With a total of 12, a part of 3 and 0 decimals, the result is "25%". An empty or
                ' zero total gives empty text.
                sExpr2 = ResolveExpression("(" & sExpr2 & ")")
                sExpr3 = ResolveExpression("(" & sExpr3 & ")")
                If Len(sExpr2) = 0 Or Len(sExpr3) = 0 Or Val(sExpr2) = 0 Then
                    Return ResolveFunction
                End If
                dPercent = CDbl(sExpr3) / CDbl(sExpr2) * 100
                ResolveFunction = Math.Round(dPercent, CInt(Val(sExpr4))) & "%"

            Case "COST"
                sExpr2 = ResolveExpression("(" & sExpr2 & ")")
                ' The value is in hundredths: 1250 becomes 12.50, in the current culture's
                ' currency format.
                ResolveFunction = FormatCurrency(CDbl(sExpr2) / 100, 2, TriState.True)

            Case "LOOKUP"
                sExpr2 = ResolveExpression(sExpr2)
                sExpr3 = ResolveExpression(sExpr3)
                ' Finds "key,value" in a ";"-separated list: "b" in "a,Apple;b,Banana" gives
                ' "Banana". An unmatched key returns Proper of the key, or the fourth operand when
                ' the key is empty.
                lCount = InStr(1, ";" & sExpr3, ";" & sExpr2 & ",", vbTextCompare)
                ResolveFunction = sExpr2
                If lCount = 0 Then
                    If Len(sExpr2) > 0 Then
                        ResolveFunction = Proper(sExpr2, False)
                        Return ResolveFunction
                    Else
                        ResolveFunction = sExpr4
                        Return ResolveFunction
                    End If
                End If
                sExpr3 = Mid(sExpr3, lCount)
                sExpr3 = Mid(sExpr3, InStr(sExpr3 & ",", ",") + 1)
                sExpr3 = Left(sExpr3, InStr(sExpr3 & ";", ";") - 1)
                ResolveFunction = sExpr3
                Return ResolveFunction


            Case "EVAL"
                ' The resolved value is itself expanded as template text.
                sExpr2 = ResolveExpression("(" & sExpr2 & ")")
                ResolveFunction = ProcessHTML(sExpr2)


            Case "PROPER"
                sExpr2 = ResolveExpression(sExpr2)
                ResolveFunction = Proper(sExpr2, False)


            Case "SENTENCE"
                sExpr2 = ResolveExpression(sExpr2)
                ' Values enclosed in "#" become dates, read by position as in $DATE.
                If Left(sExpr2, 1) & Right(sExpr2, 1) = "##" Then
                    ResolveFunction = DateSerial(Val(Mid(sExpr2, 2, 4)), Val(Mid(sExpr2, 7, 2)), Val(Mid(sExpr2, 10, 2)))
                Else
                    ResolveFunction = Proper(sExpr2, True)
                End If


            Case "LEFT"
                ' Lengths and start positions come from the raw operands through Val and are not
                ' resolved.
                ResolveFunction = Left(ResolveExpression(sExpr2), Val(sExpr3))

            Case "MID"
                ResolveFunction = Mid(ResolveExpression(sExpr2), Val(sExpr3), Val(sExpr4))

            Case "RIGHT"
                ResolveFunction = Right(ResolveExpression(sExpr2), Val(sExpr3))

            Case "INT"
                sExpr2 = Val(ResolveExpression("(" & sExpr2 & ")") & "")
                sExpr3 = Val(ResolveExpression("(" & sExpr3 & ")") & "")
                ' A non-zero second operand rounds fractional values up: 2.1 gives 3, while with 0
                ' it gives 2.
                If sExpr3 <> 0 And Int(sExpr2) <> sExpr2 Then
                    sExpr2 = CDbl(sExpr2) + 1
                End If
                ResolveFunction = Int(sExpr2)

            Case "FIX"
                sExpr2 = ResolveExpression("(" & sExpr2 & ")") & ""
                If Len(sExpr2) = 0 Then
                    Return ResolveFunction
                End If
                dPercent = Val(sExpr2)
                ' Math.Round rounds halves to even, so 2.5 with 0 decimals gives 2.
                ResolveFunction = Math.Round(dPercent, CInt(Val(sExpr3)))

            Case "COLOR"
                ' Gives each key a lasting colour. A key seen before returns its stored
                ' "Color"+key value. Otherwise the next entry of the fixed list of 18 is stored,
                ' and the ColorIndex counter, starting at 1, advances. An empty key always takes a
                ' new entry.
                sExpr2 = "Color" & Replace(ResolveExpression(sExpr2) & "", " ", "")
                If sExpr2 = "Color" Then
                    sExpr3 = ""
                Else
                    sExpr3 = m_Packet.Value(sExpr2, Nothing)
                End If

                If Len(sExpr3) = 0 Then

                    sExpr4 = m_Packet.Value("ColorIndex", 1)
                    ' An error from Choose here is ignored rather than sent to the handler.
                    On Error Resume Next
                    sExpr3 = Choose(CDbl(sExpr4), "aa6666", "33ff33", "ff3333", _
                                    "3333ff", "ffff33", "666666", "66aa66", _
                                    "6666aa", "66aaaa", "aa66aa", "663300", _
                                    "336600", "00aa22", "006666", "660066", _
                                    "aaaa00", "aa00aa", "336633")
                    On Error GoTo ErrorHandler

                    m_Packet.Value(sExpr2, Nothing) = sExpr3
                    m_Packet.Value("ColorIndex", Nothing) = CDbl(sExpr4) + 1.0#
                End If
                ResolveFunction = sExpr3

            Case "NOW"
                sExpr2 = ResolveExpression(sExpr2)

                Select Case UCase(sExpr2)
                    Case "FULL DATE"
                        ResolveFunction = Format(Now, "dddd, dd MMMM yyyy")
                    Case Else
                        ResolveFunction = Format(Now, sExpr2)
                End Select


            Case "FORMAT"
                sExpr2 = ResolveExpression(sExpr2)
                sExpr3 = ResolveExpression(sExpr3)

                ' The second operand is a space-separated list of formatters applied left to
                ' right, e.g. "DATE2" or "NONE PROPER". Many of them emit {{...}} markers, which
                ' the final Translate pass translates.
                Do While Len(sExpr3) > 0

                    Select Case UCase(Left(sExpr3, InStr(sExpr3 & " ", " ") - 1))
                        Case "PROPER"
                            sExpr2 = Proper(sExpr2 & "", False)

                        Case "DOW"
                            ' 1 gives {{Sunday}}, through 7 for {{Saturday}}.
                            sExpr2 = Choose(Val(sExpr2), "{{Sunday}}", "{{Monday}}", "{{Tuesday}}", _
                            "{{Wednesday}}", "{{Thursday}}", "{{Friday}}", "{{Saturday}}")

                        Case "TIME"
                            If Left(sExpr2, 1) = "#" Then
                                sExpr2 = Mid(sExpr2, 2)
                            End If
                            ' After an optional leading "#", hours, minutes and seconds come from
                            ' characters 12-13, 15-16 and 18-19.
                            sExpr2 = TimeSerial(Val(Mid(sExpr2, 12, 2)), Val(Mid(sExpr2, 15, 2)), Val(Mid(sExpr2, 18, 2)))
                        Case "DATE"
                            If Len(sExpr2) = 0 Then
                                Return ""
                            End If

                            If Left(sExpr2, 1) = "#" Then
                                sExpr2 = Mid(sExpr2, 2)
                            End If
                            ' Year, month and day come from characters 1-4, 6-7 and 9-10; the
                            ' result reads day, {{month}}, year.
                            sExpr2 = DateSerial(Val(Mid(sExpr2, 1, 4)), Val(Mid(sExpr2, 6, 2)), Val(Mid(sExpr2, 9, 2)))
                            sExpr2 = DateAndTime.Day(CDate(sExpr2)) & " {{" & Choose(Month(CDate(sExpr2)), _
                            "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", _
                            "Aug", "Sep", "Oct", "Nov", "Dec") & "}} " & Year(CDate(sExpr2))

                        Case "DATE2"
                            If Len(sExpr2) = 0 Then
                                Return ""
                            End If

                            If Left(sExpr2, 1) = "#" Then
                                sExpr2 = Mid(sExpr2, 2)
                            End If
                            sExpr2 = DateSerial(Val(Mid(sExpr2, 1, 4)), Val(Mid(sExpr2, 6, 2)), Val(Mid(sExpr2, 9, 2)))

                            ' Shows today and yesterday by name and dates two to seven days back
                            ' as the weekday. Older or future dates appear as day, month and year.
                            If CDate(sExpr2) = Today Then
                                sExpr2 = "{{Today}}"

                            ElseIf CDate(sExpr2) = DateAdd(DateInterval.Day, -1, Today) Then
                                sExpr2 = "{{Yesterday}}"

                            ElseIf CDate(sExpr2) <= DateAdd(DateInterval.Day, -2, Today) And CDate(sExpr2) >= DateAdd(DateInterval.Day, -7, Today) Then
                                sExpr2 = Choose(Weekday(CDate(sExpr2), FirstDayOfWeek.Sunday), "{{Sunday}}", "{{Monday}}", "{{Tuesday}}", _
                                                    "{{Wednesday}}", "{{Thursday}}", "{{Friday}}", "{{Saturday}}")
                            Else
                                sExpr2 = DateAndTime.Day(CDate(sExpr2)) & " {{" & Choose(Month(CDate(sExpr2)), _
                                "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", _
                                "Aug", "Sep", "Oct", "Nov", "Dec") & "}} " & Year(CDate(sExpr2))
                            End If

                        Case "DIRECTION"
                            Select Case UCase(sExpr2)
                                Case "I"
                                    sExpr2 = "{{In}}"

                                Case "O"
                                    sExpr2 = "{{Out}}"

                                Case "N"
                                    sExpr2 = "{{Internal}}"

                            End Select

                        Case "NONE"
                            If Len(sExpr2) = 0 Then
                                sExpr2 = "({{None}})"
                            End If

                        Case "UNKNOWN"
                            If Len(sExpr2) = 0 Then
                                sExpr2 = "({{Unknown}})"
                            End If

                        Case "HOUR"
                            ' "9" gives "9:00-9:59".
                            sExpr2 = Val(sExpr2) & ":00-" & sExpr2 & ":59"

                        Case "DURATION", "COST"
                            ' The formatter word is used as the function name, so DURATION runs
                            ' @DURATION on the numeric value.
                            sExpr2 = ResolveFunction("@" & Left(sExpr3, InStr(sExpr3 & " ", " ") - 1) & " " & Val(sExpr2))

                        Case "DURATION2"
                            sExpr2 = ResolveFunction("@Duration2 " & Val(sExpr2))

                        Case "DURATIONCLASS"
                            Select Case UCase(sExpr2)
                                Case "A"
                                    sExpr2 = "{{Over one hour}}"
                                Case "B"
                                    sExpr2 = "{{Over thirty minutes}}"
                                Case "C"
                                    sExpr2 = "{{Over five minutes}}"
                                Case "D"
                                    sExpr2 = "{{Over one minute}}"
                                Case "E"
                                    sExpr2 = "{{Less than one minute}}"
                                Case Else
                                    sExpr2 = sExpr2
                            End Select

                        Case "COSTCLASS"
                            Select Case UCase(sExpr2)
                                Case "A"
                                    sExpr2 = "{{More than}} " & FormatCurrency(10, 0, TriState.True)
                                Case "B"
                                    sExpr2 = "{{More than}} " & FormatCurrency(5, 0, TriState.True)
                                Case "C"
                                    sExpr2 = "{{More than}} " & FormatCurrency(1, 0, TriState.True)
                                Case "D"
                                    sExpr2 = "{{Less than}} " & FormatCurrency(1, 0, TriState.True)
                                Case "E"
                                    sExpr2 = "({{No cost}})"
                                Case Else
                                    sExpr2 = sExpr2
                            End Select

                        Case "FLAG"
                            Select Case UCase(sExpr2)
                                Case "A"
                                    sExpr2 = "A - {{Green}}"
                                Case "B"
                                    sExpr2 = "B - {{Red}}"
                                Case "C"
                                    sExpr2 = "C - {{Blue}}"
                                Case "D"
                                    sExpr2 = "D - {{Yellow}}"
                                Case Else
                                    sExpr2 = "({{No flag}})"
                            End Select

                    End Select

                    sExpr3 = Trim(Mid(sExpr3, InStr(sExpr3 & " ", " ") + 1))
                Loop
                ResolveFunction = sExpr2


            Case "DURATION"
                ' Splits seconds into hours, minutes and seconds, using at most the given number
                ' of units (default 3). 3725 gives counts 1, 2 and 5. Each unit is looked up
                ' through TranslateWord with its count as the first parameter, and the units are
                ' joined with ", ".
                lCount = Val(ResolveExpression(sExpr2))
                sExpr3 = Val(sExpr3 & "")
                If sExpr3 = 0 Then sExpr3 = 3

                If lCount > 3600 Then
                    ' The last unit allowed is rounded and earlier ones are truncated: 5400
                    ' seconds with one unit gives Math.Round(1.5) = 2 hours. Exactly 3600 is not
                    ' over the limit, so it is shown as 60 minutes.
                    sExpr = TranslateWord("<1 hour>", IIf(sExpr3 = 1, Math.Round(lCount / 3600), Int(lCount / 3600))) & ", "
                    lCount = lCount Mod 3600
                    sExpr3 = sExpr3 - 1
                End If

                If lCount > 60 And sExpr3 > 0 Then
                    sExpr = sExpr & TranslateWord("<1 min>", IIf(sExpr3 = 1, Math.Round(lCount / 60), Int(lCount / 60))) & ", "
                    lCount = lCount Mod 60
                    sExpr3 = sExpr3 - 1
                End If

                If sExpr3 > 0 Then
                    sExpr = sExpr & TranslateWord("<1 sec>", lCount & "") & ", "
                End If

                ResolveFunction = Left(sExpr, Len(sExpr) - 2)


            Case "DURATION2"
                lCount = Val(ResolveExpression(sExpr2))
                sExpr3 = Val(sExpr3 & "")
                If sExpr3 = 0 Then sExpr3 = 3

                If lCount > 3600 Then
                    sExpr = TranslateWord("<1 h>", IIf(sExpr3 = 1, Math.Round(lCount / 3600), Int(lCount / 3600))) & ","
                    lCount = lCount Mod 3600
                    sExpr3 = sExpr3 - 1
                End If

                If lCount > 60 And sExpr3 > 0 Then
                    sExpr = sExpr & TranslateWord("<1 m>", IIf(sExpr3 = 1, Math.Round(lCount / 60), Int(lCount / 60))) & ","
                    lCount = lCount Mod 60
                    sExpr3 = sExpr3 - 1
                End If

                If sExpr3 > 0 Then
                    sExpr = sExpr & TranslateWord("<1 s>", lCount & "") & ","
                End If

                ' Spaces inside the translated units are removed and the commas between them
                ' become single spaces, giving a compact form.
                ResolveFunction = Trim(Replace(Replace(sExpr, " ", ""), ",", " "))


            Case "URLENCODE"

                sExpr2 = ResolveExpression(sExpr2)
                ' HttpUtility.UrlEncode turns spaces into "+" and escapes reserved characters.
                Return System.Web.HttpUtility.UrlEncode(sExpr2)


            Case "VBSTRING"
                ' Doubles each quote so the value can sit inside a VB-style string literal.
                ResolveFunction = Replace(ResolveExpression(sExpr2), """", """""")

            Case "XMLFILTER"
                sExpr2 = ResolveExpression(sExpr2)

                If InStr(sExpr2, "[") > 0 Then
                    sExpr2 = ProcessHTML(sExpr2)
                End If

                ' Picks a filter from Filter, then PostForm\Filter, then Page\Filter. A DUPLICATE
                ' response replaces it with an Id filter saved under PostForm. A non-zero Create
                ' parameter removes that filter and asks for an empty Id.
                xParam = m_Packet.SubPacket("Params", False)
                xFilter = m_Packet.SubPacket("Filter", False)
                xResponse = m_Packet.SubPacket("Response", False)

                If xFilter.XmlElement("") Is Nothing Then
                    xFilter = m_Packet.SubPacket("PostForm\Filter", False)
                End If
                If xFilter.XmlElement("") Is Nothing Then
                    xFilter = m_Packet.SubPacket("Page\Filter", False)
                End If

                If UCase(xResponse.Attribute("Command", Nothing)) = "DUPLICATE" Then
                    xFilter = New dbFilter("Id", xResponse.Value("Id", Nothing))
                    m_Packet.SubPacket("PostForm", True).SubPacket("Filter", True) = xFilter
                End If

                If Val(xParam.Value("Create", "0")) <> 0 Then
                    m_Packet.SubPacket("PostForm", False).Remove(m_Packet.SubPacket("PostForm", False).SubPacket("Filter", False))
                    Return "<Filter><Id></Id></Filter>"
                End If


                ' An existing filter is returned with <MergeValues/>. Otherwise the Id comes from
                ' a CREATE response or from the parameter named by the operand, XML-escaped.
                If xFilter.XmlElement("") IsNot Nothing Then
                    Return xFilter.OuterXml & "<MergeValues/>"

                ElseIf UCase(xResponse.Attribute("Command", Nothing)) = "CREATE" Then
                    Return "<Filter><Id>" & xResponse.Value("Id", Nothing) & "</Id></Filter>"

                Else
                    Return "<Filter><Id>" & System.Security.SecurityElement.Escape(xParam.Value(sExpr2, Nothing) & "") & "</Id></Filter>"
                End If

            Case "HTMLCHECKBOX"
                '''
                '''  sExpr2: FieldName    sExpr3: Value
                '''
                sExpr2 = ResolveExpression(sExpr2) & ""
                xParam = m_Packet.SubPacket("Params", False)
                sExpr3 = ResolveExpression(sExpr3) & ""
                ' The hidden Values_ field carries the HTML-encoded value. The image is CheckMERGE
                ' for "*" and CheckOFF when the value occurs in "OFF,FALSE,0,NO",
                ' case-insensitively, so empty text or "F" also counts. Any other value gives
                ' CheckON.
                Return "<nobr>" _
                         & "<input type='hidden' id='Values_" & sExpr2 & "' name='Values_" & sExpr2 & "' value='" & System.Web.HttpUtility.HtmlEncode(sExpr3) & "'>" _
                         & "<a href='#' onClick=""chkToggle ('Values_" & sExpr2 & "');"">" _
                         & "<img id='imgValues_" & sExpr2 & "' name='imgValues_" & sExpr2 & "' border=0 style='margin-top: 2px' src='$Images/Check" & IIf(sExpr3 = "*", "MERGE", IIf(InStr(1, "OFF,FALSE,0,NO", sExpr3, vbTextCompare), "OFF", "ON")) & ".gif'>" _
                         & "</a>"

        End Select

        Return ResolveFunction

    End Function

    ''' <summary>
    ''' Produces one byte per character of the processed text through Asc; empty contents give an
    ''' empty array.
    ''' </summary>
    Public Function GetBytes() As Byte()

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.GetBytes")
    Resume Next
StartProcedure:

        Dim lCount As Integer
        Dim arrBytes(Len(m_Contents) - 1) As Byte

        For lCount = 0 To Len(m_Contents) - 1
            arrBytes(lCount) = Asc(m_Contents.Substring(lCount, 1))
        Next

        Return arrBytes
    End Function

    ''' <summary>
    ''' Returns the text as it stands; before Process this is empty or the raw template.
    ''' </summary>
    Public Function GetText() As String

        On Error GoTo ErrorHandler

GoTo StartProcedure
ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.GetText")
    Resume Next
StartProcedure:

        Return m_Contents
    End Function

    ''' <summary>
    ''' Sums, averages or finds the largest or smallest value of a field over the children of xNode.
    ''' Each value is read with Val, so non-numeric text counts as 0. For 3, 7 and 5 the results are
    ''' MAX 7, MIN 3, SUM 15 and AVE 5; no children gives 0.
    ''' </summary>
    Private Function Aggregate(ByVal sType As String, ByVal xNode As dbPacket, ByVal sNode As String) As Double

        On Error GoTo ErrorHandler

        Dim xItem As dbPacket
        Dim dValue As Double
        Dim lCount As Integer

        For Each xItem In xNode.SubPackets
            dValue = Val(xItem.Value(sNode, Nothing) & "")
            lCount = lCount + 1
            Select Case sType
                Case "AGGREGATEMAX"
                    ' The first item seeds the maximum or minimum, so all-negative values are
                    ' handled.
                    If lCount = 1 Or dValue > Aggregate Then Aggregate = dValue
                Case "AGGREGATEMIN"
                    If lCount = 1 Or dValue < Aggregate Then Aggregate = dValue
                Case Else
                    Aggregate = Aggregate + dValue
            End Select
        Next
        If sType = "AGGREGATEAVE" And lCount > 0 Then Aggregate = Aggregate / lCount

        ' Exit Function keeps the handler below from running on normal completion.
        Exit Function

ErrorHandler:
    Common.DealError(Err.Description & "  @  " & "HtmlFile.Aggregate")
    Resume Next

    End Function
End Class

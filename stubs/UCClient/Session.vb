' Stand-in for the server behind UCClient.Session of the outside UCClient library (and its live
' Entity/Entities results). The server's tables are kept in memory, loaded at sign-in from an XML
' data file (format: stubs/SampleData.xml); queries, changes, monitors and commands work on them.

Namespace UCClient

    Partial Public Class Session
        Public Shared Current As Session

        Private m_Lock As New Object
        Private m_Doc As XmlDocument
        Private m_Tables As New Dictionary(Of String, List(Of dbPacket))(StringComparer.OrdinalIgnoreCase)
        Private m_Server As New dbPacket(CType(Nothing, XmlElement))
        Private m_DataFolder As String = ""
        Private m_User As dbPacket
        Private m_Policy As dbPacket
        Private m_Connected As Boolean
        Private m_Id As String = ""
        Private m_Monitors As New List(Of Monitor)
        Private m_MonitorCount As Integer

        ' A standing query on one table; its changes go to an Entity, an Entities or a callback.
        Private Class Monitor
            Public Id As String
            Public EntityType As String
            Public Filter As dbPacket
            Public Fields As dbFields
            Public Callback As Delegate_Event
            Public Entities As Entities
            Public Entity As Entity
            Public Known As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        End Class

        ' A change found under the lock, delivered after it is released.
        Private Class Pending
            Public Target As Monitor
            Public sEvent As String
            Public Id As String
            Public Packet As dbPacket
            Public Changes As String
        End Class

        Public Sub New()
        End Sub

        ' Loads the tables of sDataFile and signs in: sLoginMode "NONE" signs in without a user,
        ' "NT" as the USER whose ShortName is the account this program runs under, any other mode
        ' needs a USER row with this ShortName and Password.
        Public Function Connect(ByVal sServer As String, ByVal sUser As String, ByVal sPassword As String, ByVal sLoginMode As String, ByVal sDataFile As String) As Boolean
            Dim xDoc As New XmlDocument
            Try
                ' sServer is never read here: this stub loads its tables from the data file
                ' instead of reaching a server.
                xDoc.Load(sDataFile)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                m_Connected = False
                Return False
            End Try
            SyncLock m_Lock
                m_Connected = False
                m_User = Nothing
                m_Policy = Nothing
                m_Monitors.Clear()
                m_Tables.Clear()
                m_Doc = xDoc
                m_Server = New dbPacket(CType(Nothing, XmlElement))
                m_DataFolder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(sDataFile))
                For Each xNode As XmlNode In xDoc.DocumentElement.ChildNodes
                    If Not TypeOf xNode Is XmlElement Then Continue For
                    Dim sTable As String = dbPacket.ElementName(CType(xNode, XmlElement))
                    If UCase(sTable) = "SERVER" Then
                        m_Server = New dbPacket(CType(xNode, XmlElement))
                    Else
                        Table(sTable).Add(New dbPacket(CType(xNode, XmlElement)))
                    End If
                Next

                Dim sPolicy As String = CStr(m_Server.Value("Policy"))
                If UCase(sLoginMode) <> "NONE" Then
                    m_User = FindBy("USER", "ShortName", sUser)
                    ' NT (Windows sign-in) vouches only for the account this program runs under.
                    Dim bTrusted As Boolean = UCase(sLoginMode) = "NT" AndAlso String.Equals(sUser, Environment.UserName, StringComparison.OrdinalIgnoreCase)
                    If m_User Is Nothing OrElse Len(sUser) = 0 OrElse Not (bTrusted OrElse CStr(m_User.Value("Password")) = sPassword) Then
                        m_User = Nothing
                        Return False
                    End If
                    sPolicy = CStr(m_User.Value("Policy", sPolicy))
                End If
                m_Policy = FindBy("POLICY", "Name", sPolicy)
                If m_Policy Is Nothing Then m_Policy = FindRow("POLICY", sPolicy)
                m_Id = Guid.NewGuid().ToString()
                m_Connected = True
            End SyncLock
            Current = Me
            Return True
        End Function

        Public ReadOnly Property User As dbPacket
            Get
                Return m_User
            End Get
        End Property

        Public ReadOnly Property Policy As dbPacket
            Get
                If m_Policy Is Nothing Then Return New dbPacket(CType(Nothing, XmlElement))
                Return m_Policy
            End Get
        End Property

        Public ReadOnly Property Id As String
            Get
                Return m_Id
            End Get
        End Property

        ' The signed-in user's language, else the server's.
        Public ReadOnly Property Language As String
            Get
                Dim sLanguage As String = CStr(m_Server.Value("Language"))
                If m_User IsNot Nothing Then sLanguage = CStr(m_User.Value("Language", sLanguage))
                Return sLanguage
            End Get
        End Property

        Public ReadOnly Property LocalIP As String
            Get
                Return "127.0.0.1"
            End Get
        End Property

        Public ReadOnly Property Connected As Boolean
            Get
                Return m_Connected
            End Get
        End Property

        Public Function HasPolicy(ByVal sPolicy As String) As Boolean
            If m_Policy Is Nothing Then Return False
            Select Case UCase(Trim(CStr(m_Policy.Value(sPolicy))))
                Case "1", "Y", "YES", "TRUE", "ON" : Return True
            End Select
            Return False
        End Function

        ' The words of sLanguage (when given) or of the session's language.
        Public Function GetTranslation(ByVal sProduct As String, Optional ByVal sLanguage As String = "") As Translation
            Return New Translation(Me, sProduct, sLanguage)
        End Function

        ' The words of the TRANSLATION table for one language (rows with no Product apply to all).
        Friend Sub LoadWords(ByVal sLanguage As String, ByVal sProduct As String, ByVal dWords As Dictionary(Of String, String))
            SyncLock m_Lock
                For Each xRow As dbPacket In Table("TRANSLATION")
                    If Not String.Equals(CStr(xRow.Value("Language")), sLanguage, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim sFor As String = CStr(xRow.Value("Product"))
                    If Len(sFor) > 0 AndAlso Not String.Equals(sFor, sProduct, StringComparison.OrdinalIgnoreCase) Then Continue For
                    dWords(CStr(xRow.Value("Word"))) = CStr(xRow.Value("Text"))
                Next
            End SyncLock
        End Sub

        ' ---- tables ----

        Private Function Table(ByVal sEntityType As String) As List(Of dbPacket)
            Dim lRows As List(Of dbPacket) = Nothing
            If Not m_Tables.TryGetValue(sEntityType, lRows) Then
                lRows = New List(Of dbPacket)
                m_Tables(sEntityType) = lRows
            End If
            Return lRows
        End Function

        Private Function FindBy(ByVal sEntityType As String, ByVal sField As String, ByVal sValue As String) As dbPacket
            For Each xRow As dbPacket In Table(sEntityType)
                If String.Equals(CStr(xRow.Value(sField)), sValue, StringComparison.OrdinalIgnoreCase) Then Return xRow
            Next
            Return Nothing
        End Function

        ' The live rows of one table, as a list taken now.
        Friend Function Rows(ByVal sEntityType As String) As List(Of dbPacket)
            SyncLock m_Lock
                Return New List(Of dbPacket)(Table(sEntityType))
            End SyncLock
        End Function

        Friend Function FindRow(ByVal sEntityType As String, ByVal sId As String) As dbPacket
            SyncLock m_Lock
                Return FindBy(sEntityType, "Id", sId)
            End SyncLock
        End Function

        ' Adds a copy of xRow (named after the table, given the next Id if it has none) and
        ' returns the live row.
        Friend Function AddRow(ByVal sEntityType As String, ByVal xRow As dbPacket) As dbPacket
            Dim lPending As New List(Of Pending)
            Dim xNew As dbPacket
            SyncLock m_Lock
                xNew = InsertRow(sEntityType, xRow, lPending)
            End SyncLock
            Fire(lPending)
            Return xNew
        End Function

        ' Merges xValues into the row with this Id.
        Friend Sub UpdateRow(ByVal sEntityType As String, ByVal sId As String, ByVal xValues As dbPacket)
            Dim lPending As New List(Of Pending)
            SyncLock m_Lock
                Dim xRow As dbPacket = FindBy(sEntityType, "Id", sId)
                If xRow IsNot Nothing Then ChangeRow(sEntityType, xRow, xValues, lPending)
            End SyncLock
            Fire(lPending)
        End Sub

        Friend Sub RemoveRow(ByVal sEntityType As String, ByVal sId As String)
            Dim lPending As New List(Of Pending)
            SyncLock m_Lock
                Dim xRow As dbPacket = FindBy(sEntityType, "Id", sId)
                If xRow IsNot Nothing Then DeleteRow(sEntityType, xRow, lPending)
            End SyncLock
            Fire(lPending)
        End Sub

        Private Function InsertRow(ByVal sEntityType As String, ByVal xRow As dbPacket, ByVal lPending As List(Of Pending)) As dbPacket
            If m_Doc Is Nothing Then
                m_Doc = New XmlDocument
                m_Doc.AppendChild(m_Doc.CreateElement("Data"))
            End If
            Dim xEl As XmlElement = m_Doc.CreateElement(dbPacket.EncodeName(sEntityType))
            m_Doc.DocumentElement.AppendChild(xEl)
            Dim xNew As New dbPacket(xEl)
            dbPacket.MergeInto(xEl, xRow.XmlElement)
            If Len(xNew.Id) = 0 Then
                Dim nMax As Double = 0
                For Each xOld As dbPacket In Table(sEntityType)
                    nMax = Math.Max(nMax, Val(xOld.Id))
                Next
                xNew.Value("Id") = CStr(nMax + 1)
            End If
            Table(sEntityType).Add(xNew)
            For Each m As Monitor In m_Monitors
                If m.Entity Is Nothing AndAlso String.Equals(m.EntityType, sEntityType, StringComparison.OrdinalIgnoreCase) AndAlso Matches(xNew, m.Filter) Then
                    m.Known(xNew.Id) = True
                    lPending.Add(NewPending(m, "ADD", xNew, ""))
                End If
            Next
            Return xNew
        End Function

        Private Sub ChangeRow(ByVal sEntityType As String, ByVal xRow As dbPacket, ByVal xValues As dbPacket, ByVal lPending As List(Of Pending))
            Dim sChanges As String = dbPacket.MergeInto(xRow.XmlElement, xValues.XmlElement)
            If Len(sChanges) = 0 Then Exit Sub
            For Each m As Monitor In m_Monitors
                If Not String.Equals(m.EntityType, sEntityType, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim bWas As Boolean = m.Known.ContainsKey(xRow.Id)
                If m.Entity IsNot Nothing Then
                    If bWas AndAlso Relevant(m.Fields, sChanges) Then lPending.Add(NewPending(m, "UPDATE", xRow, sChanges))
                    Continue For
                End If
                Dim bNow As Boolean = Matches(xRow, m.Filter)
                If bWas And bNow Then
                    If Relevant(m.Fields, sChanges) Then lPending.Add(NewPending(m, "UPDATE", xRow, sChanges))
                ElseIf bNow Then
                    m.Known(xRow.Id) = True
                    lPending.Add(NewPending(m, "ADD", xRow, ""))
                ElseIf bWas Then
                    m.Known.Remove(xRow.Id)
                    lPending.Add(NewPending(m, "REMOVE", xRow, ""))
                End If
            Next
        End Sub

        Private Sub DeleteRow(ByVal sEntityType As String, ByVal xRow As dbPacket, ByVal lPending As List(Of Pending))
            Table(sEntityType).Remove(xRow)
            For Each m As Monitor In m_Monitors
                If String.Equals(m.EntityType, sEntityType, StringComparison.OrdinalIgnoreCase) AndAlso m.Known.Remove(xRow.Id) Then
                    lPending.Add(NewPending(m, "REMOVE", xRow, ""))
                End If
            Next
            xRow.RemoveFromParent()
        End Sub

        ' An update matters to a monitor with a field list only if a listed field changed.
        Private Shared Function Relevant(ByVal Fields As dbFields, ByVal sChanges As String) As Boolean
            If Fields Is Nothing OrElse Fields.Fields.Count = 0 Then Return True
            For Each sChange As String In Split(sChanges, ",")
                For Each sField As String In Fields.Fields
                    If String.Equals(Split(sField, "\")(0), sChange, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Next
            Return False
        End Function

        Private Function NewPending(ByVal m As Monitor, ByVal sEvent As String, ByVal xRow As dbPacket, ByVal sChanges As String) As Pending
            Dim p As New Pending
            p.Target = m
            p.sEvent = sEvent
            p.Id = xRow.Id
            p.Changes = sChanges
            Dim xHolder As New dbPacket("Entities")
            p.Packet = New dbPacket(Project(xRow, m.Fields, xHolder.XmlElement))
            Return p
        End Function

        ' Delivers the changes, outside the lock, on the caller's thread.
        Private Sub Fire(ByVal lPending As List(Of Pending))
            For Each p As Pending In lPending
                If p.Target.Entity IsNot Nothing Then
                    If p.sEvent = "UPDATE" Then p.Target.Entity.Changed(p.Packet, p.Changes)
                    If p.sEvent = "REMOVE" Then p.Target.Entity.Gone()
                ElseIf p.Target.Entities IsNot Nothing Then
                    p.Target.Entities.Apply(p.sEvent, p.Id, p.Packet, p.Changes)
                ElseIf p.Target.Callback IsNot Nothing Then
                    Dim xEvent As New dbPacket("Event")
                    xEvent.Value("EntityType") = p.Target.EntityType
                    xEvent.Value("Event") = p.sEvent
                    xEvent.Value("Id") = p.Id
                    xEvent.Value("Changes") = p.Changes
                    xEvent.SubPacket("Values", True) = p.Packet
                    p.Target.Callback(p.Target.EntityType, p.sEvent, xEvent)
                End If
            Next
        End Sub

        ' ---- filters, fields, sorts ----

        ' A filter's sub-packets are conditions on the field of that name ("." stands for "\"):
        ' different names must all hold, sub-packets of the same name are alternatives, an empty
        ' value is no condition, a comma list is any of its values. A "Condition.Or" sub-packet
        ' holds if any of its conditions does ("Condition"/"Condition.And": all). Attributes:
        ' Operator (EQ, NE, GE, GT, LE, LT, Like) and Expression (the field or DatePart(unit,field)
        ' to compare instead of the sub-packet's name).
        Friend Shared Function Matches(ByVal xRow As dbPacket, ByVal xFilter As dbPacket) As Boolean
            If xFilter Is Nothing OrElse Not xFilter.Valid Then Return True
            Return MatchAll(xRow, xFilter, "")
        End Function

        Private Shared Function MatchAll(ByVal xRow As dbPacket, ByVal xGroup As dbPacket, ByVal sPrefix As String) As Boolean
            Dim dNames As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            For Each xCond As dbPacket In xGroup.SubPackets
                Dim iResult As Integer = MatchOne(xRow, xCond, sPrefix)
                If iResult < 0 Then Continue For
                Dim bAny As Boolean = False
                dNames.TryGetValue(xCond.Name, bAny)
                dNames(xCond.Name) = bAny Or (iResult = 1)
            Next
            For Each bAny As Boolean In dNames.Values
                If Not bAny Then Return False
            Next
            Return True
        End Function

        ' 1 = holds, 0 = fails, -1 = no condition.
        Private Shared Function MatchOne(ByVal xRow As dbPacket, ByVal xCond As dbPacket, ByVal sPrefix As String) As Integer
            Dim sName As String = xCond.Name
            Select Case UCase(sName)
                Case "CONDITION.OR"
                    Dim iResult As Integer = -1
                    For Each xSub As dbPacket In xCond.SubPackets
                        Select Case MatchOne(xRow, xSub, sPrefix)
                            Case 1 : Return 1
                            Case 0 : iResult = 0
                        End Select
                    Next
                    Return iResult
                Case "CONDITION", "CONDITION.AND"
                    Return If(MatchAll(xRow, xCond, sPrefix), 1, 0)
                Case "DAY"
                    ' The call filter's day of the week of Start: 0 = Sunday .. 6 = Saturday,
                    ' 7 = weekdays, 8 = weekends.
                    Dim sDay As String = xCond.InnerText
                    If Len(sDay) = 0 Then Return -1
                    Dim d As Date
                    If Not Date.TryParse(CStr(xRow.Value("Start")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return 0
                    Dim iDay As Integer = d.DayOfWeek
                    Select Case sDay
                        Case "7" : Return If(iDay >= 1 AndAlso iDay <= 5, 1, 0)
                        Case "8" : Return If(iDay = 0 OrElse iDay = 6, 1, 0)
                    End Select
                    Return If(CStr(iDay) = sDay, 1, 0)
            End Select
            Dim sExpr As String = CStr(xCond.Attribute("Expression"))
            If Len(sExpr) = 0 AndAlso xCond.Count > 0 Then Return If(MatchAll(xRow, xCond, sPrefix & sName & "\"), 1, 0)
            Dim sValue As String = xCond.InnerText
            If Len(sValue) = 0 Then Return -1
            If Len(sExpr) = 0 Then sExpr = sPrefix & sName
            Return If(Compare(Evaluate(xRow, sExpr), CStr(xCond.Attribute("Operator")), sValue), 1, 0)
        End Function

        Private Shared Function Evaluate(ByVal xRow As dbPacket, ByVal sExpr As String) As String
            sExpr = Trim(sExpr)
            Dim iOpen As Integer = InStr(sExpr, "(")
            If iOpen > 1 AndAlso sExpr.EndsWith(")") Then
                Dim sArgs() As String = Split(Mid(sExpr, iOpen + 1, Len(sExpr) - iOpen - 1), ",")
                If UCase(Trim(Left(sExpr, iOpen - 1))) <> "DATEPART" OrElse sArgs.Length <> 2 Then Return ""
                Dim d As Date
                If Not Date.TryParse(Evaluate(xRow, sArgs(1)), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return ""
                Select Case LCase(Trim(sArgs(0)))
                    Case "hh", "hour" : Return CStr(d.Hour)
                    Case "mi", "n", "minute" : Return CStr(d.Minute)
                    Case "dd", "d", "day" : Return CStr(d.Day)
                    Case "dw", "weekday" : Return CStr(Weekday(d))
                    Case "mm", "m", "month" : Return CStr(d.Month)
                    Case "yy", "yyyy", "year" : Return CStr(d.Year)
                End Select
                Return ""
            End If
            Return CStr(xRow.Value(Replace(sExpr, ".", "\")))
        End Function

        Private Shared Function Compare(ByVal sRow As String, ByVal sOperator As String, ByVal sValue As String) As Boolean
            Select Case UCase(Trim(sOperator))
                Case "", "EQ", "=", "IN"
                    For Each sOne As String In Split(sValue, ",")
                        If Order(sRow, Trim(sOne)) = 0 Then Return True
                    Next
                    Return False
                Case "NE", "<>" : Return Order(sRow, sValue) <> 0
                Case "GE", ">=" : Return Len(sRow) > 0 AndAlso Order(sRow, sValue) >= 0
                Case "GT", ">" : Return Len(sRow) > 0 AndAlso Order(sRow, sValue) > 0
                Case "LE", "<=" : Return Len(sRow) > 0 AndAlso Order(sRow, sValue) <= 0
                Case "LT", "<" : Return Len(sRow) > 0 AndAlso Order(sRow, sValue) < 0
                Case "LIKE"
                    If sValue.IndexOfAny("%*_?".ToCharArray()) < 0 Then Return InStr(sRow, sValue, CompareMethod.Text) > 0
                    Return LCase(sRow) Like LCase(sValue).Replace("%", "*").Replace("_", "?")
            End Select
            Return False
        End Function

        ' Numbers as numbers, dates as dates, True/False as 1/0, anything else as text.
        Friend Shared Function Order(ByVal a As String, ByVal b As String) As Integer
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            a = Trim(a) : b = Trim(b)
            If String.Equals(a, "True", StringComparison.OrdinalIgnoreCase) Then a = "1"
            If String.Equals(a, "False", StringComparison.OrdinalIgnoreCase) Then a = "0"
            If String.Equals(b, "True", StringComparison.OrdinalIgnoreCase) Then b = "1"
            If String.Equals(b, "False", StringComparison.OrdinalIgnoreCase) Then b = "0"
            Dim na, nb As Double
            If Double.TryParse(a, Globalization.NumberStyles.Float, inv, na) AndAlso Double.TryParse(b, Globalization.NumberStyles.Float, inv, nb) Then Return na.CompareTo(nb)
            Dim da, db As Date
            If Date.TryParse(a, inv, Globalization.DateTimeStyles.None, da) AndAlso Date.TryParse(b, inv, Globalization.DateTimeStyles.None, db) Then Return da.CompareTo(db)
            Return String.Compare(a, b, StringComparison.CurrentCultureIgnoreCase)
        End Function

        Private Shared Sub SortRows(ByVal lRows As List(Of dbPacket), ByVal Sorts As dbSorts)
            If Sorts Is Nothing OrElse Len(Sorts.Field) = 0 Then Exit Sub
            Dim sPath As String = Replace(Sorts.Field, ".", "\")
            Dim aKeys(lRows.Count - 1) As String
            Dim aIndex(lRows.Count - 1) As Integer
            For i As Integer = 0 To lRows.Count - 1
                aKeys(i) = CStr(lRows(i).Value(sPath))
                aIndex(i) = i
            Next
            Array.Sort(aIndex, Function(x As Integer, y As Integer)
                                   Dim c As Integer = Order(aKeys(x), aKeys(y))
                                   If Sorts.Descending Then c = -c
                                   Return If(c <> 0, c, x.CompareTo(y))
                               End Function)
            Dim lSorted As New List(Of dbPacket)
            For Each i As Integer In aIndex
                lSorted.Add(lRows(i))
            Next
            lRows.Clear()
            lRows.AddRange(lSorted)
        End Sub

        ' A copy of the row under xParent with Id and the listed fields (all without a list); a
        ' field the row lacks gets its dbFields.Add expression when that is a quoted literal.
        Private Shared Function Project(ByVal xRow As dbPacket, ByVal Fields As dbFields, ByVal xParent As XmlElement) As XmlElement
            Dim xSource As XmlElement = xRow.XmlElement
            Dim xCopy As XmlElement
            If Fields Is Nothing OrElse Fields.Fields.Count = 0 Then
                xCopy = CType(xParent.OwnerDocument.ImportNode(xSource, True), XmlElement)
            Else
                xCopy = xParent.OwnerDocument.CreateElement(xSource.LocalName)
                CopyField(xSource, xCopy, "Id")
                For Each sField As String In Fields.Fields
                    If CopyField(xSource, xCopy, sField) Then Continue For
                    Dim sExpr As String = ""
                    If Fields.Expressions.TryGetValue(sField, sExpr) AndAlso Len(sExpr) >= 2 AndAlso sExpr.StartsWith("'") AndAlso sExpr.EndsWith("'") Then
                        dbPacket.FindElement(xCopy, sField, True).InnerText = Mid(sExpr, 2, Len(sExpr) - 2)
                    End If
                Next
            End If
            xParent.AppendChild(xCopy)
            Return xCopy
        End Function

        Private Shared Function CopyField(ByVal xSource As XmlElement, ByVal xCopy As XmlElement, ByVal sPath As String) As Boolean
            Dim xFound As XmlElement = dbPacket.FindElement(xSource, sPath, False)
            If xFound Is Nothing Then Return False
            If dbPacket.FindElement(xCopy, sPath, False) IsNot Nothing Then Return True
            Dim xTarget As XmlElement = dbPacket.FindElement(xCopy, sPath, True)
            xTarget.InnerXml = xFound.InnerXml
            For Each xAttr As XmlAttribute In xFound.Attributes
                xTarget.SetAttribute(xAttr.Name, xAttr.Value)
            Next
            Return True
        End Function

        Private Function Query(ByVal sEntityType As String, ByVal Filter As dbPacket) As List(Of dbPacket)
            Dim lRows As New List(Of dbPacket)
            For Each xRow As dbPacket In Table(sEntityType)
                If Matches(xRow, Filter) Then lRows.Add(xRow)
            Next
            Return lRows
        End Function

        ' Result packet: Count (all matching rows), PageNo, MaxRows, Entities (the rows returned).
        Private Shared Function MakeResult(ByVal lRows As List(Of dbPacket), ByVal Fields As dbFields, ByVal nCount As Integer, ByVal iPage As Integer, ByVal iMaxRows As Integer) As dbResult
            Dim xResult As New dbPacket("Result")
            xResult.Value("Count") = nCount
            xResult.Value("PageNo") = iPage
            xResult.Value("MaxRows") = iMaxRows
            Dim xEntities As XmlElement = xResult.SubPacket("Entities", True).XmlElement
            For Each xRow As dbPacket In lRows
                Project(xRow, Fields, xEntities)
            Next
            Return New dbResult("SUCCESS", xResult)
        End Function

        Private Function NotConnected() As dbResult
            Return New dbResult("FAILURE", "NOTCONNECTED", "Not signed in to the server")
        End Function

        ' ---- queries and changes ----

        Public Function dbGet(ByVal sEntityType As String, ByVal Filter As dbFilter, Optional ByVal Fields As dbFields = Nothing, Optional ByVal Sorts As dbSorts = Nothing, Optional ByVal Options As dbOptions = Nothing) As dbResult
            If Not m_Connected Then Return NotConnected()
            SyncLock m_Lock
                Dim lRows As List(Of dbPacket) = Query(sEntityType, Filter)
                SortRows(lRows, Sorts)
                Dim nCount As Integer = lRows.Count
                Dim iMaxRows As Integer = 0
                Dim iPage As Integer = 1
                If Options IsNot Nothing Then
                    iMaxRows = CInt(Val(CStr(Options.Value("MaxRows", "0"))))
                    iPage = Math.Max(1, CInt(Val(CStr(Options.Value("PageNo", "1")))))
                End If
                If iMaxRows > 0 Then
                    Dim iFirst As Integer = Math.Min((iPage - 1) * iMaxRows, nCount)
                    lRows = lRows.GetRange(iFirst, Math.Min(iMaxRows, nCount - iFirst))
                End If
                Return MakeResult(lRows, Fields, nCount, iPage, iMaxRows)
            End SyncLock
        End Function

        ' Merges Values into every matching row; with the option CanCreate and no match, inserts a
        ' row made of the filter's plain values and Values.
        Public Function dbSet(ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal Values As dbPacket, Optional ByVal Options As dbOptions = Nothing, Optional ByVal sOnError As String = "") As dbResult
            If Not m_Connected Then Return NotConnected()
            Dim lPending As New List(Of Pending)
            Dim res As dbResult
            Dim bLineUser As Boolean
            Dim bUser As Boolean = String.Equals(sEntityType, "USER", StringComparison.OrdinalIgnoreCase)
            ' A user's new state reaches his extension's row as well.
            Dim xState As New dbPacket("Values")
            For Each sName As String In New String() {"UserState", "AbsenceText"}
                If Values.HasSubPacket(sName) Then xState.Value(sName) = Values.Value(sName)
            Next
            SyncLock m_Lock
                Dim lRows As List(Of dbPacket) = Query(sEntityType, Filter)
                bLineUser = bUser AndAlso m_User IsNot Nothing AndAlso lRows.Exists(Function(r) r.Id = m_User.Id)
                If lRows.Count = 0 Then
                    If Options Is Nothing OrElse Not Options.HasSubPacket("CanCreate") Then
                        Return New dbResult("FAILURE", "NOTFOUND", "No " & sEntityType & " matches the filter")
                    End If
                    Dim xNew As New dbPacket(sEntityType)
                    If Filter IsNot Nothing Then
                        For Each xCond As dbPacket In Filter.SubPackets
                            If xCond.Count = 0 AndAlso Len(xCond.InnerText) > 0 AndAlso Len(CStr(xCond.Attribute("Expression"))) = 0 AndAlso
                               InStr(",,EQ,=,", "," & UCase(CStr(xCond.Attribute("Operator"))) & ",") > 0 Then
                                xNew.Value(Replace(xCond.Name, ".", "\")) = xCond.InnerText
                            End If
                        Next
                    End If
                    dbPacket.MergeInto(xNew.XmlElement, Values.XmlElement)
                    lRows.Add(InsertRow(sEntityType, xNew, lPending))
                Else
                    For Each xRow As dbPacket In lRows
                        ChangeRow(sEntityType, xRow, Values, lPending)
                        ' The signed-in user's goes through the line below.
                        If Not bUser OrElse xState.Count = 0 OrElse (m_User IsNot Nothing AndAlso xRow.Id = m_User.Id) Then Continue For
                        Dim xDev As dbPacket = FindBy("DEVICE", "ShortName", CStr(xRow.Value("CurrentTel")))
                        If xDev IsNot Nothing Then ChangeRow("DEVICE", xDev, xState, lPending)
                    Next
                End If
                res = MakeResult(lRows, Nothing, lRows.Count, 1, 0)
            End SyncLock
            Fire(lPending)
            ' A server tells the line of its user the user's new state, whatever changed it: set as
            ' the line's property, it reaches the line's DEVICE row and its account update.
            For Each xSub As dbPacket In xState.SubPackets
                If bLineUser Then CommonDevice.SetProperty(xSub.Name, xSub.InnerText)
            Next
            Return res
        End Function

        ' The first matching row as an Entity (Nothing if none); with bMonitor it raises Updated
        ' and Removed when that row changes.
        Public Function dbGetEntity(ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal Fields As dbFields, ByVal bMonitor As Boolean) As Entity
            If Not m_Connected Then Return Nothing
            SyncLock m_Lock
                Dim lRows As List(Of dbPacket) = Query(sEntityType, Filter)
                If lRows.Count = 0 Then Return Nothing
                Dim xHolder As New dbPacket("Entities")
                Dim oEntity As New Entity(New dbPacket(Project(lRows(0), Fields, xHolder.XmlElement)), Me)
                If bMonitor Then
                    Dim m As Monitor = AddMonitor(sEntityType, Filter, Fields)
                    m.Entity = oEntity
                    m.Known(lRows(0).Id) = True
                End If
                Return oEntity
            End SyncLock
        End Function

        ' The matching rows; with bMonitor the Entities raises Added/Updated/Removed for later changes.
        Public Function dbGetEntities(ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal Fields As dbFields, ByVal bMonitor As Boolean) As Entities
            If Not m_Connected Then Return Nothing
            SyncLock m_Lock
                Dim xPacket As New dbPacket("Entities")
                Dim lRows As List(Of dbPacket) = Query(sEntityType, Filter)
                For Each xRow As dbPacket In lRows
                    Project(xRow, Fields, xPacket.XmlElement)
                Next
                Dim oEntities As New Entities(xPacket)
                If bMonitor Then
                    Dim m As Monitor = AddMonitor(sEntityType, Filter, Fields)
                    m.Entities = oEntities
                    For Each xRow As dbPacket In lRows
                        m.Known(xRow.Id) = True
                    Next
                    oEntities.SetMonitor(Me, m.Id)
                End If
                Return oEntities
            End SyncLock
        End Function

        ' Calls Callback(entity type, "ADD"/"UPDATE"/"REMOVE", packet) for later changes of the
        ' matching rows; the packet holds the row under "Values". MonitorId gets the monitor's id.
        Public Function dbMonitor(ByVal sEntityType As String, ByRef MonitorId As Object, ByVal Filter As dbFilter, Optional ByVal sReserved4 As String = "", Optional ByVal Fields As dbFields = Nothing, Optional ByVal sReserved6 As String = "", Optional ByVal sReserved7 As String = "", Optional ByVal Callback As Delegate_Event = Nothing) As dbResult
            If Not m_Connected Then Return NotConnected()
            dbMonitorEnd(MonitorId)
            SyncLock m_Lock
                Dim m As Monitor = AddMonitor(sEntityType, Filter, Fields)
                m.Callback = Callback
                For Each xRow As dbPacket In Query(sEntityType, Filter)
                    m.Known(xRow.Id) = True
                Next
                MonitorId = m.Id
                Return New dbResult("SUCCESS", New dbPacket("Result", "MonitorId=" & m.Id))
            End SyncLock
        End Function

        Public Sub dbMonitorEnd(ByVal MonitorId As Object)
            SyncLock m_Lock
                m_Monitors.RemoveAll(Function(m As Monitor) m.Id = CStr(MonitorId))
            End SyncLock
        End Sub

        Private Function AddMonitor(ByVal sEntityType As String, ByVal Filter As dbPacket, ByVal Fields As dbFields) As Monitor
            Dim m As New Monitor
            m_MonitorCount += 1
            m.Id = "M" & m_MonitorCount
            m.EntityType = sEntityType
            m.Filter = Filter
            m.Fields = Fields
            m_Monitors.Add(m)
            Return m
        End Function

        ' ---- commands ----

        ' ("SESSION", "GetCall", CallId): the call with its connections; ("DEVICE", "Feature",
        ' Id/Feature/State): DND ("ON"/"OFF") or FORWARD (destination/"OFF") on a device, or on
        ' the device a user is at.
        Public Function dbCommand(ByVal sEntityType As String, ByVal sCommand As String, ByVal Values As dbPacket) As dbResult
            If Not m_Connected Then Return NotConnected()
            Select Case UCase(sEntityType) & "." & UCase(sCommand)
                Case "SESSION.GETCALL"
                    SyncLock m_Lock
                        Dim xResult As dbPacket = AssembleCall(CStr(Values.Value("CallId")))
                        If xResult Is Nothing Then Return New dbResult("FAILURE", "NOTFOUND", "No such call")
                        Return New dbResult("SUCCESS", xResult)
                    End SyncLock
                Case "DEVICE.FEATURE"
                    Return Feature(Values)
            End Select
            Return New dbResult("FAILURE", "NOTSUPPORTED", sEntityType & " " & sCommand)
        End Function

        Private Function Feature(ByVal Values As dbPacket) As dbResult
            Dim xChange As New dbPacket("Values")
            Select Case UCase(CStr(Values.Value("Feature")))
                Case "DND" : xChange.Value("DndState") = Values.Value("State")
                Case "FORWARD" : xChange.Value("ForwardState") = Values.Value("State")
                Case Else : Return New dbResult("FAILURE", "NOTSUPPORTED", "Feature " & CStr(Values.Value("Feature")))
            End Select
            Dim lPending As New List(Of Pending)
            SyncLock m_Lock
                Dim sId As String = CStr(Values.Value("Id"))
                Dim xDevice As dbPacket = FindBy("DEVICE", "Id", sId)
                Dim xUser As dbPacket = Nothing
                If xDevice Is Nothing Then
                    xUser = FindBy("USER", "Id", sId)
                    If xUser Is Nothing Then Return New dbResult("FAILURE", "NOTFOUND", "No device or user " & sId)
                    xDevice = FindBy("DEVICE", "ShortName", CStr(xUser.Value("CurrentTel")))
                End If
                If xDevice IsNot Nothing Then
                    ChangeRow("DEVICE", xDevice, xChange, lPending)
                    For Each xRow As dbPacket In Table("USER")
                        If String.Equals(CStr(xRow.Value("CurrentTel")), CStr(xDevice.Value("ShortName")), StringComparison.OrdinalIgnoreCase) Then ChangeRow("USER", xRow, xChange, lPending)
                    Next
                Else
                    ChangeRow("USER", xUser, xChange, lPending)
                End If
            End SyncLock
            Fire(lPending)
            Return New dbResult("SUCCESS", xChange)
        End Function

        ' Result\Call: the call values (CONNECTIONHISTORY\CallHistory of its first connection),
        ' CallerContact, CalledContact, and Connections (its CONNECTIONHISTORY rows by Start).
        Private Function AssembleCall(ByVal sCallId As String) As dbPacket
            If Len(sCallId) = 0 Then Return Nothing
            Dim lRows As New List(Of dbPacket)
            For Each xRow As dbPacket In Table("CONNECTIONHISTORY")
                If String.Equals(CStr(xRow.Value("CallHistoryId")), sCallId, StringComparison.OrdinalIgnoreCase) Then lRows.Add(xRow)
            Next
            Dim sPath As String = ""
            If lRows.Count = 0 Then
                ' A call in progress, asked for by its Id or by one of its live connections (the
                ' call preview): its CONNECTION rows, whose Call\ values describe the call.
                Dim xLive As dbPacket = FindBy("CONNECTION", "Id", sCallId)
                If xLive IsNot Nothing Then sCallId = CStr(xLive.Value("CallId"))
                For Each xRow As dbPacket In Table("CONNECTION")
                    If String.Equals(CStr(xRow.Value("CallId")), sCallId, StringComparison.OrdinalIgnoreCase) Then lRows.Add(xRow)
                Next
                sPath = "Call\"
            End If
            If lRows.Count = 0 Then Return Nothing
            SortRows(lRows, New dbSorts("Start"))
            Dim xResult As New dbPacket("Result")
            Dim xCall As dbPacket = xResult.SubPacket("Call", True)
            xCall.Value("Id") = sCallId
            For Each xValue As dbPacket In lRows(0).SubPacket("CallHistory").SubPackets
                xCall.Append(xValue)
            Next
            xCall.SubPacket("CallerContact", True) = lRows(0).SubPacket(sPath & "CallerContact")
            xCall.SubPacket("CalledContact", True) = lRows(0).SubPacket(sPath & "CalledContact")
            If Len(sPath) > 0 Then
                xCall.Value("Start") = lRows(0).Value("Start")
                xCall.Value("Direction") = lRows(0).Value("Direction")
                xCall.Value("CallerTel") = xCall.Value("CallerContact\Tel")
                xCall.Value("CalledTel") = xCall.Value("CalledContact\Tel")
            End If
            Dim xConnections As dbPacket = xCall.SubPacket("Connections", True)
            For Each xRow As dbPacket In lRows
                xConnections.Append(xRow)
            Next
            Return xResult
        End Function

        ' The call's recorded connections (those with a Filename), with the recordings folder
        ' (Server\RecordingPath, relative to the data file's folder) and Server\FilenameFormat.
        Public Function GetCallData(ByVal sCallId As String) As dbResult
            If Not m_Connected Then Return NotConnected()
            SyncLock m_Lock
                Dim xResult As dbPacket = AssembleCall(sCallId)
                If xResult Is Nothing Then Return New dbResult("FAILURE", "NOTFOUND", "No such call")
                Dim xCall As dbPacket = xResult.SubPacket("Call")
                xCall.Value("Path") = IO.Path.Combine(m_DataFolder, CStr(m_Server.Value("RecordingPath", "Recordings")))
                xCall.Value("FilenameFormat") = m_Server.Value("FilenameFormat")
                For Each xConnection As dbPacket In xCall.SubPacket("Connections").SubPackets
                    If Len(CStr(xConnection.Value("Filename"))) = 0 Then xConnection.RemoveFromParent()
                Next
                Return New dbResult("SUCCESS", xResult)
            End SyncLock
        End Function

        ' A command packet's inner XML: Entity, Command (Get, Set, or a dbCommand), Filter,
        ' Fields (names; All = every field), Values, Options.
        Public Function dbSynchCommand(ByVal sXml As String) As dbResult
            Dim xCommand As dbPacket = UCDatabase.StringToPacket("<Packet>" & sXml & "</Packet>")
            If Not xCommand.Valid Then Return New dbResult("FAILURE", "INVALID", "Unreadable command")
            Dim sEntityType As String = UCase(CStr(xCommand.Value("Entity")))
            Dim Filter As New dbFilter
            If xCommand.HasSubPacket("Filter") Then Filter.XmlElement = xCommand.SubPacket("Filter").XmlElement
            Dim Fields As New dbFields
            For Each xField As dbPacket In xCommand.SubPacket("Fields").SubPackets
                If UCase(xField.Name) <> "ALL" Then Fields.Fields.Add(xField.Name)
            Next
            Dim Options As dbOptions = Nothing
            If xCommand.HasSubPacket("Options") Then
                Options = New dbOptions("")
                Options.XmlElement = xCommand.SubPacket("Options").XmlElement
            End If
            Select Case UCase(CStr(xCommand.Value("Command")))
                Case "GET" : Return dbGet(sEntityType, Filter, Fields, Nothing, Options)
                Case "SET" : Return dbSet(sEntityType, Filter, xCommand.SubPacket("Values"), Options)
            End Select
            Return dbCommand(sEntityType, CStr(xCommand.Value("Command")), xCommand.SubPacket("Values"))
        End Function
    End Class

    ' One row of a query, kept up to date while monitored.
    Public Class Entity
        Inherits dbPacket

        Public Event Removed(ByVal sEntityId As String)
        Public Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)

        Public Sub New(ByVal xPacket As dbPacket, ByVal vOwner As Object)
            MyBase.New(xPacket.Clone("").XmlElement)
        End Sub

        ' Takes the values of xPacket; with bRaise, raises Updated if any changed.
        Public Sub Merge(ByVal xPacket As dbPacket, ByVal bRaise As Boolean)
            If xPacket Is Nothing Then Exit Sub
            Dim sChanges As String = MergeInto(XmlElement, xPacket.XmlElement)
            If bRaise AndAlso Len(sChanges) > 0 Then RaiseEvent Updated(Id, Me, sChanges)
        End Sub

        Friend Sub Changed(ByVal xPacket As dbPacket, ByVal sChanges As String)
            MergeInto(XmlElement, xPacket.XmlElement)
            RaiseEvent Updated(Id, Me, sChanges)
        End Sub

        Friend Sub Gone()
            RaiseEvent Removed(Id)
        End Sub
    End Class

    ' The rows of a query (each a dbPacket under Packet), kept up to date while monitored.
    Public Class Entities
        Implements IEnumerable(Of dbPacket)

        Public Event Added(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket)
        Public Event Removed(ByVal sEntityId As String)
        Public Event Updated(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket, ByVal sChanges As String)

        Private m_Packet As dbPacket
        Private m_Session As Session
        Private m_MonitorId As String = ""

        Friend Sub New(ByVal xPacket As dbPacket)
            m_Packet = xPacket
        End Sub

        Friend Sub SetMonitor(ByVal oSession As Session, ByVal sMonitorId As String)
            m_Session = oSession
            m_MonitorId = sMonitorId
        End Sub

        Public ReadOnly Property Packet As dbPacket
            Get
                Return m_Packet
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Packet.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of dbPacket) Implements IEnumerable(Of dbPacket).GetEnumerator
            Return m_Packet.SubPackets.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ' Ends the monitor.
        Public Sub Dispose()
            If m_Session IsNot Nothing Then m_Session.dbMonitorEnd(m_MonitorId)
            m_Session = Nothing
        End Sub

        Private Function Find(ByVal sId As String) As dbPacket
            For Each xRow As dbPacket In m_Packet.SubPackets
                If String.Equals(xRow.Id, sId, StringComparison.OrdinalIgnoreCase) Then Return xRow
            Next
            Return Nothing
        End Function

        Friend Sub Apply(ByVal sEvent As String, ByVal sId As String, ByVal xPacket As dbPacket, ByVal sChanges As String)
            Dim xRow As dbPacket
            SyncLock Me
                xRow = Find(sId)
                Select Case sEvent
                    Case "ADD"
                        If xRow Is Nothing Then xRow = m_Packet.Append(xPacket) Else dbPacket.MergeInto(xRow.XmlElement, xPacket.XmlElement)
                    Case "UPDATE"
                        If xRow Is Nothing Then xRow = m_Packet.Append(xPacket) Else dbPacket.MergeInto(xRow.XmlElement, xPacket.XmlElement)
                    Case "REMOVE"
                        If xRow IsNot Nothing Then m_Packet.Remove(xRow)
                End Select
            End SyncLock
            Select Case sEvent
                Case "ADD" : RaiseEvent Added(sId, xRow)
                Case "UPDATE" : RaiseEvent Updated(sId, xRow, sChanges)
                Case "REMOVE" : RaiseEvent Removed(sId)
            End Select
        End Sub
    End Class

End Namespace

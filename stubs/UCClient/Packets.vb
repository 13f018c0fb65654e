' Stand-in for the packet classes of the outside UCClient library (dbPacket, dbFilter, dbValues,
' dbFields, dbSorts, dbOptions, dbResult, UCDatabase, Delegate_Event), written from the way
' FenviLor calls them. A packet is an XML element: paths are "\"-separated names (case-insensitive),
' "#n" is the n-th sub-packet, "!x" the sub-packet whose id attribute is x, a leading "\" is ignored.

Namespace UCClient

    Public Delegate Sub Delegate_Event(ByVal sCategory As String, ByVal sEvent As String, ByVal xPacket As dbPacket)

    Public Class dbPacket
        Private m_Element As XmlElement
        ' A missing sub-packet remembers where it would be, so a write creates it there.
        Private m_Parent As dbPacket
        Private m_PendingPath As String
        Private m_ToStringName As String = ""

        Public Sub New()
            Me.New("Packet")
        End Sub

        Public Sub New(ByVal sName As String)
            Dim xDoc As New XmlDocument
            m_Element = xDoc.CreateElement(EncodeName(If(Len(sName) = 0, "Packet", sName)))
            xDoc.AppendChild(m_Element)
        End Sub

        Public Sub New(ByVal sName As String, ByVal sValues As String)
            Me.New(sName)
            AddList(sValues)
        End Sub

        Public Sub New(ByVal xElement As XmlElement)
            m_Element = xElement
        End Sub

        Friend Sub New(ByVal xParent As dbPacket, ByVal sPendingPath As String)
            m_Parent = xParent
            m_PendingPath = sPendingPath
        End Sub

        ' "Name=Value,Name=Value"; a bare name makes an empty sub-packet.
        Friend Sub AddList(ByVal sValues As String)
            If Len(sValues) = 0 Then Exit Sub
            For Each sItem As String In sValues.Split(","c)
                Dim iEq As Integer = InStr(sItem, "=")
                If iEq > 0 Then
                    Value(Trim(Left(sItem, iEq - 1))) = Mid(sItem, iEq + 1)
                ElseIf Len(Trim(sItem)) > 0 Then
                    FindElement(Materialize(), Trim(sItem), True)
                End If
            Next
        End Sub

        Friend Shared Function EncodeName(ByVal sName As String) As String
            Return XmlConvert.EncodeLocalName(sName)
        End Function

        Friend Shared Function ElementName(ByVal xElement As XmlElement) As String
            Return XmlConvert.DecodeName(xElement.LocalName)
        End Function

        Friend Shared Function FormatValue(ByVal vValue As Object) As String
            If vValue Is Nothing OrElse TypeOf vValue Is DBNull Then Return ""
            If TypeOf vValue Is Date Then Return CDate(vValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            If TypeOf vValue Is dbPacket Then Return CType(vValue, dbPacket).InnerText
            If TypeOf vValue Is Double OrElse TypeOf vValue Is Single OrElse TypeOf vValue Is Decimal Then
                Return Convert.ToString(vValue, Globalization.CultureInfo.InvariantCulture)
            End If
            Return CStr(vValue)
        End Function

        ' Finds (or with bCreate makes) the element at sPath below xStart.
        Friend Shared Function FindElement(ByVal xStart As XmlElement, ByVal sPath As String, ByVal bCreate As Boolean) As XmlElement
            If xStart Is Nothing Then Return Nothing
            Dim xCur As XmlElement = xStart
            If sPath Is Nothing Then sPath = ""
            Do While sPath.StartsWith("\")
                sPath = sPath.Substring(1)
            Loop
            If Len(sPath) = 0 Then Return xCur
            For Each sPart As String In sPath.Split("\"c)
                If Len(sPart) = 0 Then Continue For
                Dim xNext As XmlElement = Nothing
                If sPart.StartsWith("#") AndAlso IsNumeric(sPart.Substring(1)) Then
                    Dim n As Integer = CInt(sPart.Substring(1))
                    For Each xNode As XmlNode In xCur.ChildNodes
                        If TypeOf xNode Is XmlElement Then
                            n -= 1
                            If n = 0 Then xNext = CType(xNode, XmlElement) : Exit For
                        End If
                    Next
                ElseIf sPart.StartsWith("!") Then
                    Dim sId As String = sPart.Substring(1)
                    For Each xNode As XmlNode In xCur.SelectNodes(".//*[@id]")
                        If String.Equals(CType(xNode, XmlElement).GetAttribute("id"), sId, StringComparison.OrdinalIgnoreCase) Then
                            xNext = CType(xNode, XmlElement) : Exit For
                        End If
                    Next
                Else
                    For Each xNode As XmlNode In xCur.ChildNodes
                        If TypeOf xNode Is XmlElement AndAlso String.Equals(ElementName(CType(xNode, XmlElement)), sPart, StringComparison.OrdinalIgnoreCase) Then
                            xNext = CType(xNode, XmlElement) : Exit For
                        End If
                    Next
                    If xNext Is Nothing AndAlso bCreate Then
                        xNext = xCur.OwnerDocument.CreateElement(EncodeName(sPart))
                        xCur.AppendChild(xNext)
                    End If
                End If
                If xNext Is Nothing Then Return Nothing
                xCur = xNext
            Next
            Return xCur
        End Function

        ' The element of this packet; a pending (missing) packet is created in its parent first.
        Private Function Materialize() As XmlElement
            If m_Element Is Nothing AndAlso m_Parent IsNot Nothing Then
                Dim xParentElement As XmlElement = m_Parent.Materialize()
                m_Element = FindElement(xParentElement, m_PendingPath, True)
                If m_Element IsNot Nothing Then m_Parent = Nothing
            End If
            If m_Element Is Nothing Then
                Dim xDoc As New XmlDocument
                m_Element = xDoc.CreateElement("Packet")
                xDoc.AppendChild(m_Element)
            End If
            Return m_Element
        End Function

        Private Function Resolve() As XmlElement
            If m_Element Is Nothing AndAlso m_Parent IsNot Nothing Then
                Dim xFound As XmlElement = FindElement(m_Parent.Resolve(), m_PendingPath, False)
                If xFound IsNot Nothing Then m_Element = xFound : m_Parent = Nothing
            End If
            Return m_Element
        End Function

        Default Public Property Value(ByVal sPath As String, Optional ByVal vDefault As Object = Nothing) As Object
            Get
                ' A comma list of fields gives their values joined by commas.
                If InStr(sPath, ",") > 0 Then Return String.Join(",", Array.ConvertAll(sPath.Split(","c), Function(sField) CStr(Value(sField))))
                Dim xFound As XmlElement = FindElement(Resolve(), sPath, False)
                If xFound Is Nothing Then
                    If vDefault Is Nothing Then Return ""
                    Return vDefault
                End If
                Return xFound.InnerText
            End Get
            Set(ByVal value As Object)
                Dim xFound As XmlElement = FindElement(Materialize(), sPath, True)
                If xFound Is Nothing Then Exit Property
                If TypeOf value Is dbPacket AndAlso CType(value, dbPacket).Resolve() IsNot Nothing Then
                    xFound.InnerXml = CType(value, dbPacket).InnerXml
                Else
                    xFound.InnerText = FormatValue(value)
                End If
            End Set
        End Property

        Public Property SubPacket(ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As dbPacket
            Get
                Dim xFound As XmlElement = FindElement(If(bCreate, Materialize(), Resolve()), sPath, bCreate)
                If xFound Is Nothing Then Return New dbPacket(Me, sPath)
                Return New dbPacket(xFound)
            End Get
            Set(ByVal value As dbPacket)
                Dim xOld As XmlElement = FindElement(Resolve(), sPath, False)
                If value Is Nothing OrElse value.Resolve() Is Nothing Then
                    If xOld IsNot Nothing Then xOld.ParentNode.RemoveChild(xOld)
                    Exit Property
                End If
                Dim xNew As XmlElement = FindElement(Materialize(), sPath, True)
                If xNew Is Nothing Then Exit Property
                Dim xCopy As XmlElement = CType(xNew.OwnerDocument.ImportNode(value.Resolve(), True), XmlElement)
                xNew.RemoveAll()
                For Each xAttr As XmlAttribute In xCopy.Attributes
                    xNew.SetAttribute(xAttr.Name, xAttr.Value)
                Next
                Do While xCopy.HasChildNodes
                    xNew.AppendChild(xCopy.FirstChild)
                Loop
            End Set
        End Property

        Public ReadOnly Property SubPackets(Optional ByVal sName As String = "") As dbSubPackets
            Get
                Dim lItems As New List(Of dbPacket)
                Dim xEl As XmlElement = Resolve()
                If xEl IsNot Nothing Then
                    For Each xNode As XmlNode In xEl.ChildNodes
                        If TypeOf xNode Is XmlElement Then
                            If Len(sName) = 0 OrElse String.Equals(ElementName(CType(xNode, XmlElement)), sName, StringComparison.OrdinalIgnoreCase) Then
                                lItems.Add(New dbPacket(CType(xNode, XmlElement)))
                            End If
                        End If
                    Next
                End If
                Return New dbSubPackets(lItems)
            End Get
        End Property

        Public Property Attribute(ByVal sName As String, Optional ByVal vDefault As Object = Nothing) As Object
            Get
                Dim xEl As XmlElement = Resolve()
                If xEl Is Nothing OrElse Not xEl.HasAttribute(sName) Then
                    If vDefault Is Nothing Then Return ""
                    Return vDefault
                End If
                Return xEl.GetAttribute(sName)
            End Get
            Set(ByVal value As Object)
                If value Is Nothing Then
                    If Resolve() IsNot Nothing Then m_Element.RemoveAttribute(sName)
                Else
                    Materialize().SetAttribute(sName, FormatValue(value))
                End If
            End Set
        End Property

        Public Property XmlElement(Optional ByVal sPath As String = "") As XmlElement
            Get
                Return FindElement(Resolve(), sPath, False)
            End Get
            Set(ByVal value As XmlElement)
                If Len(sPath) = 0 OrElse sPath = "\" Then
                    m_Element = value
                    m_Parent = Nothing
                Else
                    SubPacket(sPath, True) = New dbPacket(value)
                End If
            End Set
        End Property

        Public ReadOnly Property Id As String
            Get
                Dim xEl As XmlElement = Resolve()
                If xEl Is Nothing Then Return ""
                Dim xId As XmlElement = FindElement(xEl, "Id", False)
                If xId IsNot Nothing Then Return xId.InnerText
                Return xEl.GetAttribute("id")
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                If Resolve() Is Nothing Then Return ""
                Return ElementName(m_Element)
            End Get
        End Property

        Public Property ToStringName As String
            Get
                Return m_ToStringName
            End Get
            Set(ByVal value As String)
                m_ToStringName = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            If Len(m_ToStringName) > 0 Then Return CStr(Value(m_ToStringName))
            Return InnerText
        End Function

        Public Property InnerText As String
            Get
                If Resolve() Is Nothing Then Return ""
                Return m_Element.InnerText
            End Get
            Set(ByVal value As String)
                Materialize().InnerText = value
            End Set
        End Property

        Public ReadOnly Property InnerXml As String
            Get
                If Resolve() Is Nothing Then Return ""
                Return m_Element.InnerXml
            End Get
        End Property

        Public ReadOnly Property OuterXml As String
            Get
                If Resolve() Is Nothing Then Return ""
                Return m_Element.OuterXml
            End Get
        End Property

        Public ReadOnly Property Valid As Boolean
            Get
                Return Resolve() IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return SubPackets().Count
            End Get
        End Property

        ' Appends a copy of xPacket as the last sub-packet and returns it.
        Public Function Append(ByVal xPacket As dbPacket) As dbPacket
            If xPacket Is Nothing OrElse xPacket.Resolve() Is Nothing Then Return Nothing
            Dim xEl As XmlElement = Materialize()
            Dim xCopy As XmlNode = xEl.OwnerDocument.ImportNode(xPacket.m_Element, True)
            xEl.AppendChild(xCopy)
            Return New dbPacket(CType(xCopy, XmlElement))
        End Function

        Public Function Clone(Optional ByVal sNewName As String = "") As dbPacket
            If Resolve() Is Nothing Then Return New dbPacket(If(Len(sNewName) = 0, "Packet", sNewName))
            Dim xDoc As New XmlDocument
            xDoc.AppendChild(xDoc.ImportNode(m_Element, True))
            Dim xRet As New dbPacket(xDoc.DocumentElement)
            xRet.m_ToStringName = m_ToStringName
            If Len(sNewName) > 0 Then xRet.Rename(sNewName)
            Return xRet
        End Function

        Public Function HasValue(ByVal sPath As String) As Boolean
            Dim xFound As XmlElement = FindElement(Resolve(), sPath, False)
            Return xFound IsNot Nothing AndAlso Len(xFound.InnerText) > 0
        End Function

        Public Function HasSubPacket(ByVal sPath As String) As Boolean
            Return FindElement(Resolve(), sPath, False) IsNot Nothing
        End Function

        Public Sub Remove(ByVal sPath As String)
            Dim xFound As XmlElement = FindElement(Resolve(), sPath, False)
            If xFound IsNot Nothing AndAlso xFound IsNot m_Element Then xFound.ParentNode.RemoveChild(xFound)
        End Sub

        Public Sub Remove(ByVal xSubPacket As dbPacket)
            If xSubPacket Is Nothing OrElse xSubPacket.Resolve() Is Nothing OrElse Resolve() Is Nothing Then Exit Sub
            If xSubPacket.m_Element.ParentNode Is m_Element Then m_Element.RemoveChild(xSubPacket.m_Element)
        End Sub

        Public Sub RemoveFromParent()
            If Resolve() Is Nothing Then Exit Sub
            If TypeOf m_Element.ParentNode Is XmlElement Then m_Element.ParentNode.RemoveChild(m_Element)
        End Sub

        Public Sub Rename(ByVal sNewName As String)
            Dim xOld As XmlElement = Materialize()
            Dim xNew As XmlElement = xOld.OwnerDocument.CreateElement(EncodeName(sNewName))
            For Each xAttr As XmlAttribute In xOld.Attributes
                xNew.SetAttribute(xAttr.Name, xAttr.Value)
            Next
            Do While xOld.HasChildNodes
                xNew.AppendChild(xOld.FirstChild)
            Loop
            If xOld.ParentNode IsNot Nothing Then xOld.ParentNode.ReplaceChild(xNew, xOld)
            m_Element = xNew
        End Sub

        ' Writes every value of xValues into xTarget (sub-packets value by value) and returns the
        ' names of the top-level values that changed, comma-separated.
        Friend Shared Function MergeInto(ByVal xTarget As XmlElement, ByVal xValues As XmlElement) As String
            Dim sChanges As String = ""
            If xTarget Is Nothing OrElse xValues Is Nothing Then Return ""
            Dim lNodes As New List(Of XmlNode)
            For Each xNode As XmlNode In xValues.ChildNodes
                If TypeOf xNode Is XmlElement Then lNodes.Add(xNode)
            Next
            For Each xNode As XmlNode In lNodes
                Dim sName As String = ElementName(CType(xNode, XmlElement))
                Dim xOld As XmlElement = FindElement(xTarget, sName, True)
                Dim sBefore As String = xOld.OuterXml
                If xNode.SelectSingleNode("*") IsNot Nothing Then
                    MergeInto(xOld, CType(xNode, XmlElement))
                Else
                    xOld.InnerText = xNode.InnerText
                End If
                If xOld.OuterXml <> sBefore Then sChanges &= "," & sName
            Next
            Return Mid(sChanges, 2)
        End Function

        ' One line per value, "Name=Value", sub-packets indented below their name.
        Public Function DebugOutput(ByVal sIndent As String) As String
            If Resolve() Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each xSub As dbPacket In SubPackets()
                If xSub.Count > 0 Then
                    sb.Append(sIndent & xSub.Name & vbCrLf)
                    sb.Append(xSub.DebugOutput(sIndent & "  "))
                Else
                    sb.Append(sIndent & xSub.Name & "=" & xSub.InnerText & vbCrLf)
                End If
            Next
            Return sb.ToString()
        End Function
    End Class

    ' What dbPacket.SubPackets returns: the sub-packets at the time of the call.
    Public Class dbSubPackets
        Implements IEnumerable(Of dbPacket)
        Private m_Items As List(Of dbPacket)

        Friend Sub New(ByVal lItems As List(Of dbPacket))
            m_Items = lItems
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As dbPacket
            Get
                Return m_Items(iIndex)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of dbPacket) Implements IEnumerable(Of dbPacket).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    ' A query filter: each sub-packet is a condition (field name, "." for "\"), see Session.dbGet.
    Public Class dbFilter
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Filter")
        End Sub

        Public Sub New(ByVal sValues As String)
            MyBase.New("Filter", sValues)
        End Sub

        Public Sub New(ByVal sField As String, ByVal vValue As Object)
            MyBase.New("Filter")
            Value(sField) = vValue
        End Sub

        ' A second value for the same field: the field matches either.
        Public Sub Add(ByVal sField As String, ByVal vValue As Object)
            Dim xNew As New dbPacket(sField)
            xNew.InnerText = FormatValue(vValue)
            Append(xNew)
        End Sub
    End Class

    Public Class dbValues
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Values")
        End Sub

        Public Sub New(ByVal sValues As String)
            MyBase.New("Values", sValues)
        End Sub

        Public Sub Add(ByVal sName As String, ByVal vValue As Object)
            Dim xNew As New dbPacket(sName)
            xNew.InnerText = FormatValue(vValue)
            Append(xNew)
        End Sub
    End Class

    ' Fields a query returns (paths with "\"); empty = all. Add gives a field computed from an expression.
    Public Class dbFields
        Friend Fields As New List(Of String)
        Friend Expressions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Public Sub New(ByVal sFields As String)
            For Each sField As String In Split(sFields, ",")
                If Len(Trim(sField)) > 0 Then Fields.Add(Trim(sField))
            Next
        End Sub

        Public Sub Add(ByVal sField As String, ByVal sExpression As String)
            Fields.Add(sField)
            Expressions(sField) = sExpression
        End Sub
    End Class

    Public Class dbSorts
        Friend Field As String
        Friend Descending As Boolean

        Public Sub New(ByVal sField As String, Optional ByVal bDescending As Boolean = False)
            Field = sField
            Descending = bDescending
        End Sub
    End Class

    ' "MaxRows=50,PageNo=1", "CanCreate".
    Public Class dbOptions
        Inherits dbPacket

        Public Sub New(ByVal sOptions As String)
            MyBase.New("Options", sOptions)
        End Sub
    End Class

    Public Class dbResult
        Private m_Result As String = ""
        Private m_Reason As String = ""
        Private m_ErrorText As String = ""
        Private m_Packet As dbPacket
        Private m_Entities As Entities

        Public Sub New()
        End Sub

        Public Sub New(ByVal sResult As String, Optional ByVal sReason As String = "", Optional ByVal sErrorText As String = "")
            m_Result = sResult
            m_Reason = sReason
            m_ErrorText = sErrorText
        End Sub

        Public Sub New(ByVal sResult As String, ByVal xPacket As dbPacket)
            m_Result = sResult
            m_Packet = xPacket
        End Sub

        Friend Sub New(ByVal sResult As String, ByVal xPacket As dbPacket, ByVal oEntities As Entities)
            m_Result = sResult
            m_Packet = xPacket
            m_Entities = oEntities
        End Sub

        Public ReadOnly Property Result As String
            Get
                Return m_Result
            End Get
        End Property

        Public ReadOnly Property Reason As String
            Get
                Return m_Reason
            End Get
        End Property

        Public ReadOnly Property Success As Boolean
            Get
                Return UCase(m_Result) = "SUCCESS"
            End Get
        End Property

        Public ReadOnly Property Pending As Boolean
            Get
                Return UCase(m_Result) = "PENDING"
            End Get
        End Property

        ' The error text given, else the result packet's Description.
        Public ReadOnly Property ErrorText As String
            Get
                If Len(m_ErrorText) = 0 AndAlso m_Packet IsNot Nothing Then Return CStr(m_Packet.Value("Description"))
                Return m_ErrorText
            End Get
        End Property

        Public Property Packet As dbPacket
            Get
                If m_Packet Is Nothing Then m_Packet = New dbPacket("Result")
                Return m_Packet
            End Get
            Set(ByVal value As dbPacket)
                m_Packet = value
                m_Entities = Nothing
            End Set
        End Property

        ' The rows of the result: the sub-packets of Packet\Entities.
        Public ReadOnly Property Entities As Entities
            Get
                If m_Entities Is Nothing Then m_Entities = New Entities(Packet.SubPacket("Entities", True))
                Return m_Entities
            End Get
        End Property

        Public ReadOnly Property FirstEntity As dbPacket
            Get
                Return Entities.Packet.SubPacket("#1", False)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sName As String) As Object
            Get
                Return Packet.Value(sName)
            End Get
        End Property
    End Class

    Public NotInheritable Class UCDatabase
        Private Sub New()
        End Sub

        ' Empty or unreadable text gives a packet that is not Valid.
        Public Shared Function StringToPacket(ByVal sXml As String) As dbPacket
            Dim xDoc As New XmlDocument
            If Len(sXml) = 0 Then Return New dbPacket(CType(Nothing, XmlElement))
            Try
                xDoc.LoadXml(sXml)
            Catch ex As XmlException
                Return New dbPacket(CType(Nothing, XmlElement))
            End Try
            Return New dbPacket(xDoc.DocumentElement)
        End Function

        ' Display text of a coded item; "Language" ids are culture names ("de", "en-GB").
        Public Shared Function GetText(ByVal sCategory As String, ByVal sId As String) As String
            If UCase(sCategory) = "LANGUAGE" Then
                Try
                    Return Globalization.CultureInfo.GetCultureInfo(sId).NativeName
                Catch ex As Globalization.CultureNotFoundException
                End Try
            End If
            Return sId
        End Function
    End Class

End Namespace

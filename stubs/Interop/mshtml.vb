' Stand-in for the browser's HTML document interop (namespace mshtml): the document, frame window,
' frames collection and location of a page that SHDocVw.ShellWindows lists as open. A page is an
' entry of the pages file (see SHDocVw.vb): <Page Url="..." Title="..."> with its frames as nested
' <Page> entries. Written from the calls in frmRecDetect.

Namespace mshtml

    Public Interface IHTMLDocument2
    End Interface

    Public Interface HTMLDocument
        Inherits IHTMLDocument2
        ReadOnly Property url As String
        ReadOnly Property title As String
        ReadOnly Property location As IHTMLLocation
        ReadOnly Property body As Object
        ReadOnly Property frames As IHTMLFramesCollection2
    End Interface

    Public Interface IHTMLLocation
        ReadOnly Property hostname As String
        ReadOnly Property pathname As String
    End Interface

    Public Interface IHTMLFramesCollection2
        ReadOnly Property length As Integer
        Function item(ByRef pvarIndex As Object) As Object
    End Interface

    Public Interface HTMLWindow2
        ReadOnly Property document As IHTMLDocument2
    End Interface

    ' The window showing one page entry. As in the browser, a window is also the collection of
    ' its frames (the nested entries).
    Friend Class PageWindow
        Implements HTMLWindow2, IHTMLFramesCollection2

        Private m_Page As XmlElement
        Private m_Frames As New List(Of XmlElement)

        Public Sub New(ByVal xPage As XmlElement)
            m_Page = xPage
            For Each xNode As XmlNode In xPage.ChildNodes
                If xNode.NodeType = XmlNodeType.Element AndAlso xNode.Name = "Page" Then m_Frames.Add(xNode)
            Next
        End Sub

        Public ReadOnly Property document As IHTMLDocument2 Implements HTMLWindow2.document
            Get
                Return New PageDocument(m_Page, Me)
            End Get
        End Property

        Public ReadOnly Property length As Integer Implements IHTMLFramesCollection2.length
            Get
                Return m_Frames.Count
            End Get
        End Property

        Public Function item(ByRef pvarIndex As Object) As Object Implements IHTMLFramesCollection2.item
            Return New PageWindow(m_Frames(CInt(pvarIndex)))
        End Function
    End Class

    Friend Class PageDocument
        Implements HTMLDocument

        Private m_Page As XmlElement
        Private m_Window As PageWindow

        Public Sub New(ByVal xPage As XmlElement, ByVal oWindow As PageWindow)
            m_Page = xPage
            m_Window = oWindow
        End Sub

        Public ReadOnly Property url As String Implements HTMLDocument.url
            Get
                Return m_Page.GetAttribute("Url")
            End Get
        End Property

        Public ReadOnly Property title As String Implements HTMLDocument.title
            Get
                Return m_Page.GetAttribute("Title")
            End Get
        End Property

        Public ReadOnly Property location As IHTMLLocation Implements HTMLDocument.location
            Get
                Return New PageLocation(url)
            End Get
        End Property

        ' The entry itself stands for the page body.
        Public ReadOnly Property body As Object Implements HTMLDocument.body
            Get
                Return m_Page
            End Get
        End Property

        Public ReadOnly Property frames As IHTMLFramesCollection2 Implements HTMLDocument.frames
            Get
                Return m_Window
            End Get
        End Property
    End Class

    Friend Class PageLocation
        Implements IHTMLLocation

        Private m_Uri As Uri

        Public Sub New(ByVal sUrl As String)
            Uri.TryCreate(sUrl, UriKind.Absolute, m_Uri)
        End Sub

        Public ReadOnly Property hostname As String Implements IHTMLLocation.hostname
            Get
                If m_Uri Is Nothing Then Return ""
                Return m_Uri.Host
            End Get
        End Property

        Public ReadOnly Property pathname As String Implements IHTMLLocation.pathname
            Get
                If m_Uri Is Nothing Then Return ""
                Return m_Uri.AbsolutePath
            End Get
        End Property
    End Class

End Namespace

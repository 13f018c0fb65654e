' Stand-in for the shell's browser-window interop (namespace SHDocVw): ShellWindows, the list of
' open browser windows, and InternetExplorer, one such window. There is no browser here: the open
' pages are the entries of an XML file whose path the program sets in ShellWindows.PagesFile
' (empty = no pages), e.g.
'   <Pages>
'     <Page Url="http://127.0.0.1/crm/customer.aspx?id=7" Title="Customer 7">
'       <Page Url="http://127.0.0.1/crm/notes.aspx" Title="Notes" />   (a frame of that page)
'     </Page>
'     <Page Url="http://127.0.0.1/news/" Title="News" Busy="true" />  (a window still loading)
'   </Pages>
' The file is read each time a ShellWindows is created. Written from the calls in frmRecDetect.

Namespace SHDocVw

    Public Interface InternetExplorer
        ReadOnly Property Busy As Boolean
        ReadOnly Property Document As Object
    End Interface

    Public Class ShellWindows
        Implements System.Collections.IEnumerable

        ' Path of the pages file; the program's start sets it from its settings.
        Public Shared Property PagesFile As String = ""

        Private m_Windows As New List(Of InternetExplorer)

        Public Sub New()
            If Len(PagesFile) = 0 Then Exit Sub
            Dim xDoc As New XmlDocument
            xDoc.Load(PagesFile)
            For Each xNode As XmlNode In xDoc.DocumentElement.ChildNodes
                If xNode.NodeType = XmlNodeType.Element AndAlso xNode.Name = "Page" Then m_Windows.Add(New BrowserWindow(xNode))
            Next
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return m_Windows.GetEnumerator()
        End Function
    End Class

    Friend Class BrowserWindow
        Implements InternetExplorer

        Private m_Window As mshtml.PageWindow
        Private m_Busy As Boolean

        Public Sub New(ByVal xPage As XmlElement)
            m_Window = New mshtml.PageWindow(xPage)
            m_Busy = (LCase(xPage.GetAttribute("Busy")) = "true")
        End Sub

        Public ReadOnly Property Busy As Boolean Implements InternetExplorer.Busy
            Get
                Return m_Busy
            End Get
        End Property

        Public ReadOnly Property Document As Object Implements InternetExplorer.Document
            Get
                Return m_Window.document
            End Get
        End Property
    End Class

End Namespace

' Stand-in for the browser engine behind System.Windows.Forms.WebBrowser, which Mono's control
' lacks. Compiled into CalvaNia only off Windows, where ClUpdateCheck's WebBrowser binds to it.
' It loads pages through System.Net.WebClient (and so the machine's proxy setting) and offers
' only the members that ClUpdateCheck calls.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Loads the address set in Url at once and then raises DocumentCompleted. A load that fails
''' still completes, with an empty title and document, as the browser's error page does.
''' </summary>
Friend Class WebBrowser
    Public Event DocumentCompleted As WebBrowserDocumentCompletedEventHandler
    Public Property ScriptErrorsSuppressed As Boolean
    Private CurUrl As Uri
    Private Page As New HtmlAgilityPack.HtmlDocument
#Region "Public"
    Public Property Url() As Uri
        Get
            Return CurUrl
        End Get
        Set(ByVal value As Uri)
            CurUrl = value
            Page = New HtmlAgilityPack.HtmlDocument
            Try
                Using wc As New WebClient
                    wc.Encoding = System.Text.Encoding.UTF8
                    Page.LoadHtml(wc.DownloadString(value))
                End Using
            Catch ex As WebException
            End Try
            RaiseEvent DocumentCompleted(Me, New WebBrowserDocumentCompletedEventArgs(value))
        End Set
    End Property
    Public ReadOnly Property DocumentTitle() As String
        Get
            Dim title As HtmlAgilityPack.HtmlNode = Page.DocumentNode.SelectSingleNode("//title")
            If title Is Nothing Then Return String.Empty
            Return HtmlAgilityPack.HtmlEntity.DeEntitize(title.InnerText).Trim
        End Get
    End Property
    Public ReadOnly Property Document() As HtmlDocument
        Get
            Return New HtmlDocument(Page)
        End Get
    End Property
    ''' <summary>
    ''' What the browser does with a download: the file is saved in the user's Downloads folder.
    ''' </summary>
    Public Sub Navigate(ByVal url As Uri)
        Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        IO.Directory.CreateDirectory(folder)
        Using wc As New WebClient
            wc.DownloadFile(url, IO.Path.Combine(folder, IO.Path.GetFileName(url.LocalPath)))
        End Using
    End Sub
#End Region
#Region "Document"
    Public Class HtmlDocument
        Private ReadOnly Page As HtmlAgilityPack.HtmlDocument
        Friend Sub New(ByVal doc As HtmlAgilityPack.HtmlDocument)
            Page = doc
        End Sub
        ''' <summary>
        ''' Nothing when no element has this id.
        ''' </summary>
        Public Function GetElementById(ByVal id As String) As HtmlElement
            Dim node As HtmlAgilityPack.HtmlNode = Page.GetElementbyId(id)
            If node Is Nothing Then Return Nothing
            Return New HtmlElement(node)
        End Function
    End Class
    Public Class HtmlElement
        Private Const BlockTags As String = "|address|article|aside|blockquote|dd|div|dl|dt|fieldset|footer|form|h1|h2|h3|h4|h5|h6|header|hr|li|main|nav|ol|p|pre|section|table|tr|ul|"
        Private ReadOnly Node As HtmlAgilityPack.HtmlNode
        Friend Sub New(ByVal elem As HtmlAgilityPack.HtmlNode)
            Node = elem
        End Sub
        ''' <summary>
        ''' The text as a browser gives it: tags dropped, entities decoded, white space folded, and a
        ''' line break for each br and after each block element.
        ''' </summary>
        Public ReadOnly Property InnerText() As String
            Get
                Dim sb As New System.Text.StringBuilder
                AppendText(Node, sb)
                Return sb.ToString.Trim
            End Get
        End Property
        Private Shared Sub AppendText(ByVal node As HtmlAgilityPack.HtmlNode, ByVal sb As System.Text.StringBuilder)
            For Each child As HtmlAgilityPack.HtmlNode In node.ChildNodes
                Select Case child.NodeType
                    Case HtmlAgilityPack.HtmlNodeType.Text
                        sb.Append(HtmlAgilityPack.HtmlEntity.DeEntitize(Regex.Replace(child.InnerHtml, "\s+", " ")))
                    Case HtmlAgilityPack.HtmlNodeType.Element
                        If child.Name = "br" Then
                            sb.Append(vbCrLf)
                        ElseIf child.Name <> "script" And child.Name <> "style" Then
                            AppendText(child, sb)
                            If BlockTags.Contains("|" & child.Name & "|") Then sb.Append(vbCrLf)
                        End If
                End Select
            Next
        End Sub
    End Class
#End Region
End Class

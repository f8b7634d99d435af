' A plain stand-in for the HTML engine behind System.Windows.Forms.WebBrowser: nothing is rendered,
' the HTML is parsed with HtmlAgilityPack, and only the members the program calls are here.
' Markup is read back much as it was written: names keep their case, attribute values their quoting.

Namespace System.Windows.Forms

    Public Class WebBrowser
        Private mDocument As HtmlDocument

        ''' <summary>Nothing until Navigate is called, as with the real control.</summary>
        Public ReadOnly Property Document As HtmlDocument
            Get
                Return mDocument
            End Get
        End Property

        ''' <summary>Every url, about:blank included, gives an empty document.</summary>
        Public Sub Navigate(url As String)
            mDocument = New HtmlDocument()
        End Sub
    End Class

    Public Class HtmlDocument
        Private mDoc As HtmlAgilityPack.HtmlDocument
        Private mText As String = ""

        Friend Sub New()
            Parse()
        End Sub

        ''' <summary>Starts a new empty document.</summary>
        Public Function OpenNew(replaceInHistory As Boolean) As HtmlDocument
            mText = ""
            Parse()
            Return Me
        End Function

        ''' <summary>Adds the html to what was written since OpenNew and parses it all again.</summary>
        Public Sub Write(text As String)
            mText &= text
            Parse()
        End Sub

        Public ReadOnly Property Body As HtmlElement
            Get
                Return New HtmlElement(mDoc.DocumentNode.Descendants("body").First())
            End Get
        End Property

        Public Function GetElementsByTagName(tagName As String) As HtmlElementCollection
            Return New HtmlElementCollection(mDoc.DocumentNode.Descendants().Where(
                Function(n) n.NodeType = HtmlAgilityPack.HtmlNodeType.Element AndAlso
                            String.Equals(n.Name, tagName, StringComparison.OrdinalIgnoreCase)))
        End Function

        ' A fragment without a body element is parsed again inside <html><body>…</body></html>.
        ' Names are written back in their original case.
        Private Sub Parse()
            mDoc = New HtmlAgilityPack.HtmlDocument() With {.OptionOutputOriginalCase = True}
            mDoc.LoadHtml(mText)
            If Not mDoc.DocumentNode.Descendants("body").Any() Then
                mDoc = New HtmlAgilityPack.HtmlDocument() With {.OptionOutputOriginalCase = True}
                mDoc.LoadHtml("<html><body>" & mText & "</body></html>")
            End If
        End Sub
    End Class

    Public Class HtmlElement
        Private ReadOnly mNode As HtmlAgilityPack.HtmlNode
        Private ReadOnly mDom As DomElement

        Friend Sub New(node As HtmlAgilityPack.HtmlNode)
            mNode = node
            mDom = New DomElement(node)
        End Sub

        ''' <summary>All descendant elements in document order.</summary>
        Public ReadOnly Property All As HtmlElementCollection
            Get
                Return New HtmlElementCollection(mNode.Descendants().Where(
                    Function(n) n.NodeType = HtmlAgilityPack.HtmlNodeType.Element))
            End Get
        End Property

        ''' <summary>The style attribute's text, "" when there is none; setting "" removes it.</summary>
        Public Property Style As String
            Get
                Return GetAttribute("style")
            End Get
            Set(value As String)
                mNode.Attributes.Remove("style")
                If value <> "" Then mNode.Attributes.Add("style", value)
            End Set
        End Property

        Public Property InnerHtml As String
            Get
                Return mNode.InnerHtml
            End Get
            Set(value As String)
                mNode.InnerHtml = value
            End Set
        End Property

        ''' <summary>Setting replaces this element in its parent with the parsed html.</summary>
        Public WriteOnly Property OuterHtml As String
            Set(value As String)
                Dim parent As HtmlAgilityPack.HtmlNode = mNode.ParentNode
                Dim frag As HtmlAgilityPack.HtmlNode = HtmlAgilityPack.HtmlNode.CreateNode("<div>" & value & "</div>")
                For Each n As HtmlAgilityPack.HtmlNode In frag.ChildNodes.ToList()
                    parent.InsertBefore(n, mNode)
                Next
                parent.RemoveChild(mNode)
            End Set
        End Property

        ''' <summary>The text without markup, entities decoded, with a line break for br and block ends.</summary>
        Public ReadOnly Property InnerText As String
            Get
                Dim sb As New Text.StringBuilder()
                AddText(mNode, sb)
                Return sb.ToString().Trim()
            End Get
        End Property

        ''' <summary>The attribute's value with entities decoded, "" when it is absent.</summary>
        Public Function GetAttribute(name As String) As String
            Return HtmlAgilityPack.HtmlEntity.DeEntitize(mNode.GetAttributeValue(name, ""))
        End Function

        ''' <summary>Walked late-bound by the program: attributes (each with a name) and removeAttribute.</summary>
        Public ReadOnly Property DomElement As Object
            Get
                Return mDom
            End Get
        End Property

        Private Shared Sub AddText(node As HtmlAgilityPack.HtmlNode, sb As Text.StringBuilder)
            For Each n As HtmlAgilityPack.HtmlNode In node.ChildNodes
                Select Case n.NodeType
                    Case HtmlAgilityPack.HtmlNodeType.Text
                        sb.Append(HtmlAgilityPack.HtmlEntity.DeEntitize(n.InnerHtml))
                    Case HtmlAgilityPack.HtmlNodeType.Element
                        Select Case n.Name
                            Case "script", "style", "head", "title"
                            Case "br"
                                sb.AppendLine()
                            Case "p", "div", "li", "tr", "h1", "h2", "h3", "h4", "h5", "h6", "table", "ul", "ol"
                                AddText(n, sb)
                                sb.AppendLine()
                            Case Else
                                AddText(n, sb)
                        End Select
                End Select
            Next
        End Sub
    End Class

    ''' <summary>The object behind HtmlElement.DomElement; its members are lower case for late binding.</summary>
    Public Class DomElement
        Private ReadOnly mNode As HtmlAgilityPack.HtmlNode

        Friend Sub New(node As HtmlAgilityPack.HtmlNode)
            mNode = node
        End Sub

        Public ReadOnly Property attributes As List(Of DomAttribute)
            Get
                Return mNode.Attributes.Select(Function(a) New DomAttribute(a.Name)).ToList()
            End Get
        End Property

        Public Sub removeAttribute(name As String)
            mNode.Attributes.Remove(name)
        End Sub
    End Class

    Public Class DomAttribute
        Public ReadOnly Property name As String

        Friend Sub New(attName As String)
            name = attName
        End Sub
    End Class

    Public Class HtmlElementCollection
        Private ReadOnly mList As List(Of HtmlElement)

        Friend Sub New(nodes As IEnumerable(Of HtmlAgilityPack.HtmlNode))
            mList = nodes.Select(Function(n) New HtmlElement(n)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As HtmlElement
            Get
                Return mList(index)
            End Get
        End Property
    End Class

End Namespace

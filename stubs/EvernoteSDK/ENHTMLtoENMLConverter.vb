' Stands in for the Evernote Cloud SDK's HTML-to-ENML converter (ENHTMLtoENMLConverter): parses
' the HTML with HtmlAgilityPack and writes it back as ENML (XHTML inside <en-note>), without the
' elements and attributes ENML forbids.
Imports HtmlAgilityPack

Namespace EvernoteSDK.Advanced
    Public Class ENHTMLtoENMLConverter
        ' Left out, with their children.
        Private Shared ReadOnly Dropped As New HashSet(Of String) From {
            "head", "title", "script", "style", "object", "embed", "applet", "iframe", "frame", "frameset",
            "noframes", "noscript", "form", "input", "button", "select", "option", "optgroup", "textarea",
            "base", "basefont", "bgsound", "isindex", "link", "meta", "param", "plaintext", "xml"}
        ' Left out, children kept.
        Private Shared ReadOnly Unwrapped As New HashSet(Of String) From {
            "html", "body", "en-note", "label", "fieldset", "legend", "marquee", "blink", "layer", "ilayer", "dir", "menu"}
        Private Shared ReadOnly Void As New HashSet(Of String) From {"area", "br", "col", "hr", "img", "wbr"}
        Private Shared ReadOnly BadAttributes As New HashSet(Of String) From {
            "id", "class", "accesskey", "tabindex", "data", "dynsrc", "frame"}

        Public Function ENMLFromHTMLContent(html As String) As String
            Dim doc As New HtmlDocument()
            doc.LoadHtml(If(html, ""))
            Dim sb As New StringBuilder()
            sb.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
            sb.Append("<!DOCTYPE en-note SYSTEM ""http://xml.evernote.com/pub/enml2.dtd"">")
            sb.Append("<en-note>")
            WriteChildren(doc.DocumentNode, sb)
            sb.Append("</en-note>")
            Return sb.ToString()
        End Function

        Private Shared Sub WriteChildren(node As HtmlNode, sb As StringBuilder)
            For Each c In node.ChildNodes
                WriteNode(c, sb)
            Next
        End Sub

        Private Shared Sub WriteNode(node As HtmlNode, sb As StringBuilder)
            If node.NodeType = HtmlNodeType.Text Then
                sb.Append(Escape(HtmlEntity.DeEntitize(CType(node, HtmlTextNode).Text), False))
                Return
            End If
            If node.NodeType <> HtmlNodeType.Element Then Return ' comments, DOCTYPE
            Dim name = node.Name.ToLowerInvariant()
            If Dropped.Contains(name) Then Return
            If Unwrapped.Contains(name) OrElse Not IsName(name) Then
                WriteChildren(node, sb)
                Return
            End If
            sb.Append("<").Append(name)
            Dim seen As New HashSet(Of String)
            For Each at In node.Attributes
                Dim an = at.Name.ToLowerInvariant()
                If BadAttributes.Contains(an) OrElse an.StartsWith("on") OrElse an.StartsWith("xmlns") OrElse
                   Not IsName(an) OrElse Not seen.Add(an) Then Continue For
                sb.Append(" ").Append(an).Append("=""").Append(Escape(HtmlEntity.DeEntitize(at.Value), True)).Append("""")
            Next
            If Void.Contains(name) Then
                sb.Append(" />")
            Else
                sb.Append(">")
                WriteChildren(node, sb)
                sb.Append("</").Append(name).Append(">")
            End If
        End Sub

        ' A plain XML name without a namespace prefix.
        Private Shared Function IsName(s As String) As Boolean
            Try
                XmlConvert.VerifyNCName(s)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        ' Escapes markup characters and drops characters XML cannot hold.
        Private Shared Function Escape(s As String, attribute As Boolean) As String
            Dim sb As New StringBuilder()
            For Each c In If(s, "")
                Select Case c
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : sb.Append(If(attribute, "&quot;", """"))
                    Case Else
                        If c >= " "c OrElse c = vbTab OrElse c = vbLf OrElse c = vbCr Then
                            If c <> ChrW(&HFFFE) AndAlso c <> ChrW(&HFFFF) Then sb.Append(c)
                        End If
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace

' Part of the browser-engine STAND-IN (see WebBrowser.vb): a page or element of a page, parsed by plain
' tag matching. Text nodes carry Text. Its HTML is the page's own text, as it came.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Public Class Node
    Implements IElement, IDocument

    Friend Text As String
    Friend Tag As String = ""
    Friend ReadOnly Attrs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Kids As New List(Of Node)
    Friend Up As Node
    Friend Page As Node
    Friend Win As Window
    Friend Box As TextBox
    Private Html As String
    Private Start, Finish As Integer
    Private Pending As Node

    Private Shared ReadOnly Token As New Regex("<!--.*?-->|<(/?)([a-zA-Z]\w*)((?:[^>""']|""[^""]*""|'[^']*')*)>", RegexOptions.Singleline)
    Private Shared ReadOnly AttrToken As New Regex("([\w-]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>]+)))?")
    Private Const VoidTags As String = " INPUT BR IMG META LINK FRAME HR "

    Friend Shared Function Parse(ByVal html As String, ByVal win As Window) As Node
        Dim doc As New Node With {.Tag = "#DOCUMENT", .Html = html, .Finish = html.Length, .Win = win}
        doc.Page = doc
        Dim cur As Node = doc
        Dim pos As Integer = 0
        For Each m As Match In Token.Matches(html)
            If m.Index > pos Then cur.Add(New Node With {.Text = WebUtility.HtmlDecode(html.Substring(pos, m.Index - pos))})
            pos = m.Index + m.Length
            If Not m.Groups(2).Success Then Continue For
            Dim tag As String = m.Groups(2).Value.ToUpper
            If m.Groups(1).Value = "/" Then
                Dim open As Node = cur
                Do While open IsNot doc AndAlso open.Tag <> tag
                    open = open.Up
                Loop
                If open Is doc Then Continue For
                Do While cur IsNot open
                    cur.Finish = m.Index
                    cur = cur.Up
                Loop
                open.Finish = pos
                cur = open.Up
            Else
                Dim el As New Node With {.Tag = tag, .Html = html, .Start = m.Index, .Finish = pos}
                For Each a As Match In AttrToken.Matches(m.Groups(3).Value)
                    el.Attrs(a.Groups(1).Value) = WebUtility.HtmlDecode(a.Groups(2).Value & a.Groups(3).Value & a.Groups(4).Value)
                Next
                cur.Add(el)
                If Not VoidTags.Contains(" " & tag & " ") AndAlso Not m.Groups(3).Value.EndsWith("/") Then cur = el
            End If
        Next
        If pos < html.Length Then cur.Add(New Node With {.Text = WebUtility.HtmlDecode(html.Substring(pos))})
        Do While cur IsNot doc
            cur.Finish = html.Length
            cur = cur.Up
        Loop
        Return doc
    End Function

    Private Sub Add(ByVal child As Node)
        child.Up = Me
        child.Page = Page
        Kids.Add(child)
    End Sub

    ''' <summary>
    ''' Every node below this one, in page order.
    ''' </summary>
    Friend Function Walk() As List(Of Node)
        Dim all As New List(Of Node)
        For Each k In Kids
            all.Add(k)
            all.AddRange(k.Walk())
        Next
        Return all
    End Function

    Friend Function Find(ByVal tag As String) As Items
        Dim found As New Items
        For Each n In Walk()
            If n.Tag = tag.ToUpper Then found.Add(n)
        Next
        Return found
    End Function

    ''' <summary>
    ''' Clicking a submit input submits its form, with its inputs' names and values, into the form's
    ''' target frame or its own; the answer arrives later.
    ''' </summary>
    Friend Sub Click(ByVal el As Node)
        If el.Tag <> "INPUT" OrElse el.GetAttribute("type").ToLower <> "submit" Then Return
        Dim form As Node = el.Up
        Do While form IsNot Nothing AndAlso form.Tag <> "FORM"
            form = form.Up
        Loop
        If form Is Nothing Then Return
        Dim fields As New List(Of String)
        For Each n In form.Walk()
            If n.Tag = "INPUT" AndAlso n.GetAttribute("name") <> "" AndAlso (n.GetAttribute("type").ToLower <> "submit" OrElse n Is el) Then
                fields.Add(Uri.EscapeDataString(n.GetAttribute("name")) & "=" & Uri.EscapeDataString(n.GetAttribute("value")))
            End If
        Next
        Dim query As String = String.Join("&", fields)
        Dim target As Window = If(Win.Browser.FindFrame(form.GetAttribute("target")), Win)
        Dim action As String = New Uri(New Uri(Win.Url), form.GetAttribute("action")).AbsoluteUri
        If form.GetAttribute("method").ToLower = "post" Then
            Win.Browser.Post(Sub() target.Open(action, query))
        Else
            Win.Browser.Post(Sub() target.Open(action.Split("?"c)(0) & "?" & query, Nothing))
        End If
    End Sub

    Public ReadOnly Property TagName As String Implements IElement.TagName, INode.LocalName
        Get
            Return Tag
        End Get
    End Property

    Public Function GetAttribute(ByVal name As String) As String Implements IElement.GetAttribute
        Dim value As String = Nothing
        Return If(Attrs.TryGetValue(name, value), value, "")
    End Function

    Public Sub SetAttribute(ByVal name As String, ByVal value As String) Implements IElement.SetAttribute
        Attrs(name) = value
        If Box IsNot Nothing AndAlso name.ToLower = "value" Then Box.Text = value
    End Sub

    Public Function HasAttribute(ByVal name As String) As Boolean Implements IElement.HasAttribute
        Return Attrs.ContainsKey(name)
    End Function

    ''' <summary>
    ''' The text below the element; on an input, setting it sets the input's value.
    ''' </summary>
    Public Property InnerText As String Implements IElement.InnerText
        Get
            Dim s As String = ""
            For Each n In Walk()
                s &= n.Text
            Next
            Return s
        End Get
        Set(ByVal value As String)
            ' Outside an INPUT the value is dropped in this stub, whereas a browser DOM replaces
            ' the element's children with that text.
            If Tag = "INPUT" Then SetAttribute("value", value)
        End Set
    End Property

    ''' <summary>
    ''' Setting OuterHTML does nothing in this stub, unlike a browser DOM, which replaces the
    ''' element; reading gives the downloaded source from the tag's start to its end, so
    ''' SetAttribute changes never show in it.
    ''' </summary>
    Public Property OuterHTML As String Implements IElement.OuterHTML
        Get
            Return Html.Substring(Start, Finish - Start)
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property Children As IElementCollection Implements IElement.Children
        Get
            Dim found As New Items
            For Each k In Kids
                If k.Text Is Nothing Then found.Add(k)
            Next
            Return found
        End Get
    End Property

    ''' <summary>
    ''' Only exact tag names match here: "*" finds nothing, where a browser DOM returns every
    ''' element.
    ''' </summary>
    Public Function GetElementsByTagName(ByVal name As String) As IElementCollection Implements IElement.GetElementsByTagName, IDocument.GetElementsByTagName
        Return Find(name)
    End Function

    Public Function GetElementById(ByVal id As String) As IElement Implements IDocument.GetElementById
        For Each n In Walk()
            If n.GetAttribute("id") = id Then Return n
        Next
        Return Nothing
    End Function

    Public ReadOnly Property Body As IElement Implements IDocument.Body
        Get
            Dim found As Items = Find("body")
            Return If(found.Count = 0, Nothing, found(0))
        End Get
    End Property

    Public ReadOnly Property Forms As IElementCollection Implements IDocument.Forms
        Get
            Return Find("form")
        End Get
    End Property

    Public ReadOnly Property Window As IWindow Implements IDocument.Window
        Get
            Return Page.Win
        End Get
    End Property

    ''' <summary>
    ''' Mono's HtmlElement.InvokeMember asks the element for its Owner, then runs the script on it
    ''' with no element named: the element that asked last is the one clicked.
    ''' </summary>
    Public ReadOnly Property Owner As IDocument Implements INode.Owner
        Get
            Page.Pending = Me
            Return Page
        End Get
    End Property

    ''' <summary>
    ''' No script runs in this stub: the text only matters if it contains click(), which clicks the
    ''' node that last read Owner, and the answer is always empty, where a browser engine evaluates
    ''' the script and returns its result.
    ''' </summary>
    Public Function InvokeScript(ByVal script As String) As String Implements IDocument.InvokeScript
        If script.Contains("click()") AndAlso Pending IsNot Nothing Then Click(Pending)
        Return ""
    End Function

#Region "Not used on the program's path"
    ''' <summary>
    ''' All these members share one stored string in this stub, so setting InnerHTML leaves the tree
    ''' unchanged and Title or Cookie give whatever any of them last set, not the page's values as a
    ''' browser DOM would.
    ''' </summary>
    Public Property NoText As String Implements IElement.InnerHTML, IElement.OuterText, IElement.Style, INode.Value, IDocument.ActiveLinkColor, IDocument.Background, IDocument.BackColor, IDocument.Charset, IDocument.Cookie, IDocument.ForeColor, IDocument.LinkColor, IDocument.Title, IDocument.VisitedLinkColor
    Public ReadOnly Property NoReadText As String Implements IDocument.Domain, IDocument.Url
    Public ReadOnly Property NoSize As Integer Implements IElement.ClientWidth, IElement.ClientHeight, IElement.ScrollHeight, IElement.ScrollWidth, IElement.OffsetHeight, IElement.OffsetWidth, IElement.OffsetLeft, IElement.OffsetTop
    Public Property NoPlace As Integer Implements IElement.ScrollLeft, IElement.ScrollTop, IElement.TabIndex
    Public Property Disabled As Boolean Implements IElement.Disabled
    Public ReadOnly Property NoElement As IElement Implements IElement.OffsetParent, IDocument.Active, IDocument.DocumentElement
    Public ReadOnly Property NoElements As IElementCollection Implements IElement.All, IDocument.Anchors, IDocument.Applets, IDocument.Images, IDocument.Links
    Public ReadOnly Property NoNode As INode Implements INode.FirstChild, INode.LastChild, INode.Next, INode.Parent, INode.Previous
    Public ReadOnly Property ContentStream As Stream Implements IElement.ContentStream
    Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
    Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
    Public ReadOnly Property Type As NodeType Implements INode.Type
    Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
    Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType
    Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation
    Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets
    Public Event NodeEvent As NodeEventHandler Implements INode.Click, INode.DoubleClick, INode.KeyDown, INode.KeyPress, INode.KeyUp, INode.MouseDown, INode.MouseEnter, INode.MouseLeave, INode.MouseMove, INode.MouseOver, INode.MouseUp, INode.OnFocus, INode.OnBlur
    Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped
    ''' <summary>
    ''' These child edits return Nothing and leave the tree unchanged in this stub, whereas a
    ''' browser DOM inserts, replaces, removes or appends the node and returns a node.
    ''' </summary>
    Public Function NoChild(ByVal newChild As INode, ByVal refChild As INode) As INode Implements INode.InsertBefore, INode.ReplaceChild
        Return Nothing
    End Function
    Public Function NoChild(ByVal child As INode) As INode Implements INode.RemoveChild, INode.AppendChild
        Return Nothing
    End Function
    Public Function NoChild(ByVal child As IElement) As IElement Implements IElement.AppendChild
        Return Nothing
    End Function
    Public Function NoElementAt(ByVal x As Integer, ByVal y As Integer) As IElement Implements IDocument.GetElement
        Return Nothing
    End Function
    Public Function CreateElement(ByVal tagName As String) As IElement Implements IDocument.CreateElement
        Return Nothing
    End Function
    Public Function CreateAttribute(ByVal name As String) As IAttribute Implements IDocument.CreateAttribute
        Return Nothing
    End Function
    Public Sub NoOp() Implements IElement.Blur, IElement.Focus
    End Sub
    Public Sub NoOp(ByVal text As String) Implements INode.FireEvent, IDocument.Write
    End Sub
    Public Sub NoOp(ByVal alignWithTop As Boolean) Implements IElement.ScrollIntoView
    End Sub
    Public Sub NoHandler(ByVal eventName As String, ByVal handler As EventHandler) Implements INode.AttachEventHandler, INode.DetachEventHandler
    End Sub
    Public Sub NoHandler(ByVal eventName As String, ByVal handler As [Delegate]) Implements INode.AttachEventHandler, INode.DetachEventHandler
    End Sub
    Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements INode.Equals
        Return MyBase.Equals(obj)
    End Function
    Public Overrides Function GetHashCode() As Integer Implements INode.GetHashCode, IElement.GetHashCode, IDocument.GetHashCode
        Return MyBase.GetHashCode()
    End Function
#End Region

End Class

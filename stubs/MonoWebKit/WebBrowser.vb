' STAND-IN for a browser engine, not a browser. Mono's WebBrowser control loads this assembly
' (mono-webkit) when MONO_BROWSER_ENGINE=webkit and it is on MONO_PATH. It fetches pages with WebClient
' (which honours http_proxy), keeps a plain DOM of them, loads frames, submits forms, and shows each
' frame's text, text inputs and submit buttons as plain WinForms controls. No styling, no scripts.
' Members that Mono never calls on the program's path do nothing.
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text

''' <summary>
''' The class Mono creates. Visual Basic cannot declare IWebBrowser's CreateNewWindow event (its
''' delegate returns a value), so Mono gets a proxy that casts to IWebBrowser and hands each call to
''' Engine.
''' </summary>
<EngineProxy>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

<AttributeUsage(AttributeTargets.Class)>
Public Class EngineProxyAttribute
    Inherits ProxyAttribute

    Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
        Return CType(New EngineProxy(serverType).GetTransparentProxy(), MarshalByRefObject)
    End Function
End Class

Public Class EngineProxy
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly Target As New Engine

    Public Sub New(ByVal serverType As Type)
        MyBase.New(serverType)
    End Sub

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return fromType.IsAssignableFrom(GetType(IWebBrowser))
    End Function

    ''' <summary>
    ''' Calls Engine's member of the same name and parameters; one it lacks answers the default value.
    ''' </summary>
    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        Dim ctor As IConstructionCallMessage = TryCast(msg, IConstructionCallMessage)
        If ctor IsNot Nothing Then Return EnterpriseServicesHelper.CreateConstructionReturnMessage(ctor, CType(GetTransparentProxy(), MarshalByRefObject))
        Dim c As IMethodCallMessage = CType(msg, IMethodCallMessage)
        Dim m As MethodInfo = GetType(Engine).GetMethod(c.MethodName, CType(c.MethodSignature, Type()))
        Dim returnType As Type = CType(c.MethodBase, MethodInfo).ReturnType
        Try
            Dim result As Object = Nothing
            If m IsNot Nothing Then
                result = m.Invoke(Target, c.Args)
            ElseIf returnType.IsValueType AndAlso returnType IsNot GetType(Void) Then
                result = Activator.CreateInstance(returnType)
            End If
            Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
        Catch ex As TargetInvocationException
            Return New ReturnMessage(ex.InnerException, c)
        End Try
    End Function
End Class

''' <summary>
''' The engine behind the proxy: IWebBrowser's members that Mono uses, under their own names.
''' </summary>
Public Class Engine
    Implements INavigation

    Private Host As Control
    Friend ReadOnly TopWindow As Window

    Public Event LoadStarted As LoadStartedEventHandler
    Public Event LoadCommited As LoadCommitedEventHandler
    Public Event LoadFinished As LoadFinishedEventHandler

    Public Sub New()
        TopWindow = New Window(Me, "", Nothing)
    End Sub

    ''' <summary>
    ''' Called while Mono's control is made: the pages are shown inside that control.
    ''' </summary>
    Public Function Load(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer) As Boolean
        Host = Control.FromHandle(handle)
        ' At the program's end the forms left would be finalized after the calls through the proxy stop
        ' working: they are disposed before.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Host.FindForm() IsNot Nothing Then Host.FindForm().Dispose()
        Return True
    End Function

    Public ReadOnly Property Window As IWindow
        Get
            Return TopWindow
        End Get
    End Property

    Public ReadOnly Property Document As IDocument
        Get
            Return TopWindow.Doc
        End Get
    End Property

    Public ReadOnly Property Navigation As INavigation
        Get
            Return Me
        End Get
    End Property

    Public Sub Go(ByVal url As String) Implements INavigation.Go
        RaiseEvent LoadStarted(Me, New LoadStartedEventArgs(url, ""))
        Post(Sub() TopWindow.Open(url))
    End Sub

    ''' <summary>
    ''' Mono calls this on every Refresh of the control: the page stays as it is and is reported loaded
    ''' again.
    ''' </summary>
    Public Sub Reload(ByVal opt As ReloadOption) Implements INavigation.Reload
        If TopWindow.Doc IsNot Nothing Then RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(TopWindow.Url))
    End Sub

    ''' <summary>
    ''' Runs a page load later on the UI thread, as a browser's network answer arrives.
    ''' </summary>
    Friend Sub Post(ByVal work As Action)
        Host.BeginInvoke(work)
    End Sub

    ''' <summary>
    ''' A window has its page (and frames). A frame shows itself in its own panel; the top page lays
    ''' out its frames' panels and is then complete.
    ''' </summary>
    Friend Sub Loaded(ByVal win As Window)
        If win IsNot TopWindow Then Return
        Host.SuspendLayout()
        Host.Controls.Clear()
        Dim views As New List(Of Window)
        For Each f As Window In TopWindow.Frames
            views.Add(f)
        Next
        If views.Count = 0 Then views.Add(TopWindow)
        ' Docking takes the last added first: the last frame fills what the others leave.
        For i = views.Count - 1 To 0 Step -1
            views(i).View.Dock = If(i = views.Count - 1, DockStyle.Fill, DockStyle.Left)
            Host.Controls.Add(views(i).View)
        Next
        Host.ResumeLayout()
        RaiseEvent LoadCommited(Me, New LoadCommitedEventArgs(win.Url))
        RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(win.Url))
    End Sub

    Friend Function FindFrame(ByVal name As String) As Window
        For Each f As Window In TopWindow.Frames
            If f.Name = name Then Return f
        Next
        Return Nothing
    End Function

#Region "Not used on the program's path"
    Public ReadOnly Property NoHistory As Boolean Implements INavigation.CanGoBack, INavigation.CanGoForward
    Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount
    Public Sub Nop() Implements INavigation.Home, INavigation.Reload, INavigation.Stop
    End Sub
    Public Function Back() As Boolean Implements INavigation.Back, INavigation.Forward
        Return False
    End Function
    Public Sub Go(ByVal index As Integer) Implements INavigation.Go
    End Sub
    Public Sub Go(ByVal index As Integer, ByVal relative As Boolean) Implements INavigation.Go
    End Sub
    Public Sub Go(ByVal url As String, ByVal flags As LoadFlags) Implements INavigation.Go
        Go(url)
    End Sub
#End Region

End Class

''' <summary>
''' A browser window or frame: its page, its child frames and the panel that shows it.
''' </summary>
Public Class Window
    Implements IWindow

    Friend ReadOnly Browser As Engine
    Friend Url As String
    Friend Doc As Node
    Friend ReadOnly View As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .Width = 240, .BorderStyle = BorderStyle.FixedSingle}

    Friend Sub New(ByVal browser As Engine, ByVal name As String, ByVal parent As Window)
        Me.Browser = browser
        Me.Name = name
        Me.Parent = parent
    End Sub

    Public Property Name As String Implements IWindow.Name
    Public ReadOnly Property Parent As IWindow Implements IWindow.Parent
    Public ReadOnly Property Frames As IWindowCollection = New Items Implements IWindow.Frames

    Public ReadOnly Property Document As IDocument Implements IWindow.Document
        Get
            Return Doc
        End Get
    End Property

    Public ReadOnly Property Top As IWindow Implements IWindow.Top
        Get
            Return Browser.TopWindow
        End Get
    End Property

    Public Sub Open(ByVal url As String) Implements IWindow.Open
        Open(url, Nothing)
    End Sub

    ''' <summary>
    ''' Fetches the page (POSTs postData when it is given), loads its frames, and shows it.
    ''' </summary>
    Friend Sub Open(ByVal url As String, ByVal postData As String)
        Dim html As String
        Using wc As New WebClient With {.Encoding = Encoding.UTF8}
            If postData Is Nothing Then
                html = wc.DownloadString(url)
            Else
                wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                html = wc.UploadString(url, postData)
            End If
        End Using
        Me.Url = url
        Doc = Node.Parse(html, Me)
        Frames.Clear()
        For Each f As Node In Doc.Find("frame")
            Dim frame As New Window(Browser, f.GetAttribute("name"), Me)
            frame.Open(New Uri(New Uri(url), f.GetAttribute("src")).AbsoluteUri, Nothing)
            Frames.Add(frame)
        Next
        Render()
        Browser.Loaded(Me)
    End Sub

    ''' <summary>
    ''' Shows the page's text as labels, its text inputs as text boxes and its submit inputs as buttons.
    ''' </summary>
    Private Sub Render()
        View.SuspendLayout()
        View.Controls.Clear()
        For Each n As Node In Doc.Walk()
            If n.Text IsNot Nothing Then
                If n.Text.Trim <> "" AndAlso n.Up.Tag <> "TITLE" Then View.Controls.Add(New Label With {.Text = n.Text.Trim, .AutoSize = True})
            ElseIf n.TagName = "INPUT" AndAlso n.GetAttribute("type").ToLower = "submit" Then
                Dim el As Node = n
                Dim btn As New Button With {.Text = n.GetAttribute("value"), .AutoSize = True}
                AddHandler btn.Click, Sub() Doc.Click(el)
                View.Controls.Add(btn)
            ElseIf n.TagName = "INPUT" AndAlso n.GetAttribute("type").ToLower <> "hidden" Then
                Dim el As Node = n
                n.Box = New TextBox With {.Text = n.GetAttribute("value"), .Width = 200}
                AddHandler n.Box.TextChanged, Sub() el.Attrs("value") = el.Box.Text
                View.Controls.Add(n.Box)
            End If
        Next
        View.ResumeLayout()
    End Sub

#Region "Not used on the program's path"
    Public ReadOnly Property StatusText As String Implements IWindow.StatusText
    Public ReadOnly Property History As IHistory Implements IWindow.History
    Public Event WindowEvent As EventHandler Implements IWindow.Load, IWindow.Unload, IWindow.OnFocus, IWindow.OnBlur, IWindow.Error, IWindow.Scroll
    Public Sub AttachEventHandler(ByVal eventName As String, ByVal handler As EventHandler) Implements IWindow.AttachEventHandler, IWindow.DetachEventHandler
    End Sub
    Public Sub Focus() Implements IWindow.Focus
    End Sub
    Public Sub ScrollTo(ByVal x As Integer, ByVal y As Integer) Implements IWindow.ScrollTo
    End Sub
    Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements IWindow.Equals
        Return MyBase.Equals(obj)
    End Function
    Public Overrides Function GetHashCode() As Integer Implements IWindow.GetHashCode
        Return MyBase.GetHashCode()
    End Function
#End Region

End Class

''' <summary>
''' The collections that Mono reads: frames, forms and child elements. Mono enumerates them.
''' </summary>
Public Class Items
    Inherits ArrayList
    Implements IElementCollection, IWindowCollection

    Public Property Element(ByVal index As Integer) As IElement Implements IElementCollection.Item
        Get
            Return Me(index)
        End Get
        Set(ByVal value As IElement)
            Me(index) = value
        End Set
    End Property

    Public Property Node(ByVal index As Integer) As INode Implements INodeList.Item
        Get
            Return Me(index)
        End Get
        Set(ByVal value As INode)
            Me(index) = value
        End Set
    End Property

    Public Property Window(ByVal index As Integer) As IWindow Implements IWindowCollection.Item
        Get
            Return Me(index)
        End Get
        Set(ByVal value As IWindow)
            Me(index) = value
        End Set
    End Property

    Public Overrides Function GetHashCode() As Integer Implements IElementCollection.GetHashCode, INodeList.GetHashCode
        Return MyBase.GetHashCode()
    End Function
End Class

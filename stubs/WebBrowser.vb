' Stand-in for the page engine that Mono's WebBrowser control has no library for on Debian (no
' libgluezilla). Mono's WinForms loads the assembly "mono-webkit" and creates
' Mono.WebKit.WebBrowser when MONO_BROWSER_ENGINE=webkit. It draws nothing: AngleSharp loads the
' page (AngleSharp.Io for file: URLs) and runs its script (AngleSharp.Js). In place of clicks and
' typing it reads page script from standard input, a line at a time, runs each line in the page on
' the UI thread and prints what the line returned.
'
' Visual Basic cannot declare IWebBrowser.CreateNewWindow (an event whose delegate returns a value),
' so the Mono.WebBrowser interfaces are served by transparent proxies (Forwarder): a call goes to the
' member of the same name on the object behind the proxy, or does nothing when it has none.
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Threading
Imports System.Threading.Tasks
Imports AngleSharp
Imports AngleSharp.Html.Dom
Imports AngleSharp.Io
Imports AngleSharp.Js
Imports AngleSharp.Scripting

''' <summary>
''' What Mono creates; EngineAttribute hands it a proxy to a Browser instead.
''' </summary>
<Engine>
Public Class WebBrowser
	Inherits ContextBoundObject
End Class

<AttributeUsage(AttributeTargets.Class)>
Public Class EngineAttribute
	Inherits ProxyAttribute

	Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
		Return New Forwarder(serverType, New Browser()).GetTransparentProxy()
	End Function
End Class

Public Class Forwarder
	Inherits RealProxy
	Implements IRemotingTypeInfo

	Private ReadOnly target As Object

	Sub New(type As Type, target As Object)
		MyBase.New(type)
		Me.target = target
	End Sub

	Shared Function Wrap(type As Type, target As Object) As Object
		Return New Forwarder(type, target).GetTransparentProxy()
	End Function

	Public Overrides Function Invoke(msg As IMessage) As IMessage
		If TypeOf msg Is IConstructionCallMessage Then
			Return EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
		End If

		Dim c As IMethodCallMessage = msg
		Dim called As MethodInfo = c.MethodBase
		Dim types() As Type = Array.ConvertAll(called.GetParameters(), Function(p) p.ParameterType)
		Dim m As MethodInfo = target.GetType().GetMethod(c.MethodName, types)
		Dim result As Object = Nothing

		Try
			If m IsNot Nothing Then
				result = m.Invoke(target, c.Args)
			ElseIf called.ReturnType.IsValueType AndAlso called.ReturnType IsNot GetType(Void) Then
				result = Activator.CreateInstance(called.ReturnType)
			End If
		Catch e As TargetInvocationException
			' Only a serializable exception passes the proxy.
			Return New ReturnMessage(New System.Exception(e.InnerException.Message), c)
		End Try

		Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
	End Function

	Function CanCastTo(type As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
		Return type.IsAssignableFrom(GetProxiedType()) OrElse type Is GetType(IWebBrowser)
	End Function

	Property TypeName As String Implements IRemotingTypeInfo.TypeName
End Class

''' <summary>
''' The engine behind the IWebBrowser and INavigation proxies.
''' </summary>
Public Class Browser
	Public Event LoadFinished As LoadFinishedEventHandler

	' The browser that standard input talks to: the one loaded last.
	Private Shared current As Browser
	Private Shared ReadOnly onNavigating As MethodInfo = GetType(System.Windows.Forms.WebBrowser).GetMethod("OnNavigating", BindingFlags.Instance Or BindingFlags.NonPublic)

	Private owner As System.Windows.Forms.WebBrowser
	Private context As IBrowsingContext
	Private page As Page
	Private address As String

	Function Load(handle As IntPtr, width As Integer, height As Integer) As Boolean
		owner = Control.FromHandle(handle)
		context = BrowsingContext.[New](Configuration.Default.WithRequesters().WithDefaultLoader(New LoaderOptions With {.IsResourceLoadingEnabled = True}).WithJs())

		If current Is Nothing Then
			Dim reader As New Thread(AddressOf ReadConsole)
			reader.IsBackground = True
			reader.Start()
		End If
		current = Me
		Return True
	End Function

	ReadOnly Property Navigation As INavigation
		Get
			Return Forwarder.Wrap(GetType(INavigation), Me)
		End Get
	End Property

	ReadOnly Property Document As IDocument
		Get
			Return page.Document
		End Get
	End Property

	ReadOnly Property Window As IWindow
		Get
			Return Forwarder.Wrap(GetType(IWindow), page)
		End Get
	End Property

	''' <summary>
	''' Loads the page (web.Navigate hands a plain path) and reports it loaded once the caller has
	''' returned, as a browser does.
	''' </summary>
	Sub Go(url As String)
		address = New Uri(url).AbsoluteUri
		Dim document As AngleSharp.Dom.IDocument = Task.Run(Function() context.OpenAsync(address)).Result

		' IE's window.navigate(url), through which the page calls the program.
		context.GetService(Of JsScriptingService)().GetOrCreateJint(document).SetValue("navigate", New Action(Of String)(AddressOf Navigate))
		page = New Page(document)

		owner.BeginInvoke(New MethodInvoker(Sub() RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(address))))
	End Sub

	''' <summary>
	''' Raises Navigating on the UI thread. Mono's own route (LoadStarted) would first make
	''' web.Document Nothing, which the handler reads.
	''' </summary>
	Sub Navigate(url As String)
		owner.BeginInvoke(New MethodInvoker(Sub() Navigating(url)))
	End Sub

	Private Sub Navigating(url As String)
		' BeginInvoke would drop an exception of the handler without a word.
		Try
			onNavigating.Invoke(owner, {New WebBrowserNavigatingEventArgs(New Uri(url), "")})
		Catch e As TargetInvocationException
			Console.Error.WriteLine(e.InnerException)
		End Try
	End Sub

	''' <summary>
	''' Mono's WebBrowser asks for this (Refresh) whenever its form is disabled or enabled again, as
	''' around every modal dialog, and takes the document away until the page is reported loaded. The
	''' page has not expired, so it is kept and reported loaded at once: the code after the dialog
	''' finds web.Document again.
	''' </summary>
	Sub Reload(options As ReloadOption)
		RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(address))
	End Sub

	Private Shared Sub ReadConsole()
		Dim line As String = Console.ReadLine()

		Do While line IsNot Nothing
			Try
				Dim browser As Browser = current
				Console.WriteLine(browser.owner.Invoke(New Func(Of String, String)(AddressOf browser.page.InvokeScript), line))
			Catch e As System.Exception
				Console.WriteLine("error: " & e.GetBaseException().Message)
			End Try
			line = Console.ReadLine()
		Loop
	End Sub
End Class

''' <summary>
''' Behind the IDocument, IWindow and IElement proxies: a document of the page, or an element.
''' </summary>
Public Class Page
	Private ReadOnly node As AngleSharp.Dom.INode

	Sub New(node As AngleSharp.Dom.INode)
		Me.node = node
	End Sub

	ReadOnly Property Document As IDocument
		Get
			Return Forwarder.Wrap(GetType(IDocument), Me)
		End Get
	End Property

	Function InvokeScript(script As String) As String
		' Mono's HtmlDocument.InvokeScript hands the call as eval ('name("a","b")'); a single quote in
		' an argument would end that string early, so the call inside is run as it is.
		If script.StartsWith("eval ('") AndAlso script.EndsWith("');") Then script = script.Substring(7, script.Length - 10)
		' A line break in an argument (a mail server's reply ends with one) would end its string literal.
		script = script.Replace(vbCr, "\r").Replace(vbLf, "\n")
		Dim result As Object = DirectCast(node, AngleSharp.Dom.IDocument).ExecuteScript(script)
		Return If(result Is Nothing, Nothing, result.ToString())
	End Function

	ReadOnly Property Images As IElementCollection
		Get
			Dim list As New ArrayList()
			For Each image In DirectCast(node, AngleSharp.Dom.IDocument).Images
				list.Add(Forwarder.Wrap(GetType(IElement), New Page(image)))
			Next
			Return Forwarder.Wrap(GetType(IElementCollection), list)
		End Get
	End Property

	ReadOnly Property Frames As IWindowCollection
		Get
			Dim list As New ArrayList()
			For Each frame As IHtmlInlineFrameElement In DirectCast(node, AngleSharp.Dom.IDocument).GetElementsByTagName("iframe")
				list.Add(Forwarder.Wrap(GetType(IWindow), New Page(frame.ContentDocument)))
			Next
			Return Forwarder.Wrap(GetType(IWindowCollection), list)
		End Get
	End Property

	Function GetAttribute(name As String) As String
		Return DirectCast(node, AngleSharp.Dom.IElement).GetAttribute(name)
	End Function
End Class

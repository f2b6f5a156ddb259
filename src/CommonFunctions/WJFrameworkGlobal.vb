Imports System
Imports System.Web

Namespace CommonFunctions

''' <summary>
''' Serves any path containing /CALDAV in any letter case by handing the whole context to CalDAV,
''' and writes nothing for other paths.
''' </summary>
Public Class WJHttpHandler
	Implements System.Web.IHttpHandler

	Private u As New Utilities()

	Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
		Get
			' False makes ASP.NET create a new handler for each request, so the Utilities field is
			' not shared between requests.
			Return False
		End Get
	End Property

	Public Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
		Dim request As HttpRequest

		If context Is Nothing Then Exit Sub
		If context.Request Is Nothing Then Exit Sub

		request = context.Request

		' The match can fall anywhere in the path, so /app/CalDav/home matches just as /caldav
		' does.
		If u.OverrideBlank(request.Path).ToUpper.IndexOf("/CALDAV") >= 0 Then
			Dim c As New GALTEVIO.Framework.Sync.CalDAV()
			c.processRequest(context)
		End If

	End Sub
End Class

Public Class WJRequestModule
	Implements System.Web.IHttpModule

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub Dispose() Implements System.Web.IHttpModule.Dispose
		' Nothing to do to dispose
	End Sub

	Public Sub Init(ByVal context As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
		' Runs beginRequestHandler at the start of every request, before a handler is chosen.
		AddHandler context.BeginRequest, AddressOf Me.beginRequestHandler
	End Sub

	Private Sub beginRequestHandler(ByVal sender As Object, ByVal e As EventArgs)

		Dim oApp As HttpApplication = sender
		Dim context As HttpContext = oApp.Context
		Dim request As HttpRequest
		Dim u As New Utilities()

		If context Is Nothing Then Exit Sub
		If context.Request Is Nothing Then Exit Sub

		request = context.Request

		' POST requests go on through the rest of the pipeline, and other methods on CalDAV paths
		' are served here at BeginRequest.
		If request.RequestType = "POST" Then Exit Sub

		If u.OverrideBlank(request.Path).ToUpper.IndexOf("/CALDAV") >= 0 Then
			Dim c As New GALTEVIO.Framework.Sync.CalDAV()
			c.processRequest(context)
		End If


	End Sub

End Class

End Namespace

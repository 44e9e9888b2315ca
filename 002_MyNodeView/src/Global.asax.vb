Option Explicit On
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Brackets are needed because Global is a Visual Basic keyword.
''' </summary>
Public Class [Global]
	Inherits System.Web.HttpApplication
#Region " Component Designer Generated Code "

	Public Sub New()
		MyBase.New()

		InitializeComponent()

	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub

#End Region

	''' <summary>
	''' ASP.NET binds these Application_ and Session_ handlers by their names, so renaming one stops
	''' it from being called.
	''' </summary>
	Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the application is started
	End Sub

	Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the session is started
	End Sub

	Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Fires at the beginning of each request
	End Sub

	Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Fires upon attempting to authenticate the use
	End Sub

	Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when an error occurs
	End Sub

	''' <summary>
	''' This fires only when session state is kept in process.
	''' </summary>
	Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the session ends
	End Sub

	Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the application ends
	End Sub

End Class

Public Class [Global]
	Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

	Public Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

	End Sub

	'Required by the Web Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Web Form Designer
	'It can be modified using the Web Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
	End Sub

#End Region

	''' <summary>
	''' ASP.NET finds these handlers by name, so renaming one silently stops it being called.
	''' </summary>
	Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	''' <summary>
	''' ASP.NET raises this only when session state is kept in process; with StateServer or
	''' SQLServer modes it never runs.
	''' </summary>
	Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

End Class

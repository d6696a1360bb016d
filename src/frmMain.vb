Public Class frmMain

	Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
		' Parsing the switches shows the help box when -? is given.
		Dim objCommandLineArgs As New cCommandLineArgs()
		If objCommandLineArgs(cCommandLineArgs.eCommandArg.eRunFullScreen) Then
			Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
			Me.WindowState = FormWindowState.Maximized
		End If
	End Sub

End Class

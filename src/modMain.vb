' Starts the app: sets up unhandled-exception handling, then runs the main form minimized only
' when cSendMessage reports no open Server window.
Option Strict On
Option Explicit On
Imports EposDatabase
Module modMain

	Public Const WM_COPYDATA As Integer = &H4A

	''' <summary>
	''' Sequential layout keeps the field order that the Win32 WM_COPYDATA message expects when this
	''' structure is marshalled.
	''' </summary>
	<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
	Public Structure COPYDATASTRUCT
		Dim dwData As IntPtr
		Dim cbData As Integer
		Dim lpData As IntPtr
	End Structure

	Public CommandLineArgs() As String = Nothing

	Public Sub Main()
		UnhandledExceptionManager.KillAppOnException = False
		UnhandledExceptionManager.AddHandler(False)
		If New cSendMessage().WindowOpen(cSendMessage.eApplication.Server, 2) = False Then
			Application.Run(New frmMain With {.WindowState = FormWindowState.Minimized})
		End If
	End Sub

End Module

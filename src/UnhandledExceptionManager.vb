Namespace Global.EposDatabase

	''' <summary>
	''' Reports an exception that no code caught in a message box, and ends the program only when
	''' KillAppOnException is True.
	''' </summary>
	Public Class UnhandledExceptionManager

		Public Shared KillAppOnException As Boolean = True

		''' <summary>
		''' A Windows Forms program (bConsoleApp False) also has the exceptions of its UI thread
		''' reported here.
		''' </summary>
		Public Shared Sub [AddHandler](ByVal bConsoleApp As Boolean)
			AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
			If Not bConsoleApp Then
				AddHandler Application.ThreadException, AddressOf ThreadException
			End If
		End Sub

		Private Shared Sub UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
			ReportException(CType(e.ExceptionObject, Exception))
		End Sub

		Private Shared Sub ThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
			ReportException(e.Exception)
		End Sub

		Private Shared Sub ReportException(ByVal objException As Exception)
			MsgBox(objException.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, Application.ProductName)
			If KillAppOnException Then
				Environment.Exit(1)
			End If
		End Sub

	End Class

End Namespace

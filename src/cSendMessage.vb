Namespace Global.EposDatabase

	Public Class cSendMessage

		Public Enum eApplication
			Server
		End Enum

		' Captions of the applications' main windows, in the order of eApplication.
		Private Shared ReadOnly m_arrCaptions As String() = {"Epos Server"}

		''' <summary>
		''' True as soon as a top-level window with the application's caption is found; looks up to
		''' nTries times, half a second apart.
		''' </summary>
		Public Function WindowOpen(ByVal eApp As eApplication, ByVal nTries As Integer) As Boolean
			For nTry As Integer = 1 To nTries
				If nTry > 1 Then
					Threading.Thread.Sleep(500)
				End If
				If NativeMethods.FindWindow(Nothing, m_arrCaptions(eApp)) <> IntPtr.Zero Then
					Return True
				End If
			Next
			Return False
		End Function

	End Class

End Namespace

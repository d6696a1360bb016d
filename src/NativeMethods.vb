Namespace Global.EposDatabase

	Friend NotInheritable Class NativeMethods

		''' <summary>
		''' Passing Nothing as lpClassName matches any class; returns IntPtr.Zero when no top-level
		''' window has that caption.
		''' </summary>
		<Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)>
		Friend Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
		End Function

	End Class

End Namespace

' Stand-in for user32's FindWindow, which this machine doesn't have: compiled instead of
' src/NativeMethods.vb where the OS is not Windows. It looks the window up by its name on the X
' display named by DISPLAY, through libX11.
Namespace Global.EposDatabase

	Friend NotInheritable Class NativeMethods

		Private Const LIBX11 As String = "libX11.so.6"

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XOpenDisplay(ByVal szDisplayName As String) As IntPtr
		End Function

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XCloseDisplay(ByVal hDisplay As IntPtr) As Integer
		End Function

		' Xlib's own handler ends the program on any error. A window that closes during the walk
		' gives BadWindow, and the walk only needs to pass over that window.
		Private Delegate Function XErrorHandler(ByVal hDisplay As IntPtr, ByVal pErrorEvent As IntPtr) As Integer
		Private Shared ReadOnly m_fnIgnoreError As XErrorHandler = Function(hDisplay, pErrorEvent) 0

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XSetErrorHandler(ByVal fnHandler As XErrorHandler) As IntPtr
		End Function

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XSetErrorHandler(ByVal pHandler As IntPtr) As IntPtr
		End Function

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XDefaultRootWindow(ByVal hDisplay As IntPtr) As IntPtr
		End Function

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XQueryTree(ByVal hDisplay As IntPtr, ByVal hWnd As IntPtr, ByRef hRoot As IntPtr, ByRef hParent As IntPtr, ByRef pChildren As IntPtr, ByRef nChildren As UInteger) As Integer
		End Function

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XFetchName(ByVal hDisplay As IntPtr, ByVal hWnd As IntPtr, ByRef pName As IntPtr) As Integer
		End Function

		<Runtime.InteropServices.DllImport(LIBX11)>
		Private Shared Function XFree(ByVal pData As IntPtr) As Integer
		End Function

		''' <summary>
		''' Returns the id of the first window named lpWindowName, or IntPtr.Zero. Class names are
		''' not compared: the callers pass Nothing.
		''' </summary>
		Friend Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
			' Nothing opens the display that DISPLAY names.
			Dim hDisplay As IntPtr = XOpenDisplay(Nothing)
			If hDisplay = IntPtr.Zero Then
				Return IntPtr.Zero
			End If
			Dim pPreviousHandler As IntPtr = XSetErrorHandler(m_fnIgnoreError)
			Try
				Return FindNamedWindow(hDisplay, XDefaultRootWindow(hDisplay), lpWindowName)
			Finally
				XCloseDisplay(hDisplay)
				XSetErrorHandler(pPreviousHandler)
			End Try
		End Function

		Private Shared Function FindNamedWindow(ByVal hDisplay As IntPtr, ByVal hWnd As IntPtr, ByVal szName As String) As IntPtr
			Dim pName As IntPtr = IntPtr.Zero
			If XFetchName(hDisplay, hWnd, pName) <> 0 AndAlso pName <> IntPtr.Zero Then
				Dim szWindowName As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(pName)
				XFree(pName)
				If szWindowName = szName Then
					Return hWnd
				End If
			End If

			Dim hRoot, hParent, pChildren As IntPtr
			Dim nChildren As UInteger
			Dim hFound As IntPtr = IntPtr.Zero
			If XQueryTree(hDisplay, hWnd, hRoot, hParent, pChildren, nChildren) <> 0 AndAlso pChildren <> IntPtr.Zero Then
				For iIndex As Integer = 0 To CInt(nChildren) - 1
					hFound = FindNamedWindow(hDisplay, Runtime.InteropServices.Marshal.ReadIntPtr(pChildren, iIndex * IntPtr.Size), szName)
					If hFound <> IntPtr.Zero Then
						Exit For
					End If
				Next
				XFree(pChildren)
			End If
			Return hFound
		End Function

	End Class

End Namespace

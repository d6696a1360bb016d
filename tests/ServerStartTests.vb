''' <summary>
''' Starts the built EposServer.exe under Mono on the display that DISPLAY names, as the user
''' starts it, and looks at its windows with xwininfo.
''' </summary>
Public Class ServerStartTests

	Private Shared ReadOnly m_szExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EposServer.exe")

	Private Shared Function StartServer(ByVal szArgs As String) As Process
		Return Process.Start(New ProcessStartInfo("mono", """" & m_szExe & """ " & szArgs) With {.UseShellExecute = False})
	End Function

	' The size of the window that xwininfo finds with szWindow ("-root", or "-name ..."), or
	' Size.Empty when there is none.
	Private Shared Function WindowSize(ByVal szWindow As String) As Drawing.Size
		Dim objInfo As Process = Process.Start(New ProcessStartInfo("xwininfo", szWindow) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
		Dim szOutput As String = objInfo.StandardOutput.ReadToEnd()
		objInfo.WaitForExit()
		Dim objWidth = Text.RegularExpressions.Regex.Match(szOutput, "Width: (\d+)")
		Dim objHeight = Text.RegularExpressions.Regex.Match(szOutput, "Height: (\d+)")
		If objInfo.ExitCode <> 0 OrElse Not objWidth.Success Then
			Return Drawing.Size.Empty
		End If
		Return New Drawing.Size(CInt(objWidth.Groups(1).Value), CInt(objHeight.Groups(1).Value))
	End Function

	Private Shared Function WaitFor(ByVal fnCondition As Func(Of Boolean)) As Boolean
		Dim dTimeout As DateTime = DateTime.Now.AddSeconds(20)
		While Not fnCondition()
			If DateTime.Now > dTimeout Then
				Return False
			End If
			Threading.Thread.Sleep(250)
		End While
		Return True
	End Function

	Private Shared Sub Kill(ByVal objProcess As Process)
		If Not objProcess.HasExited Then
			objProcess.Kill()
		End If
		objProcess.WaitForExit()
	End Sub

	' Also the test of a plain start: the first server opens its window and keeps running.
	<Fact>
	Public Sub SecondStartExitsAtOnceWhileTheFirstRuns()
		Dim objFirst As Process = StartServer(String.Empty)
		Try
			Assert.True(WaitFor(Function() Not WindowSize("-name ""Epos Server""").IsEmpty), "no Epos Server window")
			Dim objSecond As Process = StartServer(String.Empty)
			Try
				Assert.True(objSecond.WaitForExit(10000), "the second start did not exit")
				Assert.Equal(0, objSecond.ExitCode)
			Finally
				Kill(objSecond)
			End Try
			Assert.False(objFirst.HasExited)
		Finally
			Kill(objFirst)
		End Try
	End Sub

	<Fact>
	Public Sub FullScreenSwitchFillsTheScreen()
		Dim objServer As Process = StartServer("-FULLSCREEN")
		Try
			Dim objScreen As Drawing.Size = WindowSize("-root")
			Assert.True(WaitFor(Function() WindowSize("-name ""Epos Server""") = objScreen), "the window is not the size of the screen")
		Finally
			Kill(objServer)
		End Try
	End Sub

	<Fact>
	Public Sub HelpSwitchShowsTheCommandArgsBox()
		Dim objServer As Process = StartServer("-?")
		Try
			Assert.True(WaitFor(Function() Not WindowSize("-name ""Command Args""").IsEmpty), "no Command Args box")
		Finally
			Kill(objServer)
		End Try
	End Sub

End Class

Public Class UnhandledExceptionManagerTests

	<Fact>
	Public Sub ExceptionOnTheUIThreadIsReportedAndTheLoopGoesOn()
		Dim bReported As Boolean = False
		Dim bLoopWentOn As Boolean = False
		Dim objThread As New Threading.Thread(
			Sub()
				EposDatabase.UnhandledExceptionManager.KillAppOnException = False
				EposDatabase.UnhandledExceptionManager.AddHandler(False)
				Dim objForm As New Form()
				Dim bThrown As Boolean = False
				Dim objWatch As New Timer() With {.Interval = 200}
				' Mono hands an exception to Application.ThreadException when it leaves a handler
				' of a window message, such as the form's first paint.
				AddHandler objForm.Paint,
					Sub()
						If Not bThrown Then
							bThrown = True
							Throw New InvalidOperationException("thrown on the UI thread")
						End If
					End Sub
				' Closes the report's message box, then, once the loop has run on, the form.
				AddHandler objWatch.Tick,
					Sub()
						For Each objOpen As Form In Application.OpenForms
							If objOpen IsNot objForm Then
								bReported = True
								objOpen.Close()
								Return
							End If
						Next
						If bReported Then
							bLoopWentOn = True
							objForm.Close()
						End If
					End Sub
				objWatch.Start()
				Application.Run(objForm)
			End Sub)
		objThread.SetApartmentState(Threading.ApartmentState.STA)
		' A loop that never ends doesn't keep the test host alive.
		objThread.IsBackground = True
		objThread.Start()
		Assert.True(objThread.Join(30000), "the message loop did not end")
		Assert.True(bReported)
		Assert.True(bLoopWentOn)
	End Sub

End Class

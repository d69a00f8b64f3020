''' <summary>
''' On load, walks a tester through one License object step by step, using message boxes to prompt
''' and to report results. It first checks the largest license and optionally shows the splash and
''' about screens. It then re-checks the IIDMSD1 license until the user answers No. Next it sets
''' IsWindowless to True and repeats the dialog calls and the check loop, expecting no dialogs to
''' appear. Finally it closes the form.
''' </summary>
Friend Class CaseStudy

	Private Sub CaseStudy_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		' Used to step through the license tests.
		Dim objLicense As New License()
		' Starting with IsWindowless False lets the splash and about calls in the first phase show
		' their dialogs; it is switched to True only later.
		objLicense.IsWindowless = False

		objLicense.CheckLargestLicense("Data Management System", "IIDMSD", False, -1, -1, -1, 0)

		If MsgBox("Display Splash Screen?", MsgBoxStyle.YesNo, "Question") = MsgBoxResult.Yes Then
			objLicense.LoadSplashScreen(Me.Handle.ToInt32())
			MsgBox("Splash Screen should be displayed now." & vbCrLf & "Press OK to continue...", MsgBoxStyle.OkOnly, "Prompt")
			objLicense.UnloadSplashScreen()
		End If

		If MsgBox("Display About Screen?", MsgBoxStyle.YesNo, "Question") = MsgBoxResult.Yes Then
			objLicense.About(Me.Handle.ToInt32())
			MsgBox("About Screen should have been displayed." & vbCrLf & "Press OK to continue...", MsgBoxStyle.OkOnly, "Prompt")
		End If

		MsgBox("We will now test the IIDMSD1 license." & vbCrLf & "Click OK to continue...")

		Dim intReturn As MsgBoxResult
		' Seeding with Cancel, or any value but No, makes the loop test pass, so the license is
		' checked at least once; the loop ends only when the user answers No to the re-test
		' prompt.
		intReturn = MsgBoxResult.Cancel
		Do While Not (intReturn = MsgBoxResult.No)
			If objLicense.CheckLicense("Data Management System", "IIDMSD1", False, 2012, 5, 0) Then
				intReturn = MsgBox("LICENSE IS VALID!" & vbCrLf & vbCrLf & "Would you like to re-test the license?", MsgBoxStyle.YesNo, "Question")
			Else
				intReturn = MsgBox("LICENSE IS NOT VALID!" & vbCrLf & vbCrLf & "Would you like to re-test the license?", MsgBoxStyle.YesNo, "Question")
			End If
		Loop

		MsgBox("We will test the licensing system when" & vbCrLf & "IsWindowless is set to True." & vbCrLf & vbCrLf & "No dialogs should be displayed!")
		' From here every License call on this object runs with IsWindowless True, and the user
		' must confirm that no dialog appeared.
		objLicense.IsWindowless = True

		objLicense.LoadSplashScreen(Me.Handle.ToInt32())
		objLicense.About(Me.Handle.ToInt32())
		MsgBox("We tried to display the dialogs." & vbCrLf & "Nothing should have displayed.")

		MsgBox("We will now test the license file" & vbCrLf & "in a windowless system." & vbCrLf & vbCrLf & "No dialogs should be displayed!")
		' The reset is needed because intReturn still holds No from the first loop, which would
		' otherwise skip this loop entirely.
		intReturn = MsgBoxResult.Cancel
		Do While Not (intReturn = MsgBoxResult.No)
			If objLicense.CheckLicense("Data Management System", "IIDMSD1", False, 2012, 5, 0) Then
				intReturn = MsgBox("LICENSE IS VALID!" & vbCrLf & vbCrLf & "Would you like to re-test the license?", MsgBoxStyle.YesNo, "Question")
			Else
				intReturn = MsgBox("LICENSE IS NOT VALID!" & vbCrLf & vbCrLf & "Would you like to re-test the license?", MsgBoxStyle.YesNo, "Question")
			End If
		Loop

		MsgBox("This concludes our tests" & vbCrLf & "Click OK to quit")
		' Closing the form from its own Load handler ends the test run.
		Me.Close()

	End Sub
End Class

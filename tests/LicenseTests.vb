Imports Xunit

''' <summary>
''' Runs License as CaseStudy does, against the stand-in licence library, which always refuses.
''' Each test gets its own event log (MONO_EVENTLOG_TYPE), Sessions.ini folder (XDG_CONFIG_HOME)
''' and current folder, where the settings' relative LICENSE folder is looked for.
''' </summary>
Public Class LicenseTests
	Implements IDisposable

	''' <summary>
	''' Each test gets a fresh folder under the temp path, named with a 32-digit GUID with no
	''' hyphens, so event files, Sessions.ini and licence files never carry over between tests.
	''' </summary>
	Private ReadOnly mstrFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "BelviMexLicense.Tests." & Guid.NewGuid().ToString("N"))
	''' <summary>
	''' Captured when the field is set, before the constructor moves the current folder, so Dispose
	''' can put it back.
	''' </summary>
	Private ReadOnly mstrSavedFolder As String = Environment.CurrentDirectory

	Public Sub New()
		IO.Directory.CreateDirectory(mstrFolder)
		' These variables are process-wide and are set before any License or EventLog is made in
		' the test, so the log and the application-data folder both resolve inside mstrFolder.
		Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & IO.Path.Combine(mstrFolder, "events"))
		Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", mstrFolder)
		' Relative paths used by the tests, such as the Licenses folder, resolve here.
		Environment.CurrentDirectory = mstrFolder
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' The folder is left before it is deleted, so the process is no longer sitting in the tree
		' being removed.
		Environment.CurrentDirectory = mstrSavedFolder
		IO.Directory.Delete(mstrFolder, True)
	End Sub

	''' <summary>
	''' Reads the whole Application log each call and keeps entries whose message starts with
	''' MessageStart, sorted by Index so they come back in write order.
	''' </summary>
	Private Shared Function Entries(ByVal MessageStart As String) As List(Of EventLogEntry)
		Return New EventLog("Application").Entries.Cast(Of EventLogEntry)().Where(Function(e) e.Message.StartsWith(MessageStart)).OrderBy(Function(e) e.Index).ToList()
	End Function

	Private ReadOnly Property SessionsFile As String
		Get
			' Sits straight in mstrFolder because XDG_CONFIG_HOME points there, and IniFile.FileOf
			' turns a path whose file part is Sessions into Sessions.ini in that folder.
			Return IO.Path.Combine(mstrFolder, "Sessions.ini")
		End Get
	End Property

	<Fact>
	Public Sub CaseStudyRunsBothWalkthroughsAndClosesItself()
		' Every message box is answered No, which skips the splash and about screens and ends
		' each re-test loop after its first check.
		Dim tmrAnswer As New Windows.Forms.Timer With {.Interval = 200}
		' The tick only runs while a message loop pumps, as inside a modal dialog; OpenForms is
		' copied with ToList because closing a form changes the collection being walked.
		AddHandler tmrAnswer.Tick, Sub()
									   For Each frmOpen As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
										   If frmOpen.Modal Then frmOpen.DialogResult = Windows.Forms.DialogResult.No
									   Next
								   End Sub
		tmrAnswer.Start()
		Dim frmCaseStudy As New CaseStudy()
		frmCaseStudy.Show()
		' The assertions that follow expect the whole run, both walkthroughs and the form's
		' closing, to be over by the time Show returns.
		tmrAnswer.Dispose()

		Assert.True(frmCaseStudy.IsDisposed)
		Assert.Single(Entries("Checking for largest licensed tag count"))
		' The windowed check of IIDMSD1, then the windowless one, which the library refuses.
		Assert.Equal(2, Entries("Checking License Qualities").Count)
		Assert.Contains("Error Code: -1", Entries("License Check Failed").Single().Message)
	End Sub

	<Fact>
	Public Sub NewLicenseLogsTheDefaultsFromBuildInfo()
		Using objLicense As New License()
			Dim strMessage As String = Entries("Default Application Information Retrieved").Single().Message
			Assert.Contains("AppName = " & objLicense.BuildInfo.ProductName.ToUpper(), strMessage)
			Assert.Contains("Major Version = " & objLicense.BuildInfo.FileVersion.Major, strMessage)
			Assert.Contains("Minor Version = " & objLicense.BuildInfo.FileVersion.Minor, strMessage)
		End Using
	End Sub

	<Fact>
	Public Sub PersistToINILoadsTheStoredSessionOrMinusOne()
		Using objLicense As New License()
			' With no Sessions.ini yet, nothing is found and Session reads -1.
			objLicense.PersistToINI("Sessions", "", "")
			Assert.Equal(-1, objLicense.Session)

			' The next call expects the empty section to stand for the upper-cased product name
			' and the empty key for Default, giving 42.
			IO.File.WriteAllText(SessionsFile, "[" & objLicense.BuildInfo.ProductName.ToUpper() & "]" & vbLf & "Default=42" & vbLf)
			objLicense.PersistToINI("Sessions", "", "")
			Assert.Equal(42, objLicense.Session)
		End Using
	End Sub

	<Fact>
	Public Sub ClearLicenseDeletesTheStoredSession()
		Using objLicense As New License()
			' FindKey matches [Lab], skips Other and returns the Desk line, so Session reads 7.
			IO.File.WriteAllText(SessionsFile, "[Lab]" & vbLf & "Other=1" & vbLf & "Desk=7" & vbLf)
			objLicense.PersistToINI("Sessions", "Lab", "Desk")
			Assert.Equal(7, objLicense.Session)

			objLicense.ClearLicense()
			' WriteValue with Nothing removes only the Desk line, leaving the header and Other=1.
			Assert.Equal({"[Lab]", "Other=1"}, IO.File.ReadAllLines(SessionsFile))
			Assert.False(objLicense.IsLicensed)
		End Using
	End Sub

	<Fact>
	Public Sub CheckLicenseIsRefusedInBothModes()
		Using objLicense As New License()
			Dim intEvents As Integer = 0
			AddHandler objLicense.StateChanged, Sub(sender, e) intEvents += 1
			objLicense.IsWindowless = True
			Assert.False(objLicense.CheckLicense("Data Management System", "IIDMSD1", False, 2012, 5, 0))
			Assert.Equal(-1, objLicense.ErrorCode)
			Assert.Equal("License file was not found", objLicense.ErrorDescription)

			' Changing the mode is expected to clear the error left by the windowless refusal: -1
			' becomes 0 and the description empty.
			objLicense.IsWindowless = False
			Assert.Equal(0, objLicense.ErrorCode)
			Assert.Equal("", objLicense.ErrorDescription)
			Assert.False(objLicense.CheckLicense("Data Management System", "IIDMSD1", False, 2012, 5, 0))
			Assert.False(objLicense.IsLicensed)
			' Neither refused check should raise StateChanged.
			Assert.Equal(0, intEvents)
		End Using
	End Sub

	<Fact>
	Public Sub CheckLargestLicenseProbesFromTheLargestNumberDown()
		' Three empty licence files, which the probe is expected to try from IIDMSD1000 down to
		' IIDMSD5.
		IO.Directory.CreateDirectory("Licenses")
		For Each strName As String In {"IIDMSD5.LIC", "IIDMSD250.LIC", "IIDMSD1000.LIC"}
			IO.File.WriteAllText(IO.Path.Combine("Licenses", strName), "")
		Next
		Using objLicense As New License()
			Assert.False(objLicense.CheckLargestLicense("Data Management System", "IIDMSD", False, -1, -1, -1, 0))
			' The windowed retry is expected to leave the object in windowed mode.
			Assert.False(objLicense.IsWindowless)

			' The third line of each initialization message holds the AppName being probed.
			Dim strNames = Entries("License Initialization").Select(Function(e) e.Message.Split({vbNewLine}, StringSplitOptions.None)(2).Trim())
			' Windowless probes from the largest down, then the windowed retry of the largest.
			Assert.Equal({"AppName: IIDMSD1000", "AppName: IIDMSD250", "AppName: IIDMSD5", "AppName: IIDMSD1000"}, strNames)
			Assert.Equal(0, objLicense.LicensedTagCount)
		End Using
	End Sub

	<Fact>
	Public Sub CheckLargestLicenseWithoutLicenceFilesChecksNothing()
		Using objLicense As New License()
			objLicense.IsWindowless = True
			' First without a Licenses folder, then with an empty one; neither call should log a
			' quality check, set an error or change the mode.
			Assert.False(objLicense.CheckLargestLicense("Data Management System", "IIDMSD", False, -1, -1, -1, 0))
			IO.Directory.CreateDirectory("Licenses")
			Assert.False(objLicense.CheckLargestLicense("Data Management System", "IIDMSD", False, -1, -1, -1, 0))

			Assert.Equal(0, objLicense.ErrorCode)
			Assert.True(objLicense.IsWindowless)
			Assert.Empty(Entries("Checking License Qualities"))
		End Using
	End Sub

	<Fact>
	Public Sub WindowlessRefreshAndAuthenticateAreRefused()
		Using objLicense As New License()
			objLicense.IsWindowless = True
			Assert.False(objLicense.RefreshLicense())
			Assert.Equal(-1, objLicense.ErrorCode)
			' One refused refresh is expected to log five matching entries.
			Assert.Equal(5, Entries("License session not refreshed").Count)

			objLicense.Authenticate("x")
			Assert.Equal(EventLogEntryType.Warning, Entries("License not authenticated").Single().EntryType)
		End Using
	End Sub

	<Fact>
	Public Sub DialogsReachTheLibraryWhenWindowed()
		Using objLicense As New License()
			' In windowed mode these calls are expected to reach the library without error, and
			' CompanyName then reads "".
			objLicense.LoadSplashScreen()
			objLicense.UnloadSplashScreen()
			objLicense.About()
			Assert.Equal("", objLicense.CompanyName)
		End Using
	End Sub

End Class

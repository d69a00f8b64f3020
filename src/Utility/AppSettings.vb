Namespace Global.BelviMex.Utility

	''' <summary>
	''' Reads the program's settings from AppSettings.ini beside the executable.
	''' </summary>
	Public Class AppSettings
		Private Const SettingsFile As String = "AppSettings.ini"

		''' <summary>
		''' Returns the value of Key in [Section], or "" where the file, section or key is absent.
		''' </summary>
		Public Function Read(ByVal Section As String, ByVal Key As String) As String
			Dim strFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SettingsFile)
			Return If(Settings.Ini.IniFile.ReadValue(strFile, Section, Key), "")
		End Function
	End Class

End Namespace

Namespace Global.BelviMex.Utility.Settings.Ini

	''' <summary>
	''' Where an INI path is rooted: CurrentUser is the per-user application-data folder.
	''' </summary>
	Public Enum HiveConstants
		CurrentUser
	End Enum

	''' <summary>
	''' Reads and writes Key=Value lines under [Section] headers. Path is "File\Section", and the
	''' file is File.ini in the hive's folder. Section and key names ignore case.
	''' </summary>
	Public Class IniFile

		''' <summary>Returns the stored value, or DefaultValue where the file, section or key is missing.</summary>
		Public Shared Function GetValue(Of T)(ByVal Hive As HiveConstants, ByVal Path As String, ByVal Key As String, ByVal DefaultValue As T) As T
			Dim strValue As String = ReadValue(FileOf(Path), SectionOf(Path), Key)
			If strValue Is Nothing Then Return DefaultValue
			Return CTypeDynamic(Of T)(strValue)
		End Function

		''' <summary>Stores the value, creating the file, section and key where missing.</summary>
		Public Shared Sub SetValue(Of T)(ByVal Hive As HiveConstants, ByVal Path As String, ByVal Key As String, ByVal Value As T)
			WriteValue(FileOf(Path), SectionOf(Path), Key, CStr(CObj(Value)))
		End Sub

		Public Shared Sub DeleteValue(ByVal Hive As HiveConstants, ByVal Path As String, ByVal Key As String)
			WriteValue(FileOf(Path), SectionOf(Path), Key, Nothing)
		End Sub

		''' <summary>Returns the value of Key in [Section] of File, or Nothing where absent.</summary>
		Friend Shared Function ReadValue(ByVal File As String, ByVal Section As String, ByVal Key As String) As String
			If Not IO.File.Exists(File) Then Return Nothing
			Dim lstLines As New List(Of String)(IO.File.ReadAllLines(File))
			Dim i As Integer = FindKey(lstLines, Section, Key, 0)
			If i < 0 Then Return Nothing
			Return lstLines(i).Substring(lstLines(i).IndexOf("=") + 1).Trim()
		End Function

		''' <summary>Sets Key in [Section] of File to Value; Nothing removes the key.</summary>
		Private Shared Sub WriteValue(ByVal File As String, ByVal Section As String, ByVal Key As String, ByVal Value As String)
			Dim lstLines As New List(Of String)
			If IO.File.Exists(File) Then lstLines.AddRange(IO.File.ReadAllLines(File))
			Dim intInsert As Integer
			Dim i As Integer = FindKey(lstLines, Section, Key, intInsert)
			If i >= 0 Then
				lstLines.RemoveAt(i)
				intInsert = i
			ElseIf Value Is Nothing Then
				Return
			ElseIf intInsert < 0 Then
				lstLines.Add("[" & Section & "]")
				intInsert = lstLines.Count
			End If
			If Value IsNot Nothing Then lstLines.Insert(intInsert, Key & "=" & Value)
			IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(File))
			IO.File.WriteAllLines(File, lstLines)
		End Sub

		''' <summary>
		''' Returns the line of Key in [Section], or -1. Insert is the line after the section's
		''' last entry, where a new key goes, or -1 when the section is missing.
		''' </summary>
		Private Shared Function FindKey(ByVal Lines As List(Of String), ByVal Section As String, ByVal Key As String, ByRef Insert As Integer) As Integer
			Dim blnInSection As Boolean = False
			Insert = -1
			For i As Integer = 0 To Lines.Count - 1
				Dim strLine As String = Lines(i).Trim()
				If strLine.StartsWith("[") AndAlso strLine.EndsWith("]") Then
					blnInSection = String.Equals(strLine.Substring(1, strLine.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase)
					If blnInSection Then Insert = i + 1
				ElseIf blnInSection AndAlso strLine.Length > 0 Then
					Insert = i + 1
					Dim p As Integer = strLine.IndexOf("=")
					If p > 0 AndAlso String.Equals(strLine.Substring(0, p).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then Return i
				End If
			Next
			Return -1
		End Function

		Private Shared Function FileOf(ByVal Path As String) As String
			Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Path.Substring(0, Path.LastIndexOf("\")) & ".ini")
		End Function

		Private Shared Function SectionOf(ByVal Path As String) As String
			Return Path.Substring(Path.LastIndexOf("\") + 1)
		End Function

	End Class

End Namespace

Namespace Global.BelviMex.Utility.EventLog.Contract

	''' <summary>
	''' The severity of a logged event; each value is the EventLogEntryType of the same name.
	''' </summary>
	Public Enum EventSeverity
		Information = Diagnostics.EventLogEntryType.Information
		Warning = Diagnostics.EventLogEntryType.Warning
		[Error] = Diagnostics.EventLogEntryType.Error
	End Enum

End Namespace

Namespace Global.BelviMex.Utility.EventLog

	''' <summary>
	''' Writes entries for one source to the Application event log.
	''' </summary>
	Public Class Logger
		Implements IDisposable
		Private ReadOnly moLog As Diagnostics.EventLog

		Public Sub New(ByVal Source As String)
			moLog = New Diagnostics.EventLog("Application", ".", Source)
		End Sub

		Public Sub Write(ByVal Severity As Contract.EventSeverity, ByVal Message As String)
			moLog.WriteEntry(Message, CType(Severity, Diagnostics.EventLogEntryType))
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			moLog.Dispose()
		End Sub
	End Class

End Namespace

''' <summary>
''' Provides license event arguments.
''' </summary>
Public Class LicenseEventArgs
	Inherits EventArgs
	Private mintErrorCode As Integer
	Private mblnIsLicensed As Boolean
	Private mintTagCount As Integer
	Private mdatRefreshTime As Date
	''' <summary>
	''' Friend, so only this assembly can create these arguments; the values are set once here and
	''' exposed only through read-only properties.
	''' </summary>
	Friend Sub New(ByVal ErrorCode As Integer, ByVal IsLicensed As Boolean, ByVal TagCount As Integer, ByVal RefreshTime As Date)
		Me.mintErrorCode = ErrorCode
		Me.mblnIsLicensed = IsLicensed
		Me.mintTagCount = TagCount
		Me.mdatRefreshTime = RefreshTime
	End Sub
	''' <summary>
	''' Returns the error code of the last licensing event.
	''' </summary>
	''' <value>An integer.</value>
	Public ReadOnly Property ErrorCode() As Integer
		Get
			Return Me.mintErrorCode
		End Get
	End Property
	''' <summary>
	''' Returns a value indicating whether or not the license is valid.
	''' </summary>
	''' <value>A value indicating whether or not the license is valid.</value>
	Public ReadOnly Property IsLicensed() As Boolean
		Get
			Return Me.mblnIsLicensed
		End Get
	End Property
	''' <summary>
	''' Returns the total tag count allowed in the license.
	''' </summary>
	''' <value>An integer value.</value>
	Public ReadOnly Property TagCount() As Integer
		Get
			Return Me.mintTagCount
		End Get
	End Property
	''' <summary>
	''' Returns the next scheduled refresh time for the license.
	''' </summary>
	''' <value>A Date value.</value>
	Public ReadOnly Property NextScheduledRefresh() As Date
		Get
			' Backed by the RefreshTime constructor argument, returned unchanged.
			Return Me.mdatRefreshTime
		End Get
	End Property
End Class

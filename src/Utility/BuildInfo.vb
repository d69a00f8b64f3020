Namespace Global.BelviMex.Utility

	''' <summary>
	''' Provides the product name, title and file version that the build writes into the
	''' program's assembly attributes.
	''' </summary>
	Public Class BuildInfo
		Private ReadOnly moAssembly As Reflection.Assembly = GetType(BuildInfo).Assembly

		Public ReadOnly Property ProductName As String
			Get
				Return moAssembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product
			End Get
		End Property

		Public ReadOnly Property ProductTitle As String
			Get
				Return moAssembly.GetCustomAttribute(Of AssemblyTitleAttribute)().Title
			End Get
		End Property

		Public ReadOnly Property FileVersion As Version
			Get
				Return New Version(moAssembly.GetCustomAttribute(Of AssemblyFileVersionAttribute)().Version)
			End Get
		End Property
	End Class

End Namespace

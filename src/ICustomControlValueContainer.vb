''' <summary>
''' Contract for a keyed entity that holds custom control values, naming the database table they
''' belong to and whether they may be edited.
''' </summary>
Public Interface ICustomControlValueContainer
	Inherits Foundation.IDataKey

	ReadOnly Property CustomControlValueDatabaseTable As String

	ReadOnly Property CustomControlValues As CustomControlValueCollection

	Function AreCustomControlValuesReadOnly() As Boolean

End Interface

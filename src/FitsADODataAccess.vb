
''' <summary>
''' Shared types for a database access layer: enums for engine kinds, field data kinds and form
''' states, one module-wide connection, and two interfaces. IConnection.Execute runs SQL and returns
''' an IRecordSetBase, a cursor moved with the Move methods and checked with EOF, whose Item reads
''' current-row fields as strings by position or name.
''' </summary>
Public Enum DBType
	MSSQL = 1
	Access = 2
	Postgres = 3
	SQLite = 4
	Oracle = 5
	''' <summary>
	''' At 0, Unknow is the value an unassigned DBType variable holds.
	''' </summary>
	Unknow = 0
End Enum

Module FitsDB
	''' <summary>
	''' Module-wide connection; it is Nothing until a caller assigns it.
	''' </summary>
	Public goFC As FitsConnection
End Module

Public Enum FitsDataType
	[Text] = 0
	Numeric = 1
	[DateTime] = 2
	''' <summary>
	''' Unknown is 3 rather than 0, so an unassigned FitsDataType reads as Text.
	''' </summary>
	Unknown = 3
End Enum

Public Enum FormMode
	AddNew = 0
	Update = 1
	Delete = 2

	Browse = 3
	Print = 4
	Init = 5
End Enum

Public Interface IRecordSetBase
	Default ReadOnly Property Item(ByVal Index As Integer) As String
	Default ReadOnly Property Item(ByVal FieldName As String) As String
	ReadOnly Property EOF() As Boolean

	Function MoveNext() As Boolean
	Function MovePrevious() As Boolean
	Function MoveLast() As Boolean
	Function MoveFirst() As Boolean

	ReadOnly Property FieldCount() As Integer
	ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType
	ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer

	ReadOnly Property IsNull() As Boolean

	Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, _
						Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
	Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional ByVal psTableName As String = "", _
						Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
	Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String
	Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean
End Interface

Public Interface IConnection
	''' <summary>
	''' Because piRecAffected is ByRef, Execute can hand the affected-row count back to the caller
	''' through it.
	''' </summary>
	Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase
End Interface

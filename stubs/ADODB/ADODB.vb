' Stand-in for ADODB (COM ActiveX Data Objects), which has no COM and no OLE DB provider here.
' It holds only the types, members and enum values that the program's files use. Opening a
' connection, a recordset or running a command fails with NotSupportedException; a member that
' only holds a value keeps it. No job of the program reaches it.
Namespace ADODB

    Friend Module Provider
        Public Function Fail() As Exception
            Return New NotSupportedException("ADODB stand-in: no OLE DB provider is available here")
        End Function
    End Module

    ''' <summary>
    ''' All enums in this stub number their members from 0 rather than using ADODB's fixed values,
    ''' so a value stored, passed or compared as a number does not match what ADODB gives.
    ''' </summary>
    Public Enum DataTypeEnum
        adBigInt
        adBSTR
        adChar
        adCurrency
        adDate
        adDBDate
        adDBTime
        adDBTimeStamp
        adDecimal
        adDouble
        adFileTime
        adInteger
        adLongVarChar
        adLongVarWChar
        adNumeric
        adSingle
        adSmallInt
        adTinyInt
        adUnsignedBigInt
        adUnsignedInt
        adUnsignedSmallInt
        adUnsignedTinyInt
        adVarChar
        adVarNumeric
        adVarWChar
        adWChar
    End Enum

    Public Enum CursorTypeEnum
        adOpenStatic
        adOpenDynamic
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly
        adLockPessimistic
    End Enum

    Public Enum CursorLocationEnum
        adUseClient
    End Enum

    Public Enum CommandTypeEnum
        adCmdStoredProc
    End Enum

    Public Enum ExecuteOptionEnum
        adExecuteNoRecords
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""
        Public Property CursorLocation As CursorLocationEnum
        Public Property ConnectionTimeout As Integer
        Public Property CommandTimeout As Integer
        Public Property Provider As String = ""

        ' Never open: 0 is the closed state that FitsConnection.IsOpen tests against 1.
        Public ReadOnly Property State As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return State = 1
            End Get
        End Property

        Public Sub Open(Optional ByVal ConnectionString As String = "")
            Throw Fail()
        End Sub

        ''' <summary>
        ''' Does nothing, whereas ADODB raises an error on closing a connection that is not open,
        ''' which this one never is.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Throw Fail()
        End Function

        Public Sub BeginTrans()
            Throw Fail()
        End Sub

        Public Sub CommitTrans()
            Throw Fail()
        End Sub

        Public Sub RollbackTrans()
            Throw Fail()
        End Sub
    End Class

    Public Class Field
        Public Property Name As String = ""
        Public Property Type As DataTypeEnum
        Public Property Value As Object
    End Class

    ' A recordset that could be filled would need a provider, so this one never holds a field.
    Public Class Fields
        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Throw New IndexOutOfRangeException("ADODB stand-in: no field " & CStr(Index))
            End Get
        End Property
    End Class

    Public Class Recordset
        Public Property CursorLocation As CursorLocationEnum
        Public ReadOnly Property Fields As New Fields

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        ''' <summary>
        ''' True even though no recordset is ever open; ADODB raises an error when EOF or BOF is
        ''' read on a closed recordset.
        ''' </summary>
        Public ReadOnly Property EOF As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
            Throw Fail()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub MoveNext()
            Throw Fail()
        End Sub

        Public Sub MovePrevious()
            Throw Fail()
        End Sub

        Public Sub MoveFirst()
            Throw Fail()
        End Sub

        Public Sub MoveLast()
            Throw Fail()
        End Sub

        Public Sub AddNew()
            Throw Fail()
        End Sub

        Public Sub Update()
            Throw Fail()
        End Sub

        Public Sub CancelUpdate()
        End Sub
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class

    Public Class Parameters
        Private ReadOnly mList As New List(Of Parameter)

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Parameter
            Get
                Return mList(Index)
            End Get
        End Property

        Public Sub Append(ByVal Value As Parameter)
            mList.Add(Value)
        End Sub

        ' Reading a stored procedure's parameters needs the provider.
        Public Sub Refresh()
            Throw Fail()
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandTypeEnum
        Public Property CommandTimeout As Integer
        Public ReadOnly Property Parameters As New Parameters

        ''' <summary>
        ''' Ignores all four arguments; ADODB sets the new parameter's name, type, direction and
        ''' size from them.
        ''' </summary>
        Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer) As Parameter
            Return New Parameter
        End Function

        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Throw Fail()
        End Function
    End Class

End Namespace

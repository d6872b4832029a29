' Wraps an ADODB recordset so callers can read fields as display strings, by ordinal or by
' case-insensitive name, move through its rows, and export rows as delimited text. The constructor
' builds a lowercased name-to-ordinal map, which IndexOf uses and which the name-based Item
' reaches through IndexOf. Item reformats date and numeric values. WriteToFile writes an optional
' table marker line, a header, and then one WriteToLine result per row, calling MoveNext until
' EOF. Fields named rno are left out of both the header and the rows. MoveFirst, MoveLast and
' MovePrevious need the client flag given at construction.
Imports ADODB

Public Class FitsRS
   Implements IRecordSetBase
   Private _recordSet As ADODB.Recordset = Nothing
   ''' <summary>
   ''' Maps each lowercased field name to its ordinal. It is filled only in the constructor, so it
   ''' reflects the fields as they were when the recordset was wrapped.
   ''' </summary>
   Private _dict As New Dictionary(Of String, Integer)
   Private _tableName As String = ""
   ''' <summary>
   ''' When False, MoveFirst, MoveLast and MovePrevious throw instead of moving, so only forward
   ''' reading with MoveNext is allowed.
   ''' </summary>
   Private mbClient As Boolean = False
   Public Sub New(pRS As Recordset, Optional psTableName As String = "", Optional pbClient As Boolean = False)
      _recordSet = pRS
      Call _dict.Clear()
      _tableName = psTableName
      mbClient = pbClient
      ' With no recordset the map stays empty, so IndexOf returns -1 and every name lookup falls
      ' through to empty results.
      If IsNull Then
         Return
      End If
      ' Dictionary.Add throws if two fields have names that differ only in case, because both map
      ' to the same lowercased key.
      For i As Integer = 0 To pRS.Fields.Count - 1
         _dict.Add(_recordSet.Fields(i).Name.ToLower, i)
      Next
   End Sub
   ReadOnly Property FieldName(piIndex As Integer) As String
      Get
         If IsNull Then
            Return ""
         End If
         ' Only -1 and ordinals past the last field are logged and turned into an empty string
         ' here.
         If piIndex = -1 OrElse piIndex > _recordSet.Fields.Count - 1 Then
            bmBase.WriteLog(bmBase._T("索引值超出範圍:") & piIndex)
            Return ""
         End If
         Return _recordSet.Fields(piIndex).Name
      End Get
   End Property
   ReadOnly Property FieldCount As Integer Implements IRecordSetBase.FieldCount
      Get
         If IsNull Then
            Return 0
         End If
         Return _recordSet.Fields.Count
      End Get
   End Property
   Default ReadOnly Property Item(piIndex As Integer) As String Implements IRecordSetBase.Item
      Get

         If IsNull Then
            Return ""
         End If
         If piIndex = -1 OrElse piIndex > _recordSet.Fields.Count - 1 Then
            bmBase.WriteLog(bmBase._T("索引值超出範圍:") & piIndex)
            Return ""
         End If

         ' Concatenating with an empty string gives text for any field value. A null value ends up
         ' as an empty string, which WriteToLine then writes as NULL.
         Dim lsValue As String = _recordSet.Fields(piIndex).Value & ""
         ' The text length picks the format. Text longer than ten characters is treated as
         ' carrying a time and gets the time pattern, text of eight to ten characters gets the
         ' date-only pattern, and shorter text is returned unchanged.
         If GetFieldType(piIndex) = FitsDataType.DateTime Then
            If lsValue.Length > 10 Then
               lsValue = FormatFS(CVDate(lsValue), gCalendar & " HH:mm:ss")
            Else
               If lsValue.Length >= 8 Then
                  lsValue = FormatFS(CVDate(lsValue), gCalendar)
               End If
            End If
         End If
         If GetFieldType(piIndex) = FitsDataType.Numeric Then
            ' A numeric value equal to its integer part is returned without decimals, so text such
            ' as 12.00 comes back as 12. A value with a fraction, such as 3.50, keeps its original
            ' text.
            If ValFS(lsValue) = 0 Then
               lsValue = "0"
            ElseIf ValFS(lsValue) = Int(lsValue) Then
               lsValue = Int(lsValue) & ""
            End If
         End If
         Return lsValue
      End Get
   End Property
   Default ReadOnly Property Item(psFieldName As String) As String Implements IRecordSetBase.Item
      Get
         ' An unknown or blank name gives -1, which Item(Integer) logs and answers with an empty
         ' string.
         Dim liIndex As Integer = IndexOf(psFieldName)
         Return Item(liIndex)
      End Get
   End Property

   ReadOnly Property DataType(piIndex As Integer) As FitsDataType Implements IRecordSetBase.DataType
      Get
         If IsNull Then
            Return FitsDataType.Unknown
         End If
         Return GetFieldType(piIndex)
      End Get
   End Property
   ''' <summary>
   ''' Reads the recordset without checking IsNull, so callers must rule out a missing recordset
   ''' first. Date types are matched before numeric and text types. Any type not listed, such as
   ''' binary or boolean, maps to Unknown.
   ''' </summary>
   Private Function GetFieldType(piIndex As Integer) As FitsDataType
      Dim lDataType As ADODB.DataTypeEnum = _recordSet.Fields(piIndex).Type

      Select Case lDataType
         Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp, DataTypeEnum.adFileTime
            Return FitsDataType.DateTime
      End Select
      Select Case lDataType
         Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal,
             ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric,
             ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt,
             ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adUnsignedInt,
             ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adVarNumeric
            Return FitsDataType.Numeric
         Case ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adWChar
            Return FitsDataType.Text
         Case Else
            Return FitsDataType.Unknown
      End Select

   End Function
   ReadOnly Property IndexOf(psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
      Get
         If IsNull Then
            Return -1
         End If

         ' A blank name is rejected before the lookup. Other names are matched case-insensitively
         ' through the lowercased keys.
         If psFieldName.Trim = "" Then
            Return -1
         End If
         If Not _dict.ContainsKey(psFieldName.ToLower) Then
            Return -1
         End If
         Return _dict.Item(psFieldName.ToLower)
      End Get
   End Property
   ReadOnly Property IsNull As Boolean Implements IRecordSetBase.IsNull
      Get
         ' Every check that finds no recordset writes a log entry, so repeated calls on an empty
         ' wrapper log repeatedly.
         If _recordSet Is Nothing Then
            bmBase.WriteLog(bmBase._T("底層物件ADO.Recordset不存在"))
            Return True
         End If
         Return False
      End Get
   End Property
   ReadOnly Property EOF As Boolean Implements IRecordSetBase.EOF
      Get
         If IsNull Then
            Return True
         End If
         Return _recordSet.EOF
      End Get
   End Property
   ReadOnly Property BOF As Boolean
      Get
         If IsNull Then
            Return True
         End If
         Return _recordSet.BOF
      End Get
   End Property
   ''' <summary>
   ''' Returns True only while a current row remains after the move, so it can drive a while loop
   ''' directly.
   ''' </summary>
   Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
      If Not _recordSet Is Nothing Then
         _recordSet.MoveNext()
         Return Not _recordSet.EOF
      End If
      Return False
   End Function
   Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
      If Not _recordSet Is Nothing Then
         ' Backward or absolute moves are refused unless the wrapper was built with the client
         ' flag.
         If Not mbClient Then
            Throw New Exception(bmBase._T("此RecordSet不支援MoveLast功能"))
         End If
         _recordSet.MoveLast()
         Return _recordSet.EOF
      End If
      Return False
   End Function
   Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
      If Not _recordSet Is Nothing Then
         If Not mbClient Then
            Throw New Exception(bmBase._T("此RecordSet不支援MoveFirst功能"))
         End If
         _recordSet.MoveFirst()
         Return _recordSet.BOF
      End If
      Return False
   End Function
   Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
      If Not _recordSet Is Nothing Then
         If Not mbClient Then
            Throw New Exception(bmBase._T("此RecordSet不支援MovePrevious功能"))
         End If
         _recordSet.MovePrevious()
         Return Not _recordSet.BOF
      End If
      Return False
   End Function
   Public Function WriteToFile(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
      ' Uses the system default encoding.
      Return WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)
   End Function

   ''' <summary>
   ''' Formats only the current row and does not advance the cursor. At EOF or with no recordset it
   ''' returns an empty string.
   ''' </summary>
   Function WriteToLine(Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
      If _recordSet Is Nothing OrElse _recordSet.EOF Then
         Return ""
      End If

      Dim lst As String = ""
      Dim lDataType As FitsDataType
      Dim lsValue As String = ""
      For idx As Integer = 0 To FieldCount - 1
         lDataType = Me.DataType(idx)
         lsValue = Item(idx)
         ' Skipping rno here keeps each data line aligned with the header that WriteToFile writes.
         If Me.FieldName(idx).ToLower = "rno" Then
            Continue For
         End If
         ' Empty dates become an unquoted NULL. Numerics pass through ValFS unquoted. Unknown
         ' types are written as Item's text without quoting.
         Select Case lDataType
            Case FitsDataType.DateTime
               If lsValue = "" Then
                  lsValue = "NULL"
               Else
                  If lsValue.Length > 10 Then
                     lsValue = FormatFS(CVDate(lsValue), gCalendar & " HH:mm:ss")
                  Else
                     lsValue = FormatFS(CVDate(lsValue), gCalendar)
                  End If
                  If pbQuot Then
                     lsValue = QuotStr(lsValue)
                  End If
               End If
            Case FitsDataType.Numeric
               lsValue = ValFS(lsValue)
            Case FitsDataType.Text
               If pbQuot Then
                  lsValue = QuotStr(lsValue)
               End If
         End Select
         lst = lst & psSeparator & lsValue
      Next
      ' Each field was prefixed with the separator, so the first one is stripped. With "," and
      ' values a and b, the text ",a,b" becomes "a,b".
      lst = Mid(lst, psSeparator.Length + 1)
      Return lst
   End Function

   Public Function WriteToCSV(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
      ' CSV output always quotes text and date values and separates fields with commas.
      Return WriteToFile(psFileName, psTableName, pbAppend, True, ",")
   End Function
   Public ReadOnly Property ADORecordset As Recordset
      Get
         Return _recordSet
      End Get
   End Property
   ''' <summary>
   ''' Errors from closing are swallowed. The field keeps its reference, so IsNull still reports
   ''' False afterwards.
   ''' </summary>
   Sub Close()
      Try
         If Not _recordSet Is Nothing Then
            _recordSet.Close()
         End If
      Catch ex As Exception

      End Try
   End Sub
   Public Function WriteToFile(psFileName As String, pEncoding As System.Text.Encoding, Optional psTableName As String = "", Optional pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
      If IsNull Then
         Return False
      End If

      ' When not appending, any existing file is deleted first. If the delete fails, nothing is
      ' written and the method returns False.
      If Not pbAppend Then
         If FileExists(psFileName) Then
            Try
               My.Computer.FileSystem.DeleteFile(psFileName)
            Catch ex As Exception
               WriteLog(bmBase._T("刪除檔案失敗:") & psFileName)
               Return False
            End Try
         End If
      End If
      Dim sw As System.IO.StreamWriter = Nothing
      Try
         Dim lEncoding As System.Text.Encoding = pEncoding
         If lEncoding Is Nothing Then
            lEncoding = System.Text.Encoding.Default
         End If
         sw = New System.IO.StreamWriter(psFileName, pbAppend, lEncoding)
         Dim liRNo As Integer = -1
         Dim lst As String = ""
         ' The marker line is written only when a table name is given, and it comes before the
         ' header.
         If psTableName.Trim <> "" Then
            lst = "TABLECSV_" & psTableName
            sw.WriteLine(lst)
         End If
         lst = ""
         For i As Integer = 0 To FieldCount - 1
            Dim lsFldName As String = FieldName(i)
            If lsFldName.ToLower = "rno" Then
               Continue For
            End If
            lst = lst & psSeparator & lsFldName
         Next
         lst = Mid(lst, psSeparator.Length + 1)
         sw.WriteLine(lst)

         ' Writing starts at the current cursor position, so rows already passed are not exported.
         ' When the method returns True, the cursor is left at EOF.
         Do While Not EOF
            lst = WriteToLine(pbQuot, psSeparator)
            sw.WriteLine(lst)
            MoveNext()
         Loop
      Catch ex As Exception
         ' The writer is closed before returning False, so any lines already written stay in the
         ' file.
         ErrorProc("FitsRS.WriteToFile")
         If Not sw Is Nothing Then sw.Close()
         Return False
      End Try
      If Not sw Is Nothing Then
         sw.Close()
      End If
      ' A null record set, a failed delete or an error while writing returns False; the write
      ' error also goes to ErrorProc.
      Return True
   End Function
End Class

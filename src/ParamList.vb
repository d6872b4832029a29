''' <summary>
''' Parses a parameter string such as "name = value ; age=28" into entries split on semicolons, each
''' split at its first equals sign. Trimmed names are kept in input order and case in a list, while
''' a sorted dictionary keys the values by lowercased name for the case-insensitive Item property,
''' which reads and writes only that dictionary.
''' </summary>
Public Class ParamList
    ''' <summary>
    ''' 參數字串
    ''' </summary>
    Private _paramString As String = ""

    ''' <summary>
    ''' 參數清單
    ''' </summary>
    Private _paramList As List(Of String) = Nothing

    ''' <summary>
    ''' 參數內容
    ''' </summary>
    Private _paramValue As IDictionary(Of String, String) = Nothing

    ''' <summary>
    ''' 條件清單建構式
    ''' </summary>
    Public Sub New()
        _paramList = New List(Of String)
        ' Keys come out in name order; input order survives only in _paramList.
        _paramValue = New SortedDictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' 條件清單建構式
    ''' </summary>
    ''' <param name="psParamString">參數字串(建立參數清單與內容)</param>
    Public Sub New(ByVal psParamString As String)
        Call Me.New()

        ParsingString(psParamString)
    End Sub

    ''' <summary>
    ''' 將參數字串轉化為參數清單及設定相對應的參數內容
    ''' </summary>
    ''' <param name="psParamString">參數字串 (ex: name = value ; age=28)</param>
    ''' <remarks>自動轉為小寫</remarks>
    Private Sub ParsingString(ByVal psParamString As String)
        Dim paOrinParam() As String                     '原始參數清單(by ;)
        Dim paParamItem() As String                     '參數項目(by = )
        Dim i As Integer
        Dim lcOrinParam As String
        Dim lcParamName As String
        Dim lcParamValue As String

        '切割參數
        paOrinParam = psParamString.Split(New Char() {";"c})

        '設定各項參數
        For i = 0 To paOrinParam.Count - 1
            lcOrinParam = paOrinParam(i)
            '取得參數項目
            paParamItem = lcOrinParam.Split(New Char() {"="c}, 2)
            '參數名稱
            lcParamName = Trim(paParamItem(0))
            '參數內容
            lcParamValue = ""
            If paParamItem.Count > 1 Then lcParamValue = Trim(paParamItem(1))

            '寫入參數清單及對應參數內容
            _paramList.Add(lcParamName)

            ' For a name repeated in any case, the first value wins.
            If Not _paramValue.ContainsKey(lcParamName.ToLower) Then
                _paramValue.Add(lcParamName.ToLower, lcParamValue)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 取得指定參數的參數內容
    ''' </summary>
    ''' <param name="psParamName">指定參數名稱</param>
    ''' <value>設定參數內容(若參數不存在則新增)</value>
    ''' <returns>指定的參數內容</returns>
    Default Public Property Item(ByVal psParamName As String) As String
        Get
            Dim _paramName As String

            ' Trimming and lowercasing match the stored keys; an unknown name reads as an empty
            ' string.
            _paramName = psParamName.Trim.ToLower

            If _paramValue.ContainsKey(_paramName) Then
                Return _paramValue.Item(_paramName)
            End If

            Return ""
        End Get

        Set(value As String)
            Dim _paramName As String

            _paramName = psParamName.Trim.ToLower

            ' An existing value is replaced as given, while a new one is trimmed first; new names
            ' reach the dictionary but not _paramList.
            If _paramValue.ContainsKey(_paramName) Then
                _paramValue.Item(_paramName) = value
            Else
                _paramValue.Add(_paramName, value.Trim)
            End If
        End Set
    End Property

End Class

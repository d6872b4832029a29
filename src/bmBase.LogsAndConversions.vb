Partial Module bmBase

    ''' <summary>
    ''' Converts psDate from the layout named by gCalendar into a yyyy/MM/dd string by slicing fixed
    ''' character positions. The parts are not checked for validity, and an unknown gCalendar
    ''' returns "".
    ''' </summary>
    Public Function DateSave(ByVal psDate As String) As String
        Dim lsYYYY As String
        Dim lsMM As String
        Dim lsDD As String

        Select Case gCalendar
            Case "CCCMMDD"
                ' The three-digit year has 1911 added, so "1130105" gives 113 + 1911 = 2024 and
                ' the result "2024/01/05". If the year text is not a number, Val returns 0 and the
                ' year becomes 1911.
                lsYYYY = CStr(Val(Mid(psDate, 1, 3)) + 1911)
                lsMM = Mid(psDate, 4, 2)
                lsDD = Mid(psDate, 6, 2)


            Case "CCMMDD"
                ' The two-digit year has 2011 added here, not 1911, so "130105" gives 13 + 2011 =
                ' 2024.
                lsYYYY = CStr(Val(Mid(psDate, 1, 2)) + 2011)
                lsMM = Mid(psDate, 3, 2)
                lsDD = Mid(psDate, 5, 2)

            Case "YYYY/MM"
                lsYYYY = Mid(psDate, 1, 4)
                lsMM = Mid(psDate, 6, 2)
                ' This layout has no day, so the first of the month is used.
                lsDD = "01"

            Case "YYMMDD"
                ' Two-digit years are always placed in the 2000s, so "990105" gives "2099/01/05".
                lsYYYY = "20" + Mid(psDate, 1, 2)
                lsMM = Mid(psDate, 3, 2)
                lsDD = Mid(psDate, 5, 2)

            Case "CCC/MM/DD"
                lsYYYY = CStr(Val(Mid(psDate, 1, 3)) + 1911)
                ' The separators are skipped by position: in "113/01/05" the month is characters
                ' 5–6 and the day is characters 8–9.
                lsMM = Mid(psDate, 5, 2)
                lsDD = Mid(psDate, 8, 2)

            Case "CC/MM/DD"
                lsYYYY = CStr(Val(Mid(psDate, 1, 2)) + 2011)
                lsMM = Mid(psDate, 4, 2)
                lsDD = Mid(psDate, 7, 2)

            Case "YYYY/MM/DD"
                lsYYYY = Mid(psDate, 1, 4)
                lsMM = Mid(psDate, 6, 2)
                lsDD = Mid(psDate, 9, 2)

            Case "YY/MM/DD"
                lsYYYY = "20" + Mid(psDate, 1, 2)
                lsMM = Mid(psDate, 4, 2)
                lsDD = Mid(psDate, 7, 2)

            Case Else
                Return ""
        End Select

        Return lsYYYY + "/" + lsMM + "/" + lsDD

    End Function

    ''' <summary>
    ''' Each character becomes its two UTF-16 bytes, low byte first, so "A" dumps as "41 00 ".
    ''' </summary>
    Public Function HexDump(ByVal psText As String, Optional ByVal piLineLen As Integer = 10) As String
        Dim laBytes() As Byte

        If psText = "" Then Return ""

        laBytes = System.Text.Encoding.Unicode.GetBytes(psText)

        Return HexDumpA(laBytes, piLineLen)
    End Function

    Public Function HexOut(ByVal psText As String) As String
        Dim laBytes() As Byte

        If psText = "" Then Return ""

        laBytes = System.Text.Encoding.Unicode.GetBytes(psText)

        ' A line length of -1 turns off line breaks, and the empty separator joins the bytes
        ' directly, so "AB" becomes "41004200".
        Return HexDumpA(laBytes, -1, "")
    End Function

    Public Function HexDumpA(ByVal pByteArray() As Byte, Optional ByVal piLineLen As Integer = 10, Optional ByVal psSep As String = " ") As String
        Dim lsHex As String
        Dim i As Integer
        Dim lsTmp As String

        If pByteArray.Length = 0 Then Return ""
        lsHex = ""


        For i = 0 To pByteArray.Length - 1
            ' A line break goes before every byte whose index is a nonzero multiple of piLineLen.
            ' With 10, bytes 0–9 share the first line. A length of zero or less gives a single
            ' line.
            If piLineLen > 0 AndAlso i > 0 AndAlso i Mod piLineLen = 0 Then
                lsHex = lsHex + vbCrLf
            End If

            lsTmp = Hex(pByteArray(i))
            ' Hex drops leading zeros, so values below 16 are padded here and 5 becomes "05".
            If lsTmp.Length = 1 Then lsTmp = "0" + lsTmp

            ' The separator follows every byte, including the last, so the result ends with it.
            lsHex = lsHex & lsTmp & psSep
        Next

        Return lsHex
    End Function

    ''' <summary>
    ''' XORs each character code with the key's characters in turn and writes the result back into
    ''' the by-value copy through the Mid statement. Running the function again with the same key
    ''' restores the input.
    ''' </summary>
    Public Function Encrypt(strInput As String, Optional strKey As String = "ID_KIT") As String
        Dim lCount As Long
        Dim lKeyCount As Long

        lKeyCount = 0

        For lCount = 1 To Len(strInput)
            Mid(strInput, CInt(lCount), 1) = Chr(Asc(Mid(strInput, CInt(lCount), 1)) Xor Asc(Mid(strKey, CInt(lKeyCount + 1), 1)))
            ' The key index wraps, so with an n-character key, input character n+1 reuses the
            ' key's first character.
            lKeyCount = (lKeyCount + 1) Mod Len(strKey)
        Next lCount

        Encrypt = strInput
    End Function

    Public Sub KeyMove(ByVal KeyCode As Keys)
        ' Enter and Down send Tab to move focus forward, and Up sends Shift+Tab to move it back.
        ' The keystrokes go to the active window; all other keys are ignored.
        Select Case KeyCode
            Case Keys.Enter
                SendKeys.Send("{TAB}")
                Return

            Case Keys.Down
                SendKeys.Send("{TAB}")
                Return

            Case Keys.Up
                SendKeys.Send("+{TAB}")
                Return

            Case Else
                Return
        End Select
    End Sub

    Public Sub CCenterForm(ByVal frm As Form)
        On Error Resume Next

        If frm Is Nothing Then Return

        Dim my, mx As Integer
        Dim wx, wy As Integer

        ' Uses the primary screen's working area, which excludes the taskbar, so the form is
        ' centred on that screen only.
        wx = Screen.PrimaryScreen.WorkingArea.Width
        wy = Screen.PrimaryScreen.WorkingArea.Height


        ' Int rounds down, so a 1920-wide area and an 800-wide form give (1920 − 800) / 2 = 560.
        my = Int((wy - frm.Size.Height) / 2)
        mx = Int((wx - frm.Size.Width) / 2)

        frm.Top = my
        frm.Left = mx

    End Sub

    Public Sub RBottomForm(ByVal frm As Form)
        On Error Resume Next

        If frm Is Nothing Then Return

        Dim my, mx As Integer
        Dim wx, wy As Integer

        wx = Screen.PrimaryScreen.WorkingArea.Width
        wy = Screen.PrimaryScreen.WorkingArea.Height


        ' Places the form flush against the bottom-right corner of the working area.
        my = wy - frm.Size.Height
        mx = wx - frm.Size.Width

        frm.Top = my
        frm.Left = mx

    End Sub

    ''' <summary>
    ''' Reads the current Err object, so it must be called from an On Error handler while Err still
    ''' holds the error. It shows a modal message box and then appends a timestamped line to
    ''' gERRFile.
    ''' </summary>
    Public Sub ErrorProc(ByVal psProcedureName As String)
        Dim lsTemp As String
        Dim lStream As System.IO.StreamWriter

        lsTemp = "[" & psProcedureName & "]" & Err.Source & "/" & Err.Erl & vbCrLf
        lsTemp = lsTemp & "Err No: " & Err.Number & " => " & Err.Description

        MsgBox(lsTemp, MsgBoxStyle.Critical, psProcedureName)

        lStream = New System.IO.StreamWriter(gERRFile, True, System.Text.Encoding.Default)
        lsTemp = Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & psProcedureName & "]: Err(" & Err.Number & ") => " & Err.Description
        lStream.WriteLine(lsTemp)
        lStream.Close()
    End Sub

    Public Sub ErrorSave(ByVal psProcedureName As String, Optional ByVal psFile As String = "")
        Dim lsErrMsg As String
        Dim lsFileName As String
        Dim lStream As System.IO.StreamWriter

        ' The message is built before the On Error Resume Next below, because that statement
        ' clears Err and the error would be lost.
        lsErrMsg = Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & psProcedureName & "]: Err(" & Err.Number & ") => " & Err.Description
        If psFile = "" Then
            lsFileName = gERRFile
        Else
            lsFileName = psFile
        End If

        ' From here on, a failure to open or write the file is ignored, so ErrorSave never shows a
        ' message.
        On Error Resume Next
        lStream = New System.IO.StreamWriter(lsFileName, True, System.Text.Encoding.Default)
        lStream.WriteLine(lsErrMsg)
        lStream.Close()

    End Sub

    Public Sub WriteLog(ByVal psLogMsg As String)
        WriteLog(psLogMsg, gLOGFile)
    End Sub

    ''' <summary>
    ''' An empty file name or an empty message writes nothing.
    ''' </summary>
    Public Sub WriteLog(ByVal psLogMsg As String, ByVal psFileName As String)
        Dim i As Integer
        Dim sLog As String
        Dim objStream As System.IO.StreamWriter

        If psFileName = "" Then Return
        If psLogMsg = "" Then Return

        i = 0

        ' Makes up to four attempts. After a failure with i at most 3, DoEvents runs and the write
        ' is retried with a fresh timestamp.
        Do
            Try
                i = i + 1
                sLog = Format(Now, "yyyy-MM-dd HH:mm:ss")
                sLog = sLog & " => " & psLogMsg

                objStream = New System.IO.StreamWriter(psFileName, True, System.Text.Encoding.Default)
                objStream.WriteLine(sLog)
                objStream.Close()
                Exit Do
            Catch ex As Exception
                If i > 3 Then
                    ' After the fourth failed attempt, ErrorSave records the error in the default
                    ' error file.
                    ErrorSave("WriteLog:" & psFileName, "")
                    Exit Do
                Else
                    DoEvents()
                End If
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Appends psText plus a line break, in the system ANSI code page when no encoding is passed.
    ''' Any failure is dropped silently.
    ''' </summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFileName As String, Optional ByVal pEncoding As Text.Encoding = Nothing)
        Dim objStream As System.IO.StreamWriter


        If psFileName = "" Then Return

        Try
            If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default
            objStream = New System.IO.StreamWriter(psFileName, True, pEncoding)

            objStream.WriteLine(psText)
            objStream.Close()
        Catch ex As Exception

        End Try


    End Sub

    Public Sub WriteStr(ByVal psText As String, ByVal psFileName As String, Optional ByVal pEncoding As Text.Encoding = Nothing)
        Dim objStream As System.IO.StreamWriter


        If psFileName = "" Then Return

        Try
            If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default
            objStream = New System.IO.StreamWriter(psFileName, True, pEncoding)

            ' Unlike WriteText, no line break is added and a failure is shown in a message box.
            objStream.Write(psText)
            objStream.Close()
        Catch ex As Exception
            MsgBox(ex.Message())
        End Try


    End Sub

    Public Sub WriteErr(ByVal ex As Exception)
        ' These overloads use an empty tag and gERRFile unless they are given other values, and
        ' all of them pass an empty extra message.
        WriteErr("", ex.Message, ex.Source, "", gERRFile)
    End Sub

    Public Sub WriteErr(ByVal ex As Exception, ByVal psTag As String)
        WriteErr(psTag, ex.Message, ex.Source, "", gERRFile)
    End Sub

    Public Sub WriteErr(ByVal ex As Exception, ByVal psTag As String, ByVal psFileName As String)
        WriteErr(psTag, ex.Message, ex.Source, "", psFileName)
    End Sub

    ''' <summary>
    ''' Builds "timestamp [tag] message" and appends it through WriteText, so a failed write is
    ''' dropped silently.
    ''' </summary>
    Private Sub WriteErr(ByVal psTag As String, ByVal psErrMsg As String, ByVal psSource As String, ByVal psExtraMsg As String, ByVal psFileName As String)
        Dim sMsg As String

        On Error Resume Next

        sMsg = Format(Now, "yyyy-MM-dd HH:mm:ss")
        sMsg = sMsg & " [" & psTag & "] " & psErrMsg

        If psExtraMsg <> "" Then
            sMsg = sMsg & vbCrLf
            ' Any extra text goes on its own line, indented by 16 spaces.
            sMsg = sMsg & Space(16)
            sMsg = sMsg & "Log => " & psExtraMsg
        End If

        WriteText(sMsg, psFileName, Nothing)
    End Sub

    Public Function UnQuot(ByVal psString As String) As String
        Dim liStart, liStrLen As Integer

        On Error Resume Next

        liStart = 1
        liStrLen = psString.Length

        ' Strings shorter than two characters are returned unchanged.
        If liStrLen < 2 Then Return psString

        If psString = "''" Then Return ""
        If psString = """""" Then Return ""

        ' Each end is stripped separately and either quote kind counts, so "'abc" gives "abc" and
        ' so does 'abc".
        If Left(psString, 1) = "'" Or Left(psString, 1) = """" Then
            liStart = 2
            liStrLen = liStrLen - 1
        End If

        If Right(psString, 1) = "'" Or Right(psString, 1) = """" Then
            liStrLen = liStrLen - 1
        End If

        ' Two different quote marks alone, such as '" , leave a length of 0, so the input is
        ' returned unchanged.
        If liStrLen < 1 Then Return psString


        UnQuot = Mid(psString, liStart, liStrLen)
    End Function

    Public Function TranlateColor(ByVal psColorString As String, ByVal pDefColor As System.Drawing.Color, Optional ByVal pbVB6 As Boolean = False) As Drawing.Color
        On Error GoTo L1
        Dim lColor As System.Drawing.Color
        Dim lsString As String

        lColor = pDefColor

        ' Nothing, strings of two characters or fewer, and strings that do not start with &H all
        ' return pDefColor.
        If psColorString Is Nothing Then Return lColor

        If psColorString.Length <= 2 Then Return pDefColor
        If psColorString.Substring(0, 2) <> "&H" Then Return pDefColor

        lsString = psColorString

        If pbVB6 Then
            lsString = psColorString.Substring(2)
            ' The VB6 digits are padded to six and reordered behind an FF alpha, so "&HFF" becomes
            ' "0000FF" and then "&HFFFF0000". More than six digits makes the pad count negative,
            ' which sends control to L1.
            lsString = New String("0"c, 6 - lsString.Length) & lsString

            lsString = "&HFF" & lsString.Substring(4, 2) & lsString.Substring(2, 2) & lsString.Substring(0, 2)
        End If

        ' Without pbVB6, the &H string goes to FromHtml unchanged. Any conversion error lands in
        ' L1, which reports it through ErrorProc and returns pDefColor.
        Return System.Drawing.ColorTranslator.FromHtml(lsString)

L0:
        On Error Resume Next
        Return lColor

L1:
        Call ErrorProc("TranlateColor")
        GoTo L0
        Resume Next

    End Function

    Public Function TransLateColor(ByVal psColorString As String, ByVal pDefColor As System.Drawing.Color) As Drawing.Color
        Dim lColor As System.Drawing.Color
        Dim lsString As String

        If psColorString.Length <= 2 Then Return pDefColor

        ' Strings starting with # skip the reordering and go straight to FromHtml.
        If Left(psColorString, 1) = "#" Then
            lColor = System.Drawing.ColorTranslator.FromHtml(psColorString)
            Return lColor
        End If

        If Left(psColorString, 2) <> "&H" Then Return pDefColor

        lsString = psColorString

        lsString = Mid(psColorString, 3)

        lsString = New String("0"c, 6 - lsString.Length) & lsString

        ' "&H8000" pads to "008000" and is reordered to "#FF008000". This function has no error
        ' handler, so invalid hex throws to the caller.
        lsString = "#FF" & lsString.Substring(4, 2) & lsString.Substring(2, 2) & lsString.Substring(0, 2)

        lColor = System.Drawing.ColorTranslator.FromHtml(lsString)

        Return lColor
    End Function

    Public Function Color2VB6Str(ByVal pColor As System.Drawing.Color) As String
        On Error GoTo L1
        Dim lsString As String
        Dim lsColor As String
        Dim li As Integer

        lsString = ""
        lsColor = ""

        li = pColor.ToArgb()
        ' ToArgb formats as eight hex digits, AARRGGBB, for any alpha of &H10 or more. The slices
        ' then keep BB, GG and RR in that order and drop the alpha, so FFFF0000 gives "&H0000FF".
        lsColor = li.ToString("X")
        lsColor = "&H" & Mid(lsColor, 7) & Mid(lsColor, 5, 2) & Mid(lsColor, 3, 2)

        Return lsColor

L0:
        On Error Resume Next
        Return Color2VB6Str
L1:
        ErrorProc("Color2VB6Str")
        GoTo L0
        Resume Next
    End Function

    Public Function ColorFromVB6(ByVal psVB6ColorStr As String) As System.Drawing.Color
        Dim lColor As System.Drawing.Color
        Dim lsString As String

        ' Does the same conversion as TransLateColor, but falls back to White for short strings
        ' and for strings without &H.
        If psVB6ColorStr.Length <= 2 Then Return System.Drawing.Color.White

        If Left(psVB6ColorStr, 1) = "#" Then
            lColor = System.Drawing.ColorTranslator.FromHtml(psVB6ColorStr)
            Return lColor
        End If

        If Left(psVB6ColorStr, 2) <> "&H" Then Return System.Drawing.Color.White

        lsString = psVB6ColorStr

        lsString = Mid(psVB6ColorStr, 3)

        lsString = New String("0"c, 6 - lsString.Length) & lsString

        lsString = "#FF" & lsString.Substring(4, 2) & lsString.Substring(2, 2) & lsString.Substring(0, 2)

        lColor = System.Drawing.ColorTranslator.FromHtml(lsString)

        Return lColor
    End Function

    ''' <summary>
    ''' Reads the input as groups of four hex digits and turns each group into the character with
    ''' that code. The result then goes through Encrypt with its default key to undo the XOR; for
    ''' example, "0041" yields character 65 before that step.
    ''' </summary>
    Public Function DecryptPWD(ByVal psPWD As String) As String
        Dim i, j As Object
        Dim sTemp As Object
        Dim sNum As String

        If Len(psPWD) < 4 Then Return ""

        j = Len(psPWD) Mod 4

        sNum = ""
        i = psPWD

        ' Characters left over after the last full group of four are ignored, and input shorter
        ' than four characters returns "".
        Do While Len(i) >= 4
            sTemp = Left(i, 4)
            i = Mid(i, 5)
            sNum = sNum & Chr("&H" + sTemp)
        Loop

        Return Encrypt(sNum)

    End Function

    Public Function IDCryptB(ByVal pInStr As String) As String
        Dim lCount As Long
        Dim lKeyCount As Long
        Dim lTemp As String
        Dim lKEY As String

        lTemp = pInStr
        lKEY = "ID_KIT"
        lKeyCount = 0

        For lCount = 1 To Len(lTemp)
            ' Applies the same cyclic XOR as Encrypt does with its default key.
            Mid(lTemp, CInt(lCount), 1) = Chr(Asc(Mid(lTemp, CInt(lCount), 1)) Xor Asc(Mid(lKEY, CInt(lKeyCount + 1), 1)))
            lKeyCount = (lKeyCount + 1) Mod Len(lKEY)
        Next lCount

        ' HexOut dumps UTF-16 bytes low byte first, so each character becomes four hex digits and
        ' code 65 gives "4100".
        Return HexOut(lTemp)
    End Function

    ''' <summary>
    ''' Accepts only eight-digit numbers that pass a weighted digit-sum check. The weights are
    ''' 1,2,1,2,1,2,4,1, each product is reduced to the sum of its digits, and the total must be a
    ''' multiple of 10.
    ''' </summary>
    Public Function CheckBNo(ByVal psBNo As String) As Boolean
        Dim lacBNo(7) As Integer
        Dim i, j As Integer

        If Len(psBNo) <> 8 Then Return False

        If Not IsNumeric(psBNo) Then Return False

        For i = 0 To 7
            lacBNo(i) = Val(Mid(psBNo, i + 1, 1))
        Next i

        lacBNo(0) *= 1
        lacBNo(1) *= 2
        lacBNo(2) *= 1
        lacBNo(3) *= 2
        lacBNo(4) *= 1
        lacBNo(5) *= 2
        lacBNo(6) *= 4
        lacBNo(7) *= 1

        For i = 0 To 7
            ' Only one round of digit summing is done, so 9 × 2 = 18 becomes 1 + 8 = 9 and 7 × 4 =
            ' 28 becomes 10.
            lacBNo(i) = Int(lacBNo(i) / 10) + (lacBNo(i) Mod 10)
        Next i

        j = 0

        For i = 0 To 7
            If i = 6 And Mid(psBNo, i + 1, 1) = "7" Then
            Else
                j = j + lacBNo(i)
            End If
        Next i

        ' A seventh digit 7 gives 28, whose digits may count as 0 (skipped above) or as 1.
        If j Mod 10 <> 0 AndAlso Not (Mid(psBNo, 7, 1) = "7" AndAlso (j + 1) Mod 10 = 0) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Processes pending window messages, so the UI keeps responding during waits such as the
    ''' WriteLog retries.
    ''' </summary>
    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    Public Function GetPath(ByVal psFileName As String) As String
        Dim lsFileName As String
        Dim lFI As System.IO.FileInfo

        ' The emptiness check uses the trimmed name, but FileInfo receives the original text.
        lsFileName = psFileName.Trim

        If lsFileName = "" Then Return ""

        lFI = New System.IO.FileInfo(psFileName)

        ' FileInfo resolves a relative name against the current directory, so "a.txt" returns the
        ' full path of that directory.
        Return lFI.DirectoryName
    End Function

    Public Function GetFileName(ByVal psFileName As String) As String
        Dim lsFileName As String
        Dim lFI As System.IO.FileInfo

        lsFileName = psFileName.Trim

        If lsFileName = "" Then Return ""

        lFI = New System.IO.FileInfo(psFileName)

        Return lFI.Name
    End Function

    Public Function GetFileExt(ByVal psFileName As String) As String
        Dim lsFileName As String
        Dim lFI As System.IO.FileInfo
        Dim lsExt As String

        lsFileName = psFileName.Trim

        If lsFileName = "" Then Return ""

        lFI = New System.IO.FileInfo(psFileName)

        lsExt = lFI.Extension

        If lsExt = "" Then Return ""

        ' The leading dot is dropped, so "report.txt" gives "txt". A name with no extension gives
        ' "".
        Return Mid(lsExt, 2)
    End Function

    Public Function GetUserName() As String
        Return My.User.Name
    End Function

    Public Function GetComputerName() As String
        Return My.Computer.Name
    End Function

    Public Function MakeDirPath(ByVal psDir As String) As Boolean
        Dim lDirInfo As System.IO.DirectoryInfo

        lDirInfo = New System.IO.DirectoryInfo(psDir)

        ' An existing directory returns True at once. Create also makes any missing parent
        ' directories; a failure is logged through WriteErr and returns False.
        If lDirInfo.Exists Then Return True

        Try
            lDirInfo.Create()
            Return True
        Catch ex As Exception
            Call WriteErr(ex, "bmBase.MakeDirPath")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Classifies a card number only by its length and leading digits, with no checksum. Empty
    ''' input, input shorter than 13 characters, or a number that matches no rule gives "".
    ''' </summary>
    Public Function GetCreditCardType(ByVal psCardNo As String) As String
        Dim lsCardType As String
        Dim lsTemp As String

        On Error GoTo L2
        lsCardType = ""
        lsTemp = ""

        If psCardNo = "" Then
        ElseIf Len(psCardNo) >= 13 Then
            ' A leading 4 matches only at lengths 13 and 16.
            If Len(psCardNo) = 13 And Left(psCardNo, 1) = "4" Then
                lsTemp = "VISA"

            ElseIf Len(psCardNo) = 16 And Left(psCardNo, 1) = "4" Then
                lsTemp = "VISA"

            Else
                If Len(psCardNo) = 16 Then
                    ' A 16-digit number with a two-digit prefix from 51 to 55 matches here, and
                    ' GoTo L0 skips the remaining rules.
                    If ValFS(Left(psCardNo, 2)) >= 51 And ValFS(Left(psCardNo, 2)) <= 55 Then
                        lsTemp = "Master"
                        GoTo L0
                    End If
                End If

                If Len(psCardNo) = 15 Then
                    If Left(psCardNo, 2) = "34" Or Left(psCardNo, 2) = "37" Then
                        lsTemp = "AE"
                        GoTo L0
                    End If
                End If

                If Len(psCardNo) = 14 And Left(psCardNo, 2) = "36" Then
                    lsTemp = "Diners"

                ElseIf Len(psCardNo) = 15 And Left(psCardNo, 4) = "1800" Then
                    lsTemp = "JCB"

                ElseIf Len(psCardNo) = 15 And Left(psCardNo, 4) = "2131" Then
                    lsTemp = "JCB"

                ElseIf Len(psCardNo) = 16 And Left(psCardNo, 2) = "35" Then
                    lsTemp = "JCB"

                ElseIf Len(psCardNo) = 16 And Left(psCardNo, 2) = "62" Then
                    lsTemp = "UC"
                End If
            End If

L0:
            lsCardType = lsTemp
        End If
L1:
        On Error Resume Next
        Return lsCardType

L2:
        ' Errors are reported through ErrorProc, and the function returns whatever lsCardType
        ' holds, which is "" unless it was already set.
        Call ErrorProc("basBase_getCreditCardType")
        GoTo L1
        Resume Next

        Return lsCardType

    End Function

    Public Function Num2Cstr8(ByVal psNum As String) As String
        ' Empty or non-numeric text returns "". Otherwise CInt converts the text, rounding a
        ' decimal to the nearest even integer so that 2.5 becomes 2, and the Integer overload
        ' spells out the result.
        If psNum = "" Then Return ""

        If Not IsNumeric(psNum) Then Return ""

        Return Num2Cstr8(CInt(psNum))
    End Function

End Module

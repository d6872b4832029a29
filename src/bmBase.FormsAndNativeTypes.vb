' Provides form and process helpers, native Win32 structure layouts, a round button and a
' key-and-index collection. Num2Cstr8 and CutField do string work, the process helpers look up
' running processes through System.Diagnostics, and ClearForm, LockForm and UnlockForm recurse
' through a control tree, choosing controls by their three-letter name prefix. The structures only
' lay out memory for native calls. FitsCollection keeps a dictionary and a list in step, so one
' item can be read by lowercased key or by insertion position.
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Text.Encoding
Imports System.Runtime.InteropServices

Partial Module bmBase

#Region "Các hàm"

    ''' <summary>
    ''' Builds an eight-position string, one character per decimal digit, left-padded with the zero
    ''' form. For example, 305 gives "305", so five pad characters come first, then three digit
    ''' characters. A minus sign counts toward the length but matches no Case, so it adds nothing.
    ''' More than eight characters makes the pad count negative, and New String throws.
    ''' </summary>
    Public Function Num2Cstr8(ByVal piNum As Integer) As String
        Dim lsNum, lsTmp, lsMid As String

        lsNum = piNum
        lsTmp = "" : lsMid = ""

        lsTmp = New String(_T("零", ""), 8 - Len(lsNum))
        For lI = 1 To Len(lsNum)
            lsMid = Mid(lsNum, lI, 1)
            Select Case lsMid
                Case "1"
                    lsTmp = lsTmp & _T("壹", "")
                Case "2"
                    lsTmp = lsTmp & _T("貳", "")
                Case "3"
                    lsTmp = lsTmp & _T("參", "")
                Case "4"
                    lsTmp = lsTmp & _T("肆", "")
                Case "5"
                    lsTmp = lsTmp & _T("伍", "")
                Case "6"
                    lsTmp = lsTmp & _T("陸", "")
                Case "7"
                    lsTmp = lsTmp & _T("柒", "")
                Case "8"
                    lsTmp = lsTmp & _T("捌", "")
                Case "9"
                    lsTmp = lsTmp & _T("玖", "")
                Case "0"
                    lsTmp = lsTmp & _T("零", "")
            End Select


        Next
        Num2Cstr8 = lsTmp
    End Function

    ''' <summary>
    ''' Kills every process whose name matches. It returns True only when the lookup and every Kill
    ''' succeed. Any exception goes to ErrorProc and leaves False.
    ''' </summary>
    Public Function KillProcessFS(ByVal psFileName As String) As Boolean
        On Error GoTo L1
        Dim lsName, sChk As String
        lsName = "" : sChk = ""

        KillProcessFS = False

        For Each lProcess As Process In Process.GetProcessesByName(psFileName)
            lProcess.Kill()
        Next
        KillProcessFS = True
L0:
        On Error GoTo 0
        Exit Function
L1:
        Call ErrorProc("KillProcessFS")
        Resume L0
    End Function


    ''' <summary>
    ''' Checks for an exact process-name match first. Failing that, it scans all processes for a
    ''' case-insensitive substring in the window title or the process name, writing each one to the
    ''' console. An exception while reading any process ends the scan with False.
    ''' </summary>
    Public Function IsProcessRunning(ByVal FileName As String) As Boolean
        On Error GoTo L1
        Dim lsName As String
        Dim lProcess As Process

        IsProcessRunning = False
        lsName = FileName
        If Not System.Diagnostics.Process.GetProcessesByName(lsName).Length <= 0 Then
            IsProcessRunning = True
            Exit Function
        End If
        For Each lProcess In Process.GetProcesses
            Console.WriteLine("MainWindowTitle=>" & lProcess.MainWindowTitle)
            Console.WriteLine("=>" & lProcess.ProcessName)
            If InStr(lProcess.MainWindowTitle, lsName, CompareMethod.Text) > 0 Then _
                IsProcessRunning = True : Exit Function
            If InStr(lProcess.ProcessName, lsName, CompareMethod.Text) > 0 Then _
                IsProcessRunning = True : Exit Function

        Next
L0:
        On Error GoTo 0
        Exit Function
L1:
        Call ErrorProc("IsProcessRunning")
        Resume L0
    End Function

    Public Sub ListProcessRunning()
        On Error GoTo L1
        Dim lProcess As Process

        For Each lProcess In Process.GetProcesses
            Console.WriteLine("ProcessName=>" & lProcess.ProcessName)
        Next
L0:
        On Error GoTo 0
        Exit Sub
L1:
        Call ErrorProc("ListProcessRunning")
        Resume L0
    End Sub


    ''' <summary>
    ''' Cuts by bytes in the system default ANSI code page, not by characters, so a double-byte
    ''' character takes two positions. piStart is 1-based. A range past the end throws, since there
    ''' is no error handler. A piLen of 0 gives an empty array and an empty result.
    ''' </summary>
    Public Function CutField(ByVal psText As String, ByVal piStart As Integer, ByVal piLen As Integer) As String
        Dim lsChr() As Byte, lsTemp() As Byte, lii As Integer
        If psText = "" Then CutField = "" : Exit Function
        Dim lsStr() As Byte

        lsStr = Unicode.GetBytes(psText)
        lsChr = System.Text.Encoding.Convert(Unicode, [Default], lsStr)
        ReDim lsTemp(piLen - 1)

        For lii = 0 To piLen - 1
            lsTemp(lii) = lsChr(piStart + lii - 1)
        Next
        lsStr = System.Text.Encoding.Convert([Default], Unicode, lsTemp)

        CutField = Unicode.GetString(lsStr)
    End Function

    ''' <summary>
    ''' Only controls prefixed "txt" or "cbo" are blanked. The recursion enters every control that
    ''' has children, whatever its prefix, so nested panels and group boxes are cleared as well.
    ''' </summary>
    Public Sub ClearForm(ByRef container As Control)
        On Error GoTo L1
        Dim lobj As Control
        For Each lobj In container.Controls
            Select Case LeftFS(lobj.Name, 3)
                Case "txt", "cbo"
                    lobj.Text = ""
            End Select
            If lobj.Controls.Count > 0 Then ClearForm(lobj)
        Next lobj
L0:
        On Error GoTo 0
        Exit Sub
L1:
        Call ErrorProc("ClearForm")
        Resume L0
    End Sub

    ''' <summary>
    ''' Disables check and option controls. It also disables text and combo controls and greys them,
    ''' recursing into every container.
    ''' </summary>
    Public Sub LockForm(ByRef container As Control)
        On Error GoTo L1
        Dim lobj As Control
        For Each lobj In container.Controls
            Select Case LeftFS(lobj.Name, 3)
                Case "chk", "opt"
                    lobj.Enabled = False
                Case "txt", "cbo"
                    lobj.Enabled = False
                    lobj.BackColor = Color.WhiteSmoke
            End Select
            If lobj.Controls.Count > 0 Then LockForm(lobj)
        Next lobj
L0:
        On Error GoTo 0
        Exit Sub
L1:
        Call ErrorProc("LockForm")
        Resume L0
    End Sub

    ''' <summary>
    ''' TabStop marks which controls may be edited. Text and combo controls without TabStop stay
    ''' disabled and grey, and the others are enabled with the edit colour. Check and option
    ''' controls without TabStop are left as they are, not disabled.
    ''' </summary>
    Public Sub UnlockForm(ByRef container As Control)
        On Error GoTo L1
        Dim lobj As Control
        For Each lobj In container.Controls
            Select Case LeftFS(lobj.Name, 3)
                Case "chk", "opt"
                    If lobj.TabStop Then lobj.Enabled = True
                Case "txt", "cbo"
                    If Not lobj.TabStop Then
                        lobj.Enabled = False
                        lobj.BackColor = Color.WhiteSmoke
                    Else
                        lobj.Enabled = True
                        lobj.BackColor = Color.LemonChiffon
                    End If
            End Select
            If lobj.Controls.Count > 0 Then UnlockForm(lobj)
        Next lobj
L0:
        On Error GoTo 0
        Exit Sub
L1:
        Call ErrorProc("UnlockForm")
        Resume L0
    End Sub


#End Region

#Region "Hàm autoupdate"

    ''' <summary>
    ''' Holds the low and high 32-bit halves of a Win32 64-bit file time.
    ''' </summary>
    Private Structure FILETIME
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Mirrors the Win32 find-data layout field by field. The two strings are marshalled as
    ''' fixed-length inline character buffers, so their SizeConst values must match the native
    ''' sizes.
    ''' </summary>
    Private Structure WIN32_FIND_DATA
        Public dwFileAttributes As Integer
        Public ftCreationTime As FILETIME
        Public ftLastAccessTime As FILETIME
        Public ftLastWriteTime As FILETIME
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> _
        Public cFileName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> _
        Public cAlternate As String
    End Structure


    ''' <summary>
    ''' Win32 serial port settings. fBitFields packs the flag bits into one Integer, and Win32
    ''' expects DCBlength to be set to the structure size before the call.
    ''' </summary>
    Private Structure DCB
        Public DCBlength As Integer
        Public BaudRate As Integer
        Public fBitFields As Integer
        Public wReserved As Short
        Public XonLim As Short
        Public XoffLim As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Byte
        Public XoffChar As Byte
        Public ErrorChar As Byte
        Public EofChar As Byte
        Public EvtChar As Byte
        Public wReserved1 As Short
    End Structure

    ''' <summary>
    ''' Win32 serial timeouts in milliseconds. Each total is the constant plus the multiplier times
    ''' the byte count.
    ''' </summary>
    Private Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As Integer
        Public ReadTotalTimeoutMultiplier As Integer
        Public ReadTotalTimeoutConstant As Integer
        Public WriteTotalTimeoutMultiplier As Integer
        Public WriteTotalTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' Document information for the Win32 spooler, passed as Unicode string pointers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure DOCINFOW
        <MarshalAs(UnmanagedType.LPWStr)> Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pDataType As String
    End Structure


#End Region

    ''' <summary>
    ''' OTHER is 0, so a DBTYPE variable that has not been set reads as OTHER.
    ''' </summary>
    Public Enum DBTYPE As Integer
        MSSQL = 1
        MDB = 2
        POSTGRES = 3
        SQLITE = 4
        OTHER = 0
    End Enum

End Module

Public Class RoundButton
    Inherits Button

    ''' <summary>
    ''' FlatStyle Flat with BorderSize 0 removes the rectangular border that would otherwise show
    ''' around the elliptical region.
    ''' </summary>
    Public Sub New()
        Me.Width = 40
        Me.Height = 40
        Me.BackColor = Color.White
        Me.FlatAppearance.BorderSize = 0
        Me.FlatStyle = FlatStyle.Flat
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Refreshes on resize, so Paint runs again and rebuilds the region for the new size.
    ''' </summary>
    Private Sub RoundButton_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Clips the button to an ellipse filling its bounds, replacing the region on each paint. The
    ''' path can be disposed once the Region has been built from it.
    ''' </summary>
    Private Sub RoundButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        Dim grPath As New GraphicsPath
        With grPath
            .AddEllipse(New Rectangle(0, 0, Me.Width, Me.Height))
        End With
        Me.Region = New Region(grPath)
        grPath.Dispose()
    End Sub
End Class

''' <summary>
''' The dictionary and the list must always hold the same items. Only AddItem and the setter add
''' items, so keep both in step when changing either.
''' </summary>
Public Class FitsCollection(Of T)
    Private _dict As Dictionary(Of String, T)
    Private _list As List(Of T)
    Public Sub New()
        _dict = New Dictionary(Of String, T)
        _list = New List(Of T)
    End Sub

    Public Sub Clear()
        _dict.Clear()
        _list.Clear()
    End Sub

    ''' <summary>
    ''' Keys are lowercased before each lookup, so "Name" and "NAME" reach the same item. A missing
    ''' key returns the default of T. Setting a new key appends it; setting an existing key replaces
    ''' it in both stores. IndexOf finds the first list entry equal to the old value, so when one
    ''' value sits under several keys, the earliest entry is the one replaced.
    ''' </summary>
    Default Public Property Item(ByVal psKey As String) As T
        Get
            psKey = psKey.ToLower()
            If _dict.ContainsKey(psKey) Then Return _dict(psKey)
            Return Nothing
        End Get
        Set(value As T)
            psKey = psKey.ToLower()
            If _dict.ContainsKey(psKey) Then
                _list(_list.IndexOf(_dict(psKey))) = value
                _dict(psKey) = value
            Else
                AddItem(psKey, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' An index out of range returns the default of T instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As T
        Get
            If piIndex < 0 OrElse piIndex >= _list.Count Then Return Nothing
            Return _list(piIndex)
        End Get
    End Property

    ''' <summary>
    ''' A duplicate key is ignored silently, so neither store changes. Use the indexer to replace a
    ''' value.
    ''' </summary>
    Public Sub AddItem(ByVal psKey As String, ByRef pItem As T)
        psKey = psKey.ToLower()
        If Not _dict.ContainsKey(psKey) Then
            _dict.Add(psKey, pItem)
            _list.Add(pItem)
        End If
    End Sub

    ''' <summary>
    ''' Exposes the live dictionary keys, all lowercased. Their order is not promised to match list
    ''' positions.
    ''' </summary>
    Public ReadOnly Property Keys As Dictionary(Of String, T).KeyCollection
        Get
            Return _dict.Keys
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    ''' <summary>
    ''' A null key throws in ToLower.
    ''' </summary>
    Public Function ContainsKey(ByVal psKey As String) As Boolean
        Return _dict.ContainsKey(psKey.ToLower())
    End Function
End Class

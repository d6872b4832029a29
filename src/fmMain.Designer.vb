<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmMain
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmMain))
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.fgCommand = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.cmdHostIP = New System.Windows.Forms.Button()
        Me.cmdPort = New System.Windows.Forms.Button()
        Me.txtHostIP = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.cmdExecute = New System.Windows.Forms.Button()
        Me.cmdSaveFile = New System.Windows.Forms.Button()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdLoadFile = New System.Windows.Forms.Button()
        Me.cmdExecuteAll = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.cmdSaveNewFile = New System.Windows.Forms.Button()
        Me.cmdTest9100 = New System.Windows.Forms.Button()
        Me.chkUTF8Mode = New System.Windows.Forms.CheckBox()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgCommand, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fgCommand
        '
        Me.fgCommand.AutoResize = True
        Me.fgCommand.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.XpThemes
        Me.fgCommand.ColumnInfo = "10,1,0,0,0,130,Columns:"
        Me.fgCommand.Editable = C1.Win.C1FlexGrid.Classic.EditableSettings.flexEDKbdMouse
        Me.fgCommand.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.flexExNone
        Me.fgCommand.ExtendLastCol = True
        Me.fgCommand.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Heavy
        Me.fgCommand.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgCommand.Location = New System.Drawing.Point(16, 228)
        Me.fgCommand.Name = "fgCommand"
        Me.fgCommand.NodeClosedPicture = Nothing
        Me.fgCommand.NodeOpenPicture = Nothing
        Me.fgCommand.OutlineCol = -1
        Me.fgCommand.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionListBox
        Me.fgCommand.Size = New System.Drawing.Size(844, 210)
        Me.fgCommand.StyleInfo = resources.GetString("fgCommand.StyleInfo")
        Me.fgCommand.TabIndex = 0
        Me.fgCommand.TreeColor = System.Drawing.Color.DarkGray
        Me.fgCommand.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'cmdHostIP
        '
        Me.cmdHostIP.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdHostIP.Location = New System.Drawing.Point(16, 13)
        Me.cmdHostIP.Name = "cmdHostIP"
        Me.cmdHostIP.Size = New System.Drawing.Size(105, 27)
        Me.cmdHostIP.TabIndex = 1
        Me.cmdHostIP.Text = "伺服器IP"
        Me.cmdHostIP.UseVisualStyleBackColor = True
        '
        'cmdPort
        '
        Me.cmdPort.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdPort.Location = New System.Drawing.Point(327, 13)
        Me.cmdPort.Name = "cmdPort"
        Me.cmdPort.Size = New System.Drawing.Size(91, 27)
        Me.cmdPort.TabIndex = 2
        Me.cmdPort.Text = "通訊埠"
        Me.cmdPort.UseVisualStyleBackColor = True
        '
        'txtHostIP
        '
        Me.txtHostIP.Location = New System.Drawing.Point(127, 13)
        Me.txtHostIP.Name = "txtHostIP"
        Me.txtHostIP.Size = New System.Drawing.Size(187, 27)
        Me.txtHostIP.TabIndex = 3
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(424, 13)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(77, 27)
        Me.txtPort.TabIndex = 4
        '
        'txtResult
        '
        Me.txtResult.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResult.Location = New System.Drawing.Point(18, 52)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(842, 166)
        Me.txtResult.TabIndex = 5
        '
        'cmdExecute
        '
        Me.cmdExecute.Location = New System.Drawing.Point(619, 460)
        Me.cmdExecute.Name = "cmdExecute"
        Me.cmdExecute.Size = New System.Drawing.Size(91, 38)
        Me.cmdExecute.TabIndex = 6
        Me.cmdExecute.Text = "執行指令"
        Me.cmdExecute.UseVisualStyleBackColor = True
        '
        'cmdSaveFile
        '
        Me.cmdSaveFile.Location = New System.Drawing.Point(240, 460)
        Me.cmdSaveFile.Name = "cmdSaveFile"
        Me.cmdSaveFile.Size = New System.Drawing.Size(91, 38)
        Me.cmdSaveFile.TabIndex = 7
        Me.cmdSaveFile.Text = "指令存檔"
        Me.cmdSaveFile.UseVisualStyleBackColor = True
        '
        'cmdExit
        '
        Me.cmdExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdExit.Location = New System.Drawing.Point(719, 460)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(91, 38)
        Me.cmdExit.TabIndex = 8
        Me.cmdExit.Text = "離開"
        Me.cmdExit.UseVisualStyleBackColor = False
        '
        'cmdLoadFile
        '
        Me.cmdLoadFile.Location = New System.Drawing.Point(46, 460)
        Me.cmdLoadFile.Name = "cmdLoadFile"
        Me.cmdLoadFile.Size = New System.Drawing.Size(91, 38)
        Me.cmdLoadFile.TabIndex = 9
        Me.cmdLoadFile.Text = "載入指令檔"
        Me.cmdLoadFile.UseVisualStyleBackColor = True
        '
        'cmdExecuteAll
        '
        Me.cmdExecuteAll.Location = New System.Drawing.Point(487, 460)
        Me.cmdExecuteAll.Name = "cmdExecuteAll"
        Me.cmdExecuteAll.Size = New System.Drawing.Size(126, 38)
        Me.cmdExecuteAll.TabIndex = 10
        Me.cmdExecuteAll.Text = "執行全部指令"
        Me.cmdExecuteAll.UseVisualStyleBackColor = True
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(363, 460)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(91, 38)
        Me.cmdAdd.TabIndex = 11
        Me.cmdAdd.Text = "新增指令"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'cmdSaveNewFile
        '
        Me.cmdSaveNewFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSaveNewFile.Location = New System.Drawing.Point(143, 460)
        Me.cmdSaveNewFile.Name = "cmdSaveNewFile"
        Me.cmdSaveNewFile.Size = New System.Drawing.Size(91, 38)
        Me.cmdSaveNewFile.TabIndex = 12
        Me.cmdSaveNewFile.Text = "另存新檔"
        Me.cmdSaveNewFile.UseVisualStyleBackColor = False
        '
        'cmdTest9100
        '
        Me.cmdTest9100.Location = New System.Drawing.Point(769, 5)
        Me.cmdTest9100.Name = "cmdTest9100"
        Me.cmdTest9100.Size = New System.Drawing.Size(91, 38)
        Me.cmdTest9100.TabIndex = 13
        Me.cmdTest9100.Text = "9100 Test"
        Me.cmdTest9100.UseVisualStyleBackColor = True
        '
        'chkUTF8Mode
        '
        Me.chkUTF8Mode.AutoSize = True
        Me.chkUTF8Mode.Location = New System.Drawing.Point(533, 17)
        Me.chkUTF8Mode.Name = "chkUTF8Mode"
        Me.chkUTF8Mode.Size = New System.Drawing.Size(99, 20)
        Me.chkUTF8Mode.TabIndex = 14
        Me.chkUTF8Mode.Text = "UTF8Mode"
        Me.chkUTF8Mode.UseVisualStyleBackColor = True
        '
        'fmMain
        '
        Me.C1SizerLight1.SetAutoResize(Me, True)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(872, 510)
        Me.Controls.Add(Me.chkUTF8Mode)
        Me.Controls.Add(Me.cmdTest9100)
        Me.Controls.Add(Me.cmdSaveNewFile)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.cmdExecuteAll)
        Me.Controls.Add(Me.cmdLoadFile)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.cmdSaveFile)
        Me.Controls.Add(Me.cmdExecute)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtHostIP)
        Me.Controls.Add(Me.cmdPort)
        Me.Controls.Add(Me.cmdHostIP)
        Me.Controls.Add(Me.fgCommand)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "fmMain"
        Me.Text = "TCP 伺服器測試程式"
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgCommand, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents cmdHostIP As System.Windows.Forms.Button
    Friend WithEvents cmdPort As System.Windows.Forms.Button
    Friend WithEvents txtHostIP As System.Windows.Forms.TextBox
    Friend WithEvents fgCommand As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents cmdExecute As System.Windows.Forms.Button
    Friend WithEvents cmdSaveFile As System.Windows.Forms.Button
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdLoadFile As System.Windows.Forms.Button
    Friend WithEvents cmdExecuteAll As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents cmdSaveNewFile As System.Windows.Forms.Button
    Friend WithEvents cmdTest9100 As System.Windows.Forms.Button
    Friend WithEvents chkUTF8Mode As System.Windows.Forms.CheckBox

End Class

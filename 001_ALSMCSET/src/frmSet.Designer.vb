Partial Class frmSet
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtApplicationPath As System.Windows.Forms.TextBox
    Friend WithEvents lstScreenSettings As System.Windows.Forms.ListBox
    Friend WithEvents chkResumeScreen As System.Windows.Forms.CheckBox
    Friend WithEvents cmdScreenTest As System.Windows.Forms.Button
    Friend WithEvents lblLabel1 As System.Windows.Forms.Label
    Friend WithEvents cmdRef As System.Windows.Forms.Button
    Friend WithEvents cmdExec As System.Windows.Forms.Button
    Friend WithEvents txtCurrentSetting As System.Windows.Forms.TextBox
    Friend WithEvents txtRegistrySetting As System.Windows.Forms.TextBox
    Friend WithEvents cmdUnset As System.Windows.Forms.Button
    Friend WithEvents lblLabel3 As System.Windows.Forms.Label
    Friend WithEvents lblLabel4 As System.Windows.Forms.Label
    Friend WithEvents lblLabel5 As System.Windows.Forms.Label
    Friend WithEvents lblLabel2 As System.Windows.Forms.Label
    Friend WithEvents objOpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cboDeviceName As System.Windows.Forms.ComboBox
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblLabel1 = New System.Windows.Forms.Label
        Me.txtApplicationPath = New System.Windows.Forms.TextBox
        Me.cmdRef = New System.Windows.Forms.Button
        Me.lstScreenSettings = New System.Windows.Forms.ListBox
        Me.chkResumeScreen = New System.Windows.Forms.CheckBox
        Me.lblLabel3 = New System.Windows.Forms.Label
        Me.cmdExec = New System.Windows.Forms.Button
        Me.cmdExit = New System.Windows.Forms.Button
        Me.cmdScreenTest = New System.Windows.Forms.Button
        Me.lblLabel4 = New System.Windows.Forms.Label
        Me.txtCurrentSetting = New System.Windows.Forms.TextBox
        Me.lblLabel5 = New System.Windows.Forms.Label
        Me.txtRegistrySetting = New System.Windows.Forms.TextBox
        Me.cmdUnset = New System.Windows.Forms.Button
        Me.lblLabel2 = New System.Windows.Forms.Label
        Me.cboDeviceName = New System.Windows.Forms.ComboBox
        Me.objOpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.SuspendLayout()
        '
        'lblLabel1
        '
        Me.lblLabel1.Location = New System.Drawing.Point(8, 16)
        Me.lblLabel1.Name = "lblLabel1"
        Me.lblLabel1.Size = New System.Drawing.Size(120, 16)
        Me.lblLabel1.TabIndex = 9
        Me.lblLabel1.Text = "アプリケーションファイル："
        '
        'txtApplicationPath
        '
        Me.txtApplicationPath.Location = New System.Drawing.Point(128, 16)
        Me.txtApplicationPath.Name = "txtApplicationPath"
        Me.txtApplicationPath.ReadOnly = True
        Me.txtApplicationPath.Size = New System.Drawing.Size(232, 19)
        Me.txtApplicationPath.TabIndex = 6
        Me.txtApplicationPath.Text = ""
        '
        'cmdRef
        '
        Me.cmdRef.Location = New System.Drawing.Point(368, 16)
        Me.cmdRef.Name = "cmdRef"
        Me.cmdRef.Size = New System.Drawing.Size(64, 24)
        Me.cmdRef.TabIndex = 1
        Me.cmdRef.Text = "参照..."
        '
        'lstScreenSettings
        '
        Me.lstScreenSettings.ItemHeight = 12
        Me.lstScreenSettings.Location = New System.Drawing.Point(128, 80)
        Me.lstScreenSettings.Name = "lstScreenSettings"
        Me.lstScreenSettings.Size = New System.Drawing.Size(232, 124)
        Me.lstScreenSettings.TabIndex = 2
        '
        'chkResumeScreen
        '
        Me.chkResumeScreen.Checked = True
        Me.chkResumeScreen.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkResumeScreen.Location = New System.Drawing.Point(8, 280)
        Me.chkResumeScreen.Name = "chkResumeScreen"
        Me.chkResumeScreen.Size = New System.Drawing.Size(256, 16)
        Me.chkResumeScreen.TabIndex = 13
        Me.chkResumeScreen.Text = "アプリケーション終了時に元の画面設定に戻す"
        '
        'lblLabel3
        '
        Me.lblLabel3.Location = New System.Drawing.Point(8, 80)
        Me.lblLabel3.Name = "lblLabel3"
        Me.lblLabel3.Size = New System.Drawing.Size(120, 16)
        Me.lblLabel3.TabIndex = 10
        Me.lblLabel3.Text = "実行時画面設定："
        '
        'cmdExec
        '
        Me.cmdExec.Enabled = False
        Me.cmdExec.Location = New System.Drawing.Point(248, 312)
        Me.cmdExec.Name = "cmdExec"
        Me.cmdExec.Size = New System.Drawing.Size(80, 32)
        Me.cmdExec.TabIndex = 5
        Me.cmdExec.Text = "設定"
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(344, 312)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(80, 32)
        Me.cmdExit.TabIndex = 0
        Me.cmdExit.Text = "終了"
        '
        'cmdScreenTest
        '
        Me.cmdScreenTest.Location = New System.Drawing.Point(368, 48)
        Me.cmdScreenTest.Name = "cmdScreenTest"
        Me.cmdScreenTest.Size = New System.Drawing.Size(64, 24)
        Me.cmdScreenTest.TabIndex = 3
        Me.cmdScreenTest.Text = "テスト"
        '
        'lblLabel4
        '
        Me.lblLabel4.Location = New System.Drawing.Point(8, 216)
        Me.lblLabel4.Name = "lblLabel4"
        Me.lblLabel4.Size = New System.Drawing.Size(72, 16)
        Me.lblLabel4.TabIndex = 11
        Me.lblLabel4.Text = "現在の設定："
        '
        'txtCurrentSetting
        '
        Me.txtCurrentSetting.Location = New System.Drawing.Point(128, 216)
        Me.txtCurrentSetting.Name = "txtCurrentSetting"
        Me.txtCurrentSetting.ReadOnly = True
        Me.txtCurrentSetting.Size = New System.Drawing.Size(232, 19)
        Me.txtCurrentSetting.TabIndex = 7
        Me.txtCurrentSetting.Text = ""
        '
        'lblLabel5
        '
        Me.lblLabel5.Location = New System.Drawing.Point(8, 248)
        Me.lblLabel5.Name = "lblLabel5"
        Me.lblLabel5.Size = New System.Drawing.Size(96, 16)
        Me.lblLabel5.TabIndex = 12
        Me.lblLabel5.Text = "レジストリの設定："
        '
        'txtRegistrySetting
        '
        Me.txtRegistrySetting.Location = New System.Drawing.Point(128, 248)
        Me.txtRegistrySetting.Name = "txtRegistrySetting"
        Me.txtRegistrySetting.ReadOnly = True
        Me.txtRegistrySetting.Size = New System.Drawing.Size(232, 19)
        Me.txtRegistrySetting.TabIndex = 8
        Me.txtRegistrySetting.Text = ""
        '
        'cmdUnset
        '
        Me.cmdUnset.Enabled = False
        Me.cmdUnset.Location = New System.Drawing.Point(16, 312)
        Me.cmdUnset.Name = "cmdUnset"
        Me.cmdUnset.Size = New System.Drawing.Size(80, 32)
        Me.cmdUnset.TabIndex = 4
        Me.cmdUnset.Text = "設定解除"
        '
        'lblLabel2
        '
        Me.lblLabel2.Location = New System.Drawing.Point(8, 48)
        Me.lblLabel2.Name = "lblLabel2"
        Me.lblLabel2.Size = New System.Drawing.Size(120, 16)
        Me.lblLabel2.TabIndex = 14
        Me.lblLabel2.Text = "対象デバイス："
        '
        'cboDeviceName
        '
        Me.cboDeviceName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDeviceName.Location = New System.Drawing.Point(128, 48)
        Me.cboDeviceName.Name = "cboDeviceName"
        Me.cboDeviceName.Size = New System.Drawing.Size(232, 20)
        Me.cboDeviceName.TabIndex = 15
        '
        'frmSet
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(442, 360)
        Me.ControlBox = False
        Me.Controls.Add(Me.cboDeviceName)
        Me.Controls.Add(Me.lblLabel2)
        Me.Controls.Add(Me.cmdUnset)
        Me.Controls.Add(Me.txtRegistrySetting)
        Me.Controls.Add(Me.txtCurrentSetting)
        Me.Controls.Add(Me.txtApplicationPath)
        Me.Controls.Add(Me.lblLabel5)
        Me.Controls.Add(Me.lblLabel4)
        Me.Controls.Add(Me.cmdScreenTest)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.cmdExec)
        Me.Controls.Add(Me.chkResumeScreen)
        Me.Controls.Add(Me.lstScreenSettings)
        Me.Controls.Add(Me.cmdRef)
        Me.Controls.Add(Me.lblLabel1)
        Me.Controls.Add(Me.lblLabel3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmSet"
        Me.Text = "ALSMCの設定"
        Me.ResumeLayout(False)

    End Sub

End Class

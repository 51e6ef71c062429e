''' <summary>
''' Lets the user pick a program file, then either put a launcher in its place or take it out again,
''' keeping the chosen display device and screen mode in an ini file next to that program.
''' Installing renames the target to the path from Common.strGetALSMCPath, copies this program's own
''' file to the target's original name and saves the choice through Common.intSaveConfig; removing
''' undoes those steps in reverse order. A file whose version-resource product name equals
''' Common.strThisProductName counts as an installed launcher, so intMode becomes 1 (change mode)
''' and its ini is reloaded. Display devices and their modes are enumerated into uDispDevices and
''' uDeviceModes, whose indices must stay aligned with the items of cboDeviceName and
''' lstScreenSettings, because selections are read back by list index. A test button applies the
''' selected mode for a while and then restores the mode stored in the registry.
''' </summary>
Public Class frmSet

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        '初期化 を InitializeComponent() 呼び出しの後に追加してください。

    End Sub

    ''' <summary>
    ''' Set only in cmdRef_Click from the file dialog. cmdExec and cmdUnset act on this path, while
    ''' CheckForm and ApplyForm read txtApplicationPath, which cmdRef_Click fills with the same
    ''' value.
    ''' </summary>
    Private strExeFilePath As String                            'ALSMCと組み合わせる実行ファイルのパス
    ''' <summary>
    ''' Chosen in cmdRef_Click from the product-name check and reset to 0 by InitForm. UpdateForm
    ''' uses it to set the title and to enable cmdUnset.
    ''' </summary>
    Private intMode As Integer                                  '0:新規  1:変更
    ''' <summary>
    ''' Element k is the mode shown as item k of lstScreenSettings. ApplyForm relies on this to pick
    ''' the saved mode by SelectedIndex.
    ''' </summary>
    Private uDeviceModes As ScreenResoulutionAPI.DEVMODE()      'デバイスでサポートされているモードの一覧
    ''' <summary>
    ''' Element k matches item k of cboDeviceName, so the combo's SelectedIndex is used directly as
    ''' an index into this array throughout the form.
    ''' </summary>
    Private uDispDevices As ScreenResoulutionAPI.DISPLAY_DEVICE() '接続されているディスプレイデバイスの一覧

    ''' <summary>
    ''' Result type of uSearchDevModeData. Both members are -1 when either the device or the mode is
    ''' missing; otherwise they are positions in cboDeviceName and lstScreenSettings.
    ''' </summary>
    Private Structure ComponentIndices
        Dim intDeviceListIndex As Integer                       'デバイス一覧中インデックス番号
        Dim intDispModeIndex As Integer                         '画面モード一覧中インデックス番号
    End Structure

    ''' <summary>
    ''' InitForm fills the lists and resets to new mode before UpdateForm derives the button states
    ''' from them.
    ''' </summary>
    Private Sub frmSet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitForm()
        UpdateForm()
    End Sub

    Private Sub cmdExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExec.Click
        Dim intResult As Integer
        Dim uSaR As New ScreenResoulutionAPI        '画面設定用

        ' Only checks that a file still exists at the path shown; nothing else about the input is
        ' validated.
        intResult = CheckForm()                     '入力値チェック
        If intResult <> 0 Then Exit Sub

        ' The ini file sits beside the target program, and strRenamedPath is where the real
        ' program is kept once the launcher has taken its name.
        Dim strConfigDir As String = System.IO.Path.GetDirectoryName(strExeFilePath)
        Dim strRenamedPath As String = Common.strGetALSMCPath(strExeFilePath)

        Select Case intMode
            Case 0          'ALSMC未設定  新規設定
                Try
                    ' The rename has to come first, because the copy below writes the launcher to
                    ' the target's original name. If the rename fails nothing has changed yet, so
                    ' returning is enough.
                    System.IO.File.Move(strExeFilePath, strRenamedPath)
                Catch ex As Exception
                    MsgBox("指定したアプリケーションファイルの名前が変更できません." + vbNewLine + _
                           "このファイルが使用中でないか、書き込み禁止になっていないかを確認して下さい.", _
                           MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
                    Exit Sub
                End Try

                Try
                    ' Copies this program's own file, found in the running assembly's folder, onto
                    ' the name just freed by the rename.
                    System.IO.File.Copy(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\" + Common.strThisFileName, strExeFilePath, True)
                Catch ex As Exception
                    ' Puts the target back under its own name so that a failed copy leaves the
                    ' folder as it was.
                    System.IO.File.Move(strRenamedPath, strExeFilePath)
                    MsgBox("ディスプレイ設定実行ファイルのコピーができません.", _
                           MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
                    Exit Sub
                End Try

                ' intSaveConfig receives only a path, so the settings it writes must already be in
                ' Common.uCommonConfig. That is why ApplyForm runs first.
                ApplyForm()

                ' If Common.strThisFileName were "ALSMC.exe" and the target "C:\App\game.exe",
                ' this path would be "C:\App\ALSMC_game.ini"; cmdRef and cmdUnset build the same
                ' name.
                intResult = Common.intSaveConfig(strConfigDir + "\" + _
                                                 System.IO.Path.GetFileNameWithoutExtension(Common.strThisFileName) + "_" + _
                                                 System.IO.Path.GetFileNameWithoutExtension(strExeFilePath) + _
                                                 ".ini")
                If intResult <> 0 Then
                    MsgBox("設定ファイルの作成ができません.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
                    Exit Sub
                End If

            ' Change mode leaves the files alone and only rewrites the ini with the current
            ' selection.
            Case 1          'ALSMC設定済み  設定変更
                ApplyForm()

                intResult = Common.intSaveConfig(strConfigDir + "\" + _
                                                 System.IO.Path.GetFileNameWithoutExtension(Common.strThisFileName) + "_" + _
                                                 System.IO.Path.GetFileNameWithoutExtension(strExeFilePath) + _
                                                 ".ini")
                If intResult <> 0 Then
                    MsgBox("設定ファイルの作成ができません.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
                    Exit Sub
                End If
        End Select

        MsgBox("アプリケーションの設定が完了しました", _
               MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "設定完了")

        ' Resets to new mode and clears the path, so execute and unset stay disabled until another
        ' file is chosen.
        InitForm()              '初期化
        UpdateForm()            '再表示

    End Sub

    Private Sub cmdUnset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUnset.Click
        Dim intResult As Integer

        intResult = CheckForm()     '入力値チェック
        If intResult <> 0 Then Exit Sub

        Dim strConfigDir As String = System.IO.Path.GetDirectoryName(strExeFilePath)

        'バージョンリソースをチェックして 当該アプリケーションがALSMCかを判断
        If System.Diagnostics.FileVersionInfo.GetVersionInfo(strExeFilePath).ProductName <> Common.strThisProductName Then
            ' The chosen file must be the launcher copy, because the steps below delete it.
            ' Stopping here leaves every file untouched for manual repair.
            MsgBox("ALSMCが正しく設定されていません.アプリケーションのフォルダのファイルを確認して、手動でファイルの削除・リネームを行って下さい", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Me.Close()
            Exit Sub
        End If

        '元のアプリケーションファイルの存在チェックをする
        If System.IO.File.Exists(Common.strGetALSMCPath(strExeFilePath)) = False Then
            ' Without the renamed original there is nothing to restore, so nothing is deleted.
            MsgBox("ALSMCが正しく設定されていません.アプリケーションのフォルダのファイルを確認して、手動でファイルの削除・リネームを行って下さい", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Me.Close()
            Exit Sub
        End If

        '設定ファイルの存在チェックをする
        If System.IO.File.Exists(strConfigDir + "\" + _
                                System.IO.Path.GetFileNameWithoutExtension(Common.strThisFileName) + "_" + _
                                System.IO.Path.GetFileNameWithoutExtension(strExeFilePath) + _
                                ".ini") = False Then
            ' The ini check completes the three preconditions; all of them are confirmed before
            ' the first file is touched.
            MsgBox("ALSMCが正しく設定されていません.アプリケーションのフォルダのファイルを確認して、手動でファイルの削除・リネームを行って下さい", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Me.Close()
            Exit Sub
        End If

        Try
            ' Deleting first frees the name, since File.Move throws when its destination already
            ' exists.
            System.IO.File.Delete(strExeFilePath)
        Catch ex As Exception
            MsgBox("ディスプレイ設定実行ファイルが削除できません." & vbCrLf & _
                   "このファイルが使用中でないか、書き込み禁止になっていないかを確認して下さい.", _
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Exit Sub
        End Try

        Try
            ' If this fails, the launcher is already gone and the original is still under its
            ' renamed name, so the form closes rather than going on from a half-undone state.
            System.IO.File.Move(Common.strGetALSMCPath(strExeFilePath), strExeFilePath)
        Catch ex As Exception
            MsgBox("指定したアプリケーションファイルの名前が変更できません." & vbCrLf & _
                   "手動でリネームして下さい.", _
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Me.Close()
            Exit Sub
        End Try

        Try
            ' The ini is removed last; at this point the original program is already back under
            ' its own name.
            System.IO.File.Delete(strConfigDir + "\" + _
                                    System.IO.Path.GetFileNameWithoutExtension(Common.strThisFileName) + "_" + _
                                    System.IO.Path.GetFileNameWithoutExtension(strExeFilePath) + _
                                    ".ini")
        Catch ex As Exception
            MsgBox("設定ファイルの削除ができません." & vbCrLf & _
                   "手動で削除して下さい.", _
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Me.Close()
            Exit Sub
        End Try

        MsgBox("アプリケーションの設定を元に戻しました", _
               MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "設定完了")

        InitForm()              '初期化
        UpdateForm()            '再表示

    End Sub

    ''' <summary>
    ''' Handles cmdExit despite its name; it only closes the form.
    ''' </summary>
    Private Sub cmdCancel_Exit(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Me.Close()              '終了
    End Sub

    Private Sub cmdRef_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRef.Click
        Dim intResult As Integer
        Dim uSaR As New ScreenResoulutionAPI        '画面設定用

        With objOpenFileDialog
            ' The dialog starts in this program's own folder, and RestoreDirectory puts the
            ' process's current directory back afterwards.
            .InitialDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            .Filter = "実行ファイル (*.exe;*.com)|*.exe;*.com|バッチファイル (*.bat)|*.bat|All files (*.*)|*.*"
            .FilterIndex = 1
            .Multiselect = False
            .RestoreDirectory = True

            '対象のファイルを指定する
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then

                strExeFilePath = .FileName

                'バージョンリソースをチェックして 当該アプリケーションがALSMCかを判断
                If System.Diagnostics.FileVersionInfo.GetVersionInfo(strExeFilePath).ProductName = Common.strThisProductName Then
                    ' The chosen file has the same product name as this program, so it is an
                    ' installed launcher and its saved settings are read.
                    intMode = 1     '変更モード

                    ' Runs before txtApplicationPath is updated, so the button states still
                    ' reflect the previous path until the second UpdateForm call below.
                    UpdateForm()    '再表示

                    '設定ファイル存在していれば設定読み込み
                    intResult = Common.intLoadConfig(System.IO.Path.GetDirectoryName(strExeFilePath) + "\" + _
                                                        System.IO.Path.GetFileNameWithoutExtension(Common.strThisFileName) + "_" + _
                                                        System.IO.Path.GetFileNameWithoutExtension(strExeFilePath) + _
                                                        ".ini")
                    ' When the ini cannot be loaded, intMode stays 1, so execute rewrites the ini
                    ' and unset stays available.
                    If intResult <> 0 Then
                        MsgBox("ALSMCの設定ファイルが見つかりません.新規に設定を行います.", _
                               MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
                    Else

                        Dim uDeviceMode As ScreenResoulutionAPI.DEVMODE     '指定されたデバイスモード
                        Dim uIndex As ComponentIndices                      '該当デバイス、デバイスモードのインデックス

                        ' The saved mode string is turned back into a DEVMODE and looked up among
                        ' the modes that the saved device enumerates now.
                        uDeviceMode = uSaR.StringToData(Common.uCommonConfig.strScreenMode)
                        uIndex = uSearchDevModeData(Common.uCommonConfig.strDeviceName, uDeviceMode)
                        ' uSearchDevModeData sets both members to -1 together, so this test
                        ' succeeds exactly when either lookup failed.
                        If uIndex.intDeviceListIndex = -1 And uIndex.intDispModeIndex = -1 Then
                            MsgBox("ALSMCの設定は現在のハードウエア環境では許可されていません.新規に設定を行います.", _
                                   MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
                        Else
                            ' Changing the device raises SelectedIndexChanged, which rebuilds the
                            ' mode list and clears its selection. The explicit rebuild below
                            ' covers the case where the index did not change, and the saved mode
                            ' is selected only after that so that nothing clears it.
                            cboDeviceName.SelectedIndex = uIndex.intDeviceListIndex

                            UpdateDispModeList()
                            ShowCurrentSettings()

                            ' This index is valid for the list because uSearchDevModeData
                            ' enumerated the same device in the same order as UpdateDispModeList.
                            lstScreenSettings.SelectedIndex = uIndex.intDispModeIndex

                            chkResumeScreen.Checked = Common.uCommonConfig.bResumeScreenMode
                        End If
                    End If
                Else
                    intMode = 0     '新規モード
                End If

                txtApplicationPath.Text = strExeFilePath
                UpdateForm()

            End If

        End With

    End Sub

    Private Sub cmdScreenTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdScreenTest.Click
        Dim intResult As Integer                                                        '結果
        Dim uSaR As New ScreenResoulutionAPI                                            '画面設定変更用
        Dim uDispMode As ScreenResoulutionAPI.DEVMODE = New ScreenResoulutionAPI.DEVMODE    '変更先画面設定 

        '選択されたデバイスモードを指定して画面設定変更
        intResult = uSaR.EnumDisplaySettings(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, lstScreenSettings.SelectedIndex, uDispMode)
        ' The list index doubles as the EnumDisplaySettings mode number, since both lists stop at
        ' the first failed index. dmFields marks width, height, color depth, display flags and
        ' frequency as the fields ChangeDisplaySettingsEx must apply.
        uDispMode.dmFields = ScreenResoulutionAPI.DM_BITSPERPEL Or ScreenResoulutionAPI.DM_PELSWIDTH Or ScreenResoulutionAPI.DM_PELSHEIGHT Or ScreenResoulutionAPI.DM_DISPLAYFLAGS Or ScreenResoulutionAPI.DM_DISPLAYFREQUENCY
        ' Passing no flags changes the mode without writing it to the registry, which is why the
        ' registry mode (ENUM_REGISTRY_SETTINGS) can be read back below to undo the test.
        intResult = uSaR.ChangeDisplaySettingsEx(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, uDispMode, Nothing, Nothing, Nothing)
        ' A nonzero result is a DISP_CHANGE code other than success. ShowMessage explains it, and
        ' the restore below runs anyway.
        If intResult <> 0 Then
            ShowMessage(intResult)
        Else
            ShowCurrentSettings()
            ' DoEvents repaints the form for the new mode before it is disabled. While
            ' Common.Sleep(10 * 1000) blocks, the current and registry fields show the test mode
            ' and the original side by side.
            Windows.Forms.Application.DoEvents()                '画面設定変えた時ちらつくので
            Me.Enabled = False
            Common.Sleep(10 * 1000)
            Me.Enabled = True
        End If

        '元の設定に強制的に(レジストリから)戻す
        intResult = uSaR.EnumDisplaySettings(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, ScreenResoulutionAPI.ENUM_REGISTRY_SETTINGS, uDispMode)
        ' Runs whether or not the test change succeeded. The test never wrote to the registry, so
        ' the registry mode still holds the original setting; the result of the restore is not
        ' checked.
        uDispMode.dmFields = ScreenResoulutionAPI.DM_BITSPERPEL Or ScreenResoulutionAPI.DM_PELSWIDTH Or ScreenResoulutionAPI.DM_PELSHEIGHT Or ScreenResoulutionAPI.DM_DISPLAYFLAGS Or ScreenResoulutionAPI.DM_DISPLAYFREQUENCY
        intResult = uSaR.ChangeDisplaySettingsEx(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, uDispMode, Nothing, Nothing, Nothing)
        ShowCurrentSettings()

    End Sub

    ''' <summary>
    ''' A new device makes uDeviceModes stale, so the list is rebuilt and its selection cleared.
    ''' With no mode selected, UpdateForm disables test and execute.
    ''' </summary>
    Private Sub cboDeviceName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDeviceName.SelectedIndexChanged
        UpdateDispModeList()
        ShowCurrentSettings()

        lstScreenSettings.SelectedIndex = -1                        'デバイスモードの選択を解除
        UpdateForm()
    End Sub

    Private Sub lstScreenSettings_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstScreenSettings.SelectedIndexChanged
        UpdateForm()
    End Sub

    ''' <summary>
    ''' Rebuilds the device list and the first device's mode list and returns the form to new mode
    ''' with an empty path. It runs on load and again after each successful execute or unset.
    ''' </summary>
    Private Sub InitForm()
        Dim intResult As Integer                                    '結果
        Dim uSaR As New ScreenResoulutionAPI                        '画面設定用
        Dim uDispMode As ScreenResoulutionAPI.DEVMODE               '画面設定用
        Dim uAdapter As ScreenResoulutionAPI.DISPLAY_DEVICE = Nothing   'ディスプレイアダプタ情報
        Dim i As Integer

        uDispMode = Nothing

        intMode = 0                                                 '新規モード
        chkResumeScreen.Checked = True                              'アプリケーション終了時に戻す

        Me.Text = "ALSMCの設定"

        Me.txtApplicationPath.Clear()               'アプリケーションファイルテキストボックスの内容を消去

        '存在するデバイスの一覧を取得し表示
        i = 0
        ' ReDim to -1 leaves an empty array with upper bound -1, so the first append below lands
        ' at index 0.
        ReDim uDispDevices(-1)
        cboDeviceName.Items.Clear()

        Do
            ' cbSize has to be set before each call so that the API fills the structure. The loop
            ' ends at the first index for which the API returns 0.
            uAdapter.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(uAdapter)
            intResult = uSaR.EnumDisplayDevices(Nothing, i, uAdapter, Nothing)
            If intResult Then
                ' With two devices, the calls for i = 0 and 1 append at indices 0 and 1, and the
                ' call for i = 2 returns 0 and ends the loop, leaving two aligned entries here and
                ' in the combo.
                ReDim Preserve uDispDevices(uDispDevices.GetUpperBound(0) + 1)
                uDispDevices(uDispDevices.GetUpperBound(0)) = uAdapter
                cboDeviceName.Items.Add(uAdapter.DeviceString)
            End If
            i = i + 1
        Loop Until intResult = 0

        ' If the index changes, this raises SelectedIndexChanged, which already builds the mode
        ' list; the loop below builds it again for the same device.
        cboDeviceName.SelectedIndex = 0     '最初のデバイスを選択

        '選択されたデバイスでサポートされている画面モードを取得し表示
        i = 0
        ReDim uDeviceModes(-1)
        lstScreenSettings.Items.Clear()

        Do
            intResult = uSaR.EnumDisplaySettings(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, i, uDispMode)   'デバイスがサポートしているモードを列挙
            If intResult Then
                ReDim Preserve uDeviceModes(uDeviceModes.GetUpperBound(0) + 1)             '新たに見つかったデバイスモードを記録
                uDeviceModes(uDeviceModes.GetUpperBound(0)) = uDispMode                    '新たに見つかったデバイスモードを記録

                ' A 1024×768, 32-bit, 60 Hz mode appears as "1024×768ピクセル", "32ビット" and "60Hz"
                ' separated by tabs.
                lstScreenSettings.Items.Add(uDispMode.dmPelsWidth & "×" & uDispMode.dmPelsHeight & "ピクセル" & vbTab & _
                                            uDispMode.dmBitsPerPel & "ビット" & vbTab & _
                                            uDispMode.dmDisplayFrequency & "Hz")
            End If
            i = i + 1
        Loop Until intResult = 0

        ShowCurrentSettings()                                       '現在の画面設定を表示する

    End Sub

    ''' <summary>
    ''' Test needs only a selected mode; execute also needs a path; unset needs a path and change
    ''' mode.
    ''' </summary>
    Private Sub UpdateForm()
        If txtApplicationPath.Text <> "" Then
            If lstScreenSettings.SelectedIndex <> -1 Then           '何か選択されている時だけ設定ボタンは有効
                cmdScreenTest.Enabled = True
                cmdExec.Enabled = True
            Else
                cmdScreenTest.Enabled = False
                cmdExec.Enabled = False
            End If

            Select Case intMode
                Case 0
                    Me.Text = "ALSMCの設定" & " -新規設定-"
                    cmdUnset.Enabled = False
                Case 1
                    Me.Text = "ALSMCの設定" & " -変更-"
                    cmdUnset.Enabled = True
            End Select
        Else
            If lstScreenSettings.SelectedIndex <> -1 Then           '何か選択されている時だけ設定ボタンは有効
                cmdScreenTest.Enabled = True
            Else
                cmdScreenTest.Enabled = False
            End If
            cmdUnset.Enabled = False
            cmdExec.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when a file exists at the path in txtApplicationPath; otherwise it shows a message
    ''' and returns -1. An empty path counts as missing.
    ''' </summary>
    Private Function CheckForm() As Integer     'OKならゼロ 否則エラー
        If System.IO.File.Exists(txtApplicationPath.Text) = False Then
            MsgBox("指定したアプリケーションのファイルが見つかりません", _
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Copies the selection into the shared Common.uCommonConfig. The stored program path is the
    ''' renamed original, not the launcher's path. Both list selections must be valid, which
    ''' UpdateForm ensures by enabling execute only when a mode is selected.
    ''' </summary>
    Private Sub ApplyForm()
        Dim uSaR As New ScreenResoulutionAPI        '画面設定用

        Common.uCommonConfig.strExeFilePath = Common.strGetALSMCPath(txtApplicationPath.Text)
        Common.uCommonConfig.strDeviceName = uDispDevices(cboDeviceName.SelectedIndex).DeviceName
        Common.uCommonConfig.strScreenMode = uSaR.DataToString(uDeviceModes(lstScreenSettings.SelectedIndex))
        Common.uCommonConfig.bResumeScreenMode = chkResumeScreen.Checked
    End Sub

    ''' <summary>
    ''' Rebuilds uDeviceModes and the list together for the selected device, so their indices stay
    ''' aligned; this is the same loop InitForm runs.
    ''' </summary>
    Private Sub UpdateDispModeList()
        Dim intResult As Integer                                        '結果
        Dim uSaR As New ScreenResoulutionAPI                            '画面設定用
        Dim uDispMode As ScreenResoulutionAPI.DEVMODE = New ScreenResoulutionAPI.DEVMODE   '画面設定用

        '選択されたデバイスでサポートされている画面モードを取得し表示
        Dim i As Integer = 0
        ReDim uDeviceModes(-1)
        lstScreenSettings.Items.Clear()

        Do
            intResult = uSaR.EnumDisplaySettings(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, i, uDispMode)   'デバイスがサポートしているモードを列挙
            If intResult Then
                ReDim Preserve uDeviceModes(uDeviceModes.GetUpperBound(0) + 1)                                          '新たに見つかったデバイスモードを記録
                uDeviceModes(uDeviceModes.GetUpperBound(0)) = uDispMode                    '新たに見つかったデバイスモードを記録

                lstScreenSettings.Items.Add(uDispMode.dmPelsWidth & "×" & uDispMode.dmPelsHeight & "ピクセル" & vbTab & _
                                            uDispMode.dmBitsPerPel & "ビット" & vbTab & _
                                            uDispMode.dmDisplayFrequency & "Hz")
            End If
            i = i + 1
        Loop Until intResult = 0
    End Sub

    ''' <summary>
    ''' Finds the device by DeviceName, then re-enumerates that device's modes and compares each one
    ''' with uDeviceMode using structure Equals, so every field must match. For example, a device in
    ''' position 1 whose third mode matches gives indices 1 and 2.
    ''' </summary>
    Private Function uSearchDevModeData(ByVal strDeviceName As String, ByVal uDeviceMode As ScreenResoulutionAPI.DEVMODE) As ComponentIndices
        Dim bDevFind As Boolean = False                                         '該当デバイス見つかったかフラグ
        Dim bModeFind As Boolean = False                                        '該当デバイスモード見つかったかフラグ
        Dim i As Integer
        Dim intResult As Integer
        Dim uDispMode As ScreenResoulutionAPI.DEVMODE = Nothing                 '画面設定用

        ' Exit For keeps i at the matching position, and that position becomes the device index.
        For i = 0 To uDispDevices.GetUpperBound(0)                              '見つかったデバイスと
            If uDispDevices(i).DeviceName = strDeviceName Then                  '該当デバイスを比較し一致があれば
                bDevFind = True                                                 'フラグON
                Exit For
            End If
        Next i

        '該当デバイスが見つからない時
        If bDevFind = False Then
            uSearchDevModeData.intDeviceListIndex = -1
            uSearchDevModeData.intDispModeIndex = -1
            Exit Function
        End If
        '該当するデバイス発見した時
        uSearchDevModeData.intDeviceListIndex = i

        'i = 該当デバイスのインデックス番号
        Dim uDeviceModesP As ScreenResoulutionAPI.DEVMODE()          '選択された該当デバイスのサポート中の画面設定一覧

        Dim j As Integer = 0
        ReDim uDeviceModesP(-1)
        Do                                                                  'デバイスでサポートされている画面モードの一覧を取得
            ' Uses a local array, so uDeviceModes, which belongs to the device currently shown, is
            ' left unchanged.
            intResult = ScreenResoulutionAPI.EnumDisplaySettings(strDeviceName, j, uDispMode)
            If intResult Then
                ReDim Preserve uDeviceModesP(uDeviceModesP.GetUpperBound(0) + 1)
                uDeviceModesP(uDeviceModesP.GetUpperBound(0)) = uDispMode
            End If
            j = j + 1
        Loop Until intResult = 0

        ' Exit For keeps j at the first equal mode; if two modes compare equal, the earlier one
        ' wins.
        For j = 0 To uDeviceModesP.GetUpperBound(0)                             '見つかったデバイスモードと
            If uDeviceModesP(j).Equals(uDeviceMode) Then                        '該当デバイスモードを比較し一致があれば
                bModeFind = True                                                'フラグON
                Exit For
            End If
        Next j

        '該当デバイスモードが見つからない時
        If bModeFind = False Then
            uSearchDevModeData.intDeviceListIndex = -1
            uSearchDevModeData.intDispModeIndex = -1
            Exit Function
        End If
        '該当デバイスモード発見した時
        uSearchDevModeData.intDispModeIndex = j

    End Function

    ''' <summary>
    ''' Shows both the mode in use and the mode stored in the registry for the selected device; the
    ''' two differ while a test mode is active. Neither API result is checked.
    ''' </summary>
    Private Sub ShowCurrentSettings()
        Dim intResult As Integer                                    '結果
        Dim uSaR As New ScreenResoulutionAPI                        '画面設定用
        Dim uDispMode As ScreenResoulutionAPI.DEVMODE = New ScreenResoulutionAPI.DEVMODE '画面設定用 

        '現在の画面設定を取得し表示する
        intResult = uSaR.EnumDisplaySettings(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, ScreenResoulutionAPI.ENUM_CURRENT_SETTINGS, uDispMode)
        txtCurrentSetting.Text = uDispMode.dmPelsWidth & "×" & uDispMode.dmPelsHeight & " " & uDispMode.dmBitsPerPel & "ビット " & uDispMode.dmDisplayFrequency & "Hz"
        'レジストリの画面設定を取得し表示する
        intResult = uSaR.EnumDisplaySettings(uDispDevices(cboDeviceName.SelectedIndex).DeviceName, ScreenResoulutionAPI.ENUM_REGISTRY_SETTINGS, uDispMode)
        txtRegistrySetting.Text = uDispMode.dmPelsWidth & "×" & uDispMode.dmPelsHeight & " " & uDispMode.dmBitsPerPel & "ビット " & uDispMode.dmDisplayFrequency & "Hz"
    End Sub

    ''' <summary>
    ''' Turns a ChangeDisplaySettingsEx result into a message; codes not listed here show nothing.
    ''' </summary>
    Private Sub ShowMessage(ByVal lngCode As Integer)
        Select Case lngCode
            Case ScreenResoulutionAPI.DISP_CHANGE_SUCCESSFUL ' The settings change was successful.
                MsgBox("設定を変更しました", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "正常終了")
            Case ScreenResoulutionAPI.DISP_CHANGE_RESTART ' The computer must be restarted in order for the graphics mode to work.
                MsgBox("設定を反映するためには再起動が必要となりますので、このモードは使えません", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "注意")
            Case ScreenResoulutionAPI.DISP_CHANGE_FAILED ' The display driver failed the specified graphics mode.
                MsgBox("画面設定の変更に失敗しました", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Case ScreenResoulutionAPI.DISP_CHANGE_BADMODE ' The graphics mode is not supported.
                MsgBox("不正なモードです", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Case ScreenResoulutionAPI.DISP_CHANGE_NOTUPDATED ' Unable to write settings to the registry.
                MsgBox("レジストリの書き込みに失敗しました", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Case ScreenResoulutionAPI.DISP_CHANGE_BADFLAGS ' An invalid set of flags was passed in.
                MsgBox("不正なフラグが指定されました", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
            Case ScreenResoulutionAPI.DISP_CHANGE_BADPARAM ' An invalid parameter was passed in. This can include an invalid flag or combination of flags.
                MsgBox("不正なパラメータが指定されました", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "エラー")
        End Select
    End Sub


End Class

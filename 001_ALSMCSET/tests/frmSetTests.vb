<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Expects two adapters, the first listing four modes and the second three. Parallel runs are
''' turned off for the assembly because every test shares Common.uCommonConfig, the open forms that
''' Dialogs scans, and the ALSMC.exe in the base folder.
''' </summary>
Public Class frmSetTests

    ''' <summary>
    ''' Text that frmSet shows for the first adapter's current and registry mode; tests that change
    ''' the mode compare against it to prove the mode was put back.
    ''' </summary>
    Private Const strRegistry1 As String = "1024×768 32ビット 60Hz"

    ''' <summary>
    ''' Leaves strDir\game.exe set up as the launcher, with the original and an ini that saved the
    ''' second adapter's second mode and no resume.
    ''' </summary>
    Private Function strSetUpLauncher(ByVal strDir As String) As String
        Dim strTarget As String = IO.Path.Combine(strDir, "game.exe")
        Dim uMode As ScreenResoulutionAPI.DEVMODE

        ' Copying ALSMC.exe under the game's name and writing the plain text to the marked name
        ' gives the layout a finished set-up leaves: the launcher in place and the original beside
        ' it.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ALSMC.exe"), strTarget)
        IO.File.WriteAllText(Common.strGetALSMCPath(strTarget), "plain")
        ' Mode index 1 of the second adapter is saved, so ChooseLauncherLoadsItsSettings expects
        ' index 1 selected in both lists.
        ScreenResoulutionAPI.EnumDisplaySettings("\\.\DISPLAY2", 1, uMode)
        Common.uCommonConfig.strExeFilePath = Common.strGetALSMCPath(strTarget)
        Common.uCommonConfig.strDeviceName = "\\.\DISPLAY2"
        Common.uCommonConfig.strScreenMode = New ScreenResoulutionAPI().DataToString(uMode)
        Common.uCommonConfig.bResumeScreenMode = False
        ' The ini is named ALSMC_ plus the target's file name, which is the name whose upper-cased
        ' header intLoadConfig accepts.
        Common.intSaveConfig(IO.Path.Combine(strDir, "ALSMC_game.ini"))
        Return strTarget
    End Function

    <Fact>
    Public Sub OpenListsAdaptersModesAndSettings()
        Using f As New frmSet
            f.Show()
            Assert.Equal({"Stand-in Display Adapter 1", "Stand-in Display Adapter 2"}, f.cboDeviceName.Items.Cast(Of String))
            Assert.Equal(0, f.cboDeviceName.SelectedIndex)
            ' Four modes for the first adapter; list items separate size, depth and rate with
            ' tabs, while the text boxes use spaces.
            Assert.Equal(4, f.lstScreenSettings.Items.Count)
            Assert.Equal("800×600ピクセル" & vbTab & "16ビット" & vbTab & "60Hz", f.lstScreenSettings.Items(1))
            Assert.Equal(strRegistry1, f.txtCurrentSetting.Text)
            Assert.Equal(strRegistry1, f.txtRegistrySetting.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SwitchAdapterListsItsModesAndClearsTheChoice()
        Using f As New frmSet
            f.Show()
            f.lstScreenSettings.SelectedIndex = 1
            ' Changing the adapter reloads its three modes and drops the earlier selection, since
            ' index 1 of the old list would now mean a different mode.
            f.cboDeviceName.SelectedIndex = 1
            Assert.Equal(3, f.lstScreenSettings.Items.Count)
            Assert.Equal(-1, f.lstScreenSettings.SelectedIndex)
            Assert.Equal("1920×1080 32ビット 60Hz", f.txtRegistrySetting.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosePlainProgramGivesNewSetup()
        Dim strTarget As String = IO.Path.Combine(Dialogs.strNewFolder(), "game.exe")
        IO.File.WriteAllText(strTarget, "plain")
        Using f As New frmSet, uDialogs As New Dialogs(strTarget)
            f.Show()
            f.cmdRef.PerformClick()
            Assert.Equal("ALSMCの設定 -新規設定-", f.Text)
            Assert.Equal(strTarget, f.txtApplicationPath.Text)
            ' Run stays off until a mode is chosen, and Undo stays off because the chosen file is
            ' not a launcher.
            Assert.False(f.cmdExec.Enabled)
            f.lstScreenSettings.SelectedIndex = 0
            Assert.True(f.cmdExec.Enabled)
            Assert.False(f.cmdUnset.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ChooseLauncherLoadsItsSettings()
        Dim strTarget As String = strSetUpLauncher(Dialogs.strNewFolder())
        Using f As New frmSet, uDialogs As New Dialogs(strTarget)
            f.Show()
            f.cmdRef.PerformClick()
            ' Only the file dialog opened, so loading the ini raised no error box.
            Assert.Equal({"Open"}, uDialogs.Captions)
            Assert.Equal("ALSMCの設定 -変更-", f.Text)
            Assert.True(f.cmdUnset.Enabled)
            Assert.Equal(1, f.cboDeviceName.SelectedIndex)
            Assert.Equal(1, f.lstScreenSettings.SelectedIndex)
            Assert.False(f.chkResumeScreen.Checked)
        End Using
    End Sub

    <Theory>
    <InlineData("missing")>
    <InlineData("unknown mode")>
    <InlineData("no mode")>
    Public Sub ChooseLauncherWithUnusableIniLeavesLists(ByVal strCase As String)
        Dim strDir As String = Dialogs.strNewFolder()
        Dim strTarget As String = strSetUpLauncher(strDir)
        Dim strIni As String = IO.Path.Combine(strDir, "ALSMC_game.ini")
        Select Case strCase
            Case "missing" : IO.File.Delete(strIni)
            ' Altering one number inside the saved mode leaves a SCREEN_MODE that matches none of
            ' the adapter's modes.
            Case "unknown mode" : IO.File.WriteAllText(strIni, IO.File.ReadAllText(strIni).Replace(";1280;720;", ";1281;720;"))
            Case "no mode" : IO.File.WriteAllLines(strIni, IO.File.ReadAllLines(strIni).Where(Function(s) Not s.StartsWith("SCREEN_MODE")))
        End Select
        Using f As New frmSet, uDialogs As New Dialogs(strTarget)
            f.Show()
            f.cmdRef.PerformClick()
            ' In each case an error box follows the file dialog, and the form falls back to the
            ' first adapter, no mode and resume checked instead of keeping partly loaded values.
            Assert.Equal({"Open", "エラー"}, uDialogs.Captions)
            Assert.Equal(0, f.cboDeviceName.SelectedIndex)
            Assert.Equal(-1, f.lstScreenSettings.SelectedIndex)
            Assert.True(f.chkResumeScreen.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub TestModeShowsItForTenSecondsThenGoesBack()
        Using f As New frmSet
            f.Show()
            f.lstScreenSettings.SelectedIndex = 1
            Dim strDuring As String = Nothing
            Dim bEnabledDuring As Boolean = True
            ' The watcher reads the form from another thread three seconds in, while PerformClick
            ' is still blocking the test thread, to catch the test mode and the disabled form
            ' mid-run.
            Dim uWatch As New Threading.Thread(Sub()
                                                   Threading.Thread.Sleep(3000)
                                                   strDuring = f.txtCurrentSetting.Text
                                                   bEnabledDuring = f.Enabled
                                               End Sub)
            Dim uClock As Stopwatch = Stopwatch.StartNew()
            uWatch.Start()
            f.cmdScreenTest.PerformClick()
            uWatch.Join()
            ' The click returns only after the ten-second trial and the restore, hence the 10 to
            ' 15 second window.
            Assert.InRange(uClock.ElapsedMilliseconds, 10000, 15000)
            Assert.Equal("800×600 16ビット 60Hz", strDuring)
            Assert.False(bEnabledDuring)
            Assert.True(f.Enabled)
            Assert.Equal(strRegistry1, f.txtCurrentSetting.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TestModeRefusedShowsItsMessage()
        Using f As New frmSet, uDialogs As New Dialogs()
            f.Show()
            ' A mode the adapter no longer offers
            f.lstScreenSettings.Items.Add("gone")
            f.lstScreenSettings.SelectedIndex = 4
            f.cmdScreenTest.PerformClick()
            Assert.Equal({"エラー"}, uDialogs.Captions)
            Assert.Equal(strRegistry1, f.txtCurrentSetting.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SetUpSwapsInLauncherAndWritesIni()
        Dim strDir As String = Dialogs.strNewFolder()
        Dim strTarget As String = IO.Path.Combine(strDir, "game.exe")
        Dim strIni As String = IO.Path.Combine(strDir, "ALSMC_game.ini")
        Dim uMode As ScreenResoulutionAPI.DEVMODE
        IO.File.WriteAllText(strTarget, "plain")
        ' The second pass starts from the launcher the first pass left behind; the checks below
        ' show the original keeps its plain text and the ini is rewritten for mode 2.
        For Each intMode As Integer In {0, 2}
            Using f As New frmSet, uDialogs As New Dialogs(strTarget)
                f.Show()
                f.cmdRef.PerformClick()
                f.cboDeviceName.SelectedIndex = 1
                f.lstScreenSettings.SelectedIndex = intMode
                f.chkResumeScreen.Checked = False
                f.cmdExec.PerformClick()
                Assert.Equal({"Open", "設定完了"}, uDialogs.Captions)
            End Using
            Assert.Equal("plain", IO.File.ReadAllText(Common.strGetALSMCPath(strTarget)))
            ' The swapped-in file is recognised by its version resource rather than by its
            ' contents.
            Assert.Equal("ALSMC", FileVersionInfo.GetVersionInfo(strTarget).ProductName)
            ScreenResoulutionAPI.EnumDisplaySettings("\\.\DISPLAY2", intMode, uMode)
            ' The ini holds exactly these five lines in this order, with EXEFILE pointing at the
            ' marked original.
            Assert.Equal({"[ALSMC_GAME.INI]", "EXEFILE=" & Common.strGetALSMCPath(strTarget), "DEVICE=\\.\DISPLAY2",
                          "SCREEN_MODE=" & New ScreenResoulutionAPI().DataToString(uMode), "RESUME_MODE=FALSE"}, IO.File.ReadAllLines(strIni))
        Next
    End Sub

    <Theory>
    <InlineData("missing target")>
    <InlineData("no launcher")>
    Public Sub SetUpRefusesMissingTargetOrLauncher(ByVal strCase As String)
        Dim strDir As String = Dialogs.strNewFolder()
        Dim strTarget As String = IO.Path.Combine(strDir, "game.exe")
        Dim strLauncher As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ALSMC.exe")
        IO.File.WriteAllText(strTarget, "plain")
        Using f As New frmSet, uDialogs As New Dialogs(strTarget)
            f.Show()
            f.cmdRef.PerformClick()
            f.lstScreenSettings.SelectedIndex = 0
            ' The failure is caused after the file and mode are chosen, so the form's own check at
            ' run time must catch it; Finally moves the launcher back because later tests copy it.
            If strCase = "missing target" Then IO.File.Delete(strTarget) Else IO.File.Move(strLauncher, strLauncher & ".away")
            Try
                f.cmdExec.PerformClick()
            Finally
                If strCase = "no launcher" Then IO.File.Move(strLauncher & ".away", strLauncher)
            End Try
            Assert.Equal({"Open", "エラー"}, uDialogs.Captions)
        End Using
        ' Nothing may be left behind: the folder keeps only the untouched target, or is empty when
        ' the target itself was deleted.
        Assert.Equal(If(strCase = "no launcher", {strTarget}, {}), IO.Directory.GetFiles(strDir))
    End Sub

    <Fact>
    Public Sub UndoPutsOriginalBack()
        Dim strDir As String = Dialogs.strNewFolder()
        Dim strTarget As String = strSetUpLauncher(strDir)
        Using f As New frmSet, uDialogs As New Dialogs(strTarget)
            f.Show()
            f.cmdRef.PerformClick()
            f.cmdUnset.PerformClick()
            Assert.Equal({"Open", "設定完了"}, uDialogs.Captions)
        End Using
        ' Undo removes the ini and puts the original back under the game's name, leaving one file.
        Assert.Equal({strTarget}, IO.Directory.GetFiles(strDir))
        Assert.Equal("plain", IO.File.ReadAllText(strTarget))
    End Sub

    <Theory>
    <InlineData("not launcher")>
    <InlineData("no original")>
    <InlineData("no ini")>
    <InlineData("original locked")>
    Public Sub UndoRefusesBrokenSetUp(ByVal strCase As String)
        Dim strDir As String = Dialogs.strNewFolder()
        Dim strTarget As String = strSetUpLauncher(strDir)
        Dim strOriginal As String = IO.Path.Combine(strDir, "game__!!ORG!!__.exe")
        Dim strIni As String = IO.Path.Combine(strDir, "ALSMC_game.ini")
        Using f As New frmSet, uDialogs As New Dialogs(strTarget)
            f.Show()
            f.cmdRef.PerformClick()
            Select Case strCase
                Case "not launcher" : IO.File.WriteAllText(strTarget, "plain")
                Case "no original" : IO.File.Delete(strOriginal)
                Case "no ini" : IO.File.Delete(strIni)
                ' chattr +i makes the original immutable, so putting it back fails; Finally clears
                ' the flag whether or not the click throws.
                Case "original locked" : Process.Start("chattr", "+i " & strOriginal).WaitForExit()
            End Select
            Dim intFiles As Integer = IO.Directory.GetFiles(strDir).Length
            Try
                f.cmdUnset.PerformClick()
            Finally
                If strCase = "original locked" Then Process.Start("chattr", "-i " & strOriginal).WaitForExit()
            End Try
            Assert.Equal({"Open", "エラー"}, uDialogs.Captions)
            ' After any refusal the form closes itself.
            Assert.True(f.IsDisposed)
            ' With the original locked the ini is expected to remain, so the ini must not be
            ' removed before the original is back; in the other cases the file count must not
            ' change.
            If strCase = "original locked" Then
                Assert.True(IO.File.Exists(strIni))
            Else
                Assert.Equal(intFiles, IO.Directory.GetFiles(strDir).Length)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindow()
        Using f As New frmSet
            f.Show()
            f.cmdExit.PerformClick()
            ' cmdExit disposes the form rather than only hiding it.
            Assert.True(f.IsDisposed)
        End Using
    End Sub

End Class

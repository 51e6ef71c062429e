''' <summary>
''' Keeps one shared Config value and stores it as a small INI-style text file: a bracketed header
''' equal to the upper-cased file name, followed by KEY=value lines. intSaveConfig writes
''' uCommonConfig out. intLoadConfig parses the file into a local copy and replaces uCommonConfig
''' only when every line parses. strGetALSMCPath derives a sibling path by inserting a marker before
''' the extension, and refuses paths that already carry it.
''' </summary>
Module Common

    '使用する関数の宣言
    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    '初期定義
    Public Const strThisProductName As String = "ALSMC"                            'プロダクト名
    Public Const strThisFileName As String = strThisProductName & ".exe"        'ファイル名
    ''' <summary>
    ''' Marker that strGetALSMCPath inserts into file names; if a path already contains it, that
    ''' path is treated as already derived.
    ''' </summary>
    Public Const strAddFileName As String = "__!!ORG!!__"                       '追加ファイル名

    Private strApplicationPath As String                                        '起動したプログラム自身の名前+PATH

    '全体用変数
    Public uCommonConfig As Config

    '関数定義
    'Config型
    Structure Config
        Dim strExeFilePath As String
        Dim strDeviceName As String
        Dim strScreenMode As String
        ''' <summary>
        ''' Saved as TRUE or FALSE, and the loader accepts only those two words, in any case.
        ''' </summary>
        Dim bResumeScreenMode As Boolean
    End Structure


    '設定を保存する
    '返り値：0=成功/-1=その他の失敗
    Public Function intSaveConfig(ByVal strPathName As String) As Integer
        Dim wFile As System.IO.StreamWriter

        Try
            ' 書き込むファイルが既に存在している場合は、上書きする
            wFile = New System.IO.StreamWriter(strPathName)

            With wFile
                ' The header comes from the file name on both save and load, so a file renamed
                ' after saving fails to load with -1.
                .WriteLine("[" & System.IO.Path.GetFileName(strPathName).ToUpper & "]")
                .WriteLine("EXEFILE=" & uCommonConfig.strExeFilePath)
                .WriteLine("DEVICE=" & uCommonConfig.strDeviceName)
                .WriteLine("SCREEN_MODE=" & uCommonConfig.strScreenMode)
                .WriteLine("RESUME_MODE=" & uCommonConfig.bResumeScreenMode.ToString.ToUpper)

                ' Closing flushes the buffered lines to disk.
                .Close()
            End With

        Catch ex As Exception
            ' If the constructor itself threw, wFile is still Nothing, so only a writer that was
            ' opened gets closed.
            If wFile IsNot Nothing Then wFile.Close()
            Return -1
        End Try

        Return 0
    End Function

    '設定を読み込む
    '返り値：0=成功/-1=その他の失敗/-2=ファイルが見つかりません
    Public Function intLoadConfig(ByVal strPathName As String) As Integer
        Dim rFile As System.IO.StreamReader
        Dim strRead As String
        Dim strData() As String
        ' Keys missing from the file leave their fields at the defaults, Nothing or False.
        Dim uTemp As Config

        '読み込み用ファイルを開く
        Try
            ' Only a missing file gives -2; other open failures, such as a missing directory, give
            ' -1.
            rFile = New System.IO.StreamReader(strPathName)
        Catch ex As System.IO.FileNotFoundException
            Return -2
        Catch ex As Exception
            Return -1
        End Try

        SyncLock rFile
            'Config開始を取得する
            Do
                Try
                    strRead = rFile.ReadLine
                Catch ex As Exception
                    rFile.Close()
                    Return -1
                End Try
            Loop While (strRead <> ("[" & System.IO.Path.GetFileName(strPathName).ToUpper & "]") And strRead IsNot Nothing)
            If strRead Is Nothing Then
                rFile.Close()
                Return -1
            End If


            'Configを読み込む
            Do
                Try
                    strRead = rFile.ReadLine
                Catch ex As Exception
                    rFile.Close()
                    Return -1
                End Try

                ' The section ends at the next bracketed line, at an empty line, or at end of
                ' file, because VB compares Nothing as equal to "".
                If (strRead Like "[[]*[]]" Or strRead = Nothing) Then Exit Do
                ' Spaces around the first "=" are dropped, e.g. "DEVICE = X" gives "DEVICE" and "X".
                strData = New System.Text.RegularExpressions.Regex(" *= *").Split(strRead, 2)
                ' A line with no "=" fails the whole load.
                If strData.Length < 2 Then
                    rFile.Close()
                    Return -1
                End If
                ' Keys are matched without regard to case, and any unknown key aborts the load;
                ' values keep their trailing spaces.
                Select Case UCase(Trim(strData(0)))
                    Case "EXEFILE"
                        uTemp.strExeFilePath = strData(1)

                    Case "DEVICE"
                        uTemp.strDeviceName = strData(1)

                    Case "SCREEN_MODE"
                        uTemp.strScreenMode = strData(1)

                    Case "RESUME_MODE"
                        Select Case strData(1).ToUpper.Trim
                            Case "TRUE"
                                uTemp.bResumeScreenMode = True
                            Case "FALSE"
                                uTemp.bResumeScreenMode = False
                            Case Else
                                rFile.Close()
                                Return -1
                        End Select

                    Case Else
                        rFile.Close()
                        Return -1

                End Select

            Loop While strRead <> Nothing

            rFile.Close()
        End SyncLock

        'すべてのデータの読み込みが成功した場合のみデータをコピー
        uCommonConfig = uTemp

        Return 0
    End Function


    ''' <summary>
    ''' Returns "" for an already-marked path or when the path methods throw. Example:
    ''' "C:\Tools\app.exe" becomes "C:\Tools\app" + marker + ".exe".
    ''' </summary>
    Public Function strGetALSMCPath(ByVal strSourcePath As String) As String

        'すでにオリジナルの場合は問答無用ではじく
        If InStr(strSourcePath, strAddFileName) Then
            Return ""
        End If

        '本物ALSMC作成
        Dim strPath As String
        Try
            strPath = System.IO.Path.GetDirectoryName(strSourcePath) & "\" & System.IO.Path.GetFileNameWithoutExtension(strSourcePath) & strAddFileName & System.IO.Path.GetExtension(strSourcePath)
        Catch ex As Exception
            strPath = ""
        End Try

        Return strPath
    End Function

End Module

''' <summary>
''' Checks Common's ini round trip and path helper on files in fresh temporary folders.
''' intSaveConfig writes the shared uCommonConfig and intLoadConfig fills that same field, returning
''' 0 on success, -1 for a refused file and -2 for a missing one.
''' </summary>
Public Class CommonTests

    ''' <summary>
    ''' A new folder per call keeps repeated names such as A.INI apart between tests.
    ''' </summary>
    Private Function strIni(ByVal strName As String, ByVal ParamArray aLines() As String) As String
        Dim strPath As String = IO.Path.Combine(Dialogs.strNewFolder(), strName)
        IO.File.WriteAllLines(strPath, aLines)
        Return strPath
    End Function

    <Fact>
    Public Sub SaveWritesHeaderFromFileNameAndLoadReadsItBack()
        Dim strDir As String = Dialogs.strNewFolder()
        Dim strPath As String = strDir & "\ALSMC_game.ini"
        Common.uCommonConfig.strExeFilePath = "a"
        Common.uCommonConfig.strDeviceName = "b"
        Common.uCommonConfig.strScreenMode = "c"
        Common.uCommonConfig.bResumeScreenMode = True
        Dim uSaved As Common.Config = Common.uCommonConfig

        Assert.Equal(0, Common.intSaveConfig(strPath))
        Assert.Equal("[ALSMC_GAME.INI]", IO.File.ReadAllLines(strPath)(0))
        Assert.Contains("RESUME_MODE=TRUE", IO.File.ReadAllLines(strPath))
        Common.uCommonConfig = Nothing
        Assert.Equal(0, Common.intLoadConfig(strPath))
        Assert.Equal(uSaved, Common.uCommonConfig)

        ' The file keeps its [ALSMC_GAME.INI] header under a new name, so the header no longer
        ' matches the file name and the load refuses it.
        IO.File.Move(strPath, strDir & "\ALSMC_other.ini")
        Assert.Equal(-1, Common.intLoadConfig(strDir & "\ALSMC_other.ini"))
    End Sub

    <Fact>
    Public Sub LoadRefusesBadValueOrUnknownKeyAndKeepsConfig()
        Common.uCommonConfig.strDeviceName = "kept"
        ' DEVICE=x comes before each bad line, and the check below shows that a refused file
        ' applies none of its keys, not even those read first.
        Assert.Equal(-1, Common.intLoadConfig(strIni("A.INI", "[A.INI]", "DEVICE=x", "RESUME_MODE=YES")))
        Assert.Equal(-1, Common.intLoadConfig(strIni("A.INI", "[A.INI]", "DEVICE=x", "SET_PRIMARY=TRUE")))
        Assert.Equal("kept", Common.uCommonConfig.strDeviceName)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("[NEXT]")>
    Public Sub SectionEndsAtBlankLineOrNextSection(ByVal strEnd As String)
        ' Spaces around the equals sign and a lower-case false are accepted, and UNKNOWN=1 after
        ' the end marker is ignored instead of refusing the file.
        Assert.Equal(0, Common.intLoadConfig(strIni("A.INI", "[A.INI]", "DEVICE = x", "RESUME_MODE=false", strEnd, "UNKNOWN=1")))
        Assert.Equal("x", Common.uCommonConfig.strDeviceName)
        Assert.False(Common.uCommonConfig.bResumeScreenMode)
    End Sub

    <Fact>
    Public Sub LoadOfMissingFileGivesMinusTwo()
        Assert.Equal(-2, Common.intLoadConfig(IO.Path.Combine(Dialogs.strNewFolder(), "none.ini")))
    End Sub

    <Fact>
    Public Sub ALSMCPathAddsMarkUnlessPresent()
        ' Mono gives the folder with "/"
        Assert.Equal("C:\dir\a__!!ORG!!__.exe", Common.strGetALSMCPath("C:\dir\a.exe").Replace("/", "\"))
        ' A path that already carries the mark gives an empty string rather than a doubled mark.
        Assert.Equal("", Common.strGetALSMCPath("C:\dir\a__!!ORG!!__.exe"))
    End Sub

End Class

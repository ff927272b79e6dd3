''' <summary>
''' Runs Installer1 with chosen parameters into a fresh temporary folder and checks the
''' ConnSettings.xml it leaves there. RunInstall returns the file's path whether or not the
''' installer wrote it, so one test reads the file in code page 1251 and the other checks that it is
''' absent.
''' </summary>
Public Class Installer1Tests
    Private Shared Function RunInstall(ByVal ParamArray args() As String) As String
        ' The folder keeps a trailing separator because the returned path is made by appending the
        ' file name directly.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        Dim installer As New ClassLibraryInstall.Installer1
        installer.Context = New InstallContext()
        installer.Context.Parameters("NAMETARGETDIR") = dir
        For Each arg As String In args
            ' Each argument needs an "=": without one, Split gives a single part and index 1
            ' throws.
            installer.Context.Parameters(arg.Split("="c)(0)) = arg.Split("="c)(1)
        Next
        installer.Install(New Hashtable)
        Return dir & "ConnSettings.xml"
    End Function

    <Fact>
    Public Sub Install_WritesSettingsInWindows1251()
        Dim file As String = RunInstall("SERVERNAME=Сервер", "BASENAME=Base", "TRASTCONN=True", "HIDEINTRAY=yes")
        Dim text As String = System.IO.File.ReadAllText(file, Encoding.GetEncoding(1251))
        Assert.Contains("encoding=""windows-1251""", text)
        Assert.Contains("<Connection ServerName=""Сервер"" BaseName=""Base"" TrastedConnection=""TRUE"" HideInTray=""FALSE"" HideWhenClosing=""FALSE"" Remind=""TRUE"" Refresh=""5"" />", text)
    End Sub

    <Fact>
    Public Sub Install_WithOnlyRemindAndRefresh_WritesNoFile()
        Dim file As String = RunInstall("REMIND=FALSE", "REFRESH=10")
        Assert.False(System.IO.File.Exists(file))
    End Sub
End Class

' Does the setup program's part for Installer1 and no more: each argument NAME=value becomes one
' of the installer's Context.Parameters, and Install is called once. The parameters are filled
' here rather than parsed by Mono's InstallContext, which keeps a leading "/" in the names and
' lower-cases the values, folder names included.
Module InstallerHost
    Sub Main(ByVal args() As String)
        Dim installer As New ClassLibraryInstall.Installer1
        installer.Context = New InstallContext()
        For Each arg As String In args
            Dim pos As Integer = arg.IndexOf("="c)
            If pos > 0 Then installer.Context.Parameters(arg.Substring(0, pos).TrimStart("/"c, "-"c)) = arg.Substring(pos + 1)
        Next
        installer.Install(New Hashtable)
    End Sub
End Module

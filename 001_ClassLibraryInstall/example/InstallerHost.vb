' Does the setup program's part for Installer1 and no more: the arguments, in the form
' NAME=value, become the installer's Context.Parameters, and Install is called once.
Module InstallerHost
    Sub Main(ByVal args() As String)
        Dim installer As New ClassLibraryInstall.Installer1
        installer.Context = New InstallContext(Nothing, args)
        installer.Install(New Hashtable)
    End Sub
End Module

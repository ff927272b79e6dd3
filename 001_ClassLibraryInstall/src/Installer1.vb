' Writes a connection settings XML file into the install folder when setup runs this installer,
' using values from the installer context parameters. Install first lets the base class run, then
' reads the parameters and fills in defaults for missing ones. It writes the file only if at least
' one of five of those values is non-empty.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Xml

<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region


    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)


        ' Each value comes from the context's parameter collection, and a key that was not passed
        ' gives Nothing.
        Dim SERVERNAME As String = Context.Parameters("SERVERNAME")
        Dim BASENAME As String = Context.Parameters("BASENAME")
        Dim NAMETARGETDIR As String = Context.Parameters("NAMETARGETDIR")
        Dim TRASTCONN As String = Context.Parameters("TRASTCONN")
        Dim HIDEINTRAY As String = Context.Parameters("HIDEINTRAY")
        Dim HIDEWHENCLOSING As String = Context.Parameters("HIDEWHENCLOSING")
        Dim REMIND As String = Context.Parameters("REMIND")
        Dim REFRESH As String = Context.Parameters("REFRESH")
        Dim SETTINGSFILENAME As String = "ConnSettings.xml"

        ' Missing values fall back to empty strings, except Refresh, which defaults to 5.
        If SERVERNAME Is Nothing Then
            SERVERNAME = ""
        End If
        If BASENAME Is Nothing Then
            BASENAME = ""
        End If
        If TRASTCONN Is Nothing Then
            TRASTCONN = ""
        End If
        If REMIND Is Nothing Then
            REMIND = ""
        End If
        If REFRESH Is Nothing Then
            REFRESH = "5"
        End If


        Dim WriteSettings As XmlTextWriter
        ' The file is skipped when the server, base, trusted-connection and both hide values are
        ' all empty, so Remind and Refresh alone never cause it to be written.
        If Len(SERVERNAME & BASENAME & TRASTCONN & HIDEINTRAY & HIDEWHENCLOSING) > 0 Then
            Try
                ' The path is a plain concatenation, so NAMETARGETDIR must already end with a
                ' separator; for example C:\App\ gives C:\App\ConnSettings.xml.
                WriteSettings = New XmlTextWriter(NAMETARGETDIR & SETTINGSFILENAME, System.Text.Encoding.GetEncoding(1251))
                WriteSettings.WriteStartDocument()
                WriteSettings.Formatting = Formatting.Indented
                WriteSettings.Indentation = 2
                WriteSettings.WriteStartElement("Settings")
                WriteSettings.WriteStartElement("Connection")
                WriteSettings.WriteAttributeString("ServerName", SERVERNAME)
                WriteSettings.WriteAttributeString("BaseName", BASENAME)
                ' Flags are compared case-insensitively: only a value equal to TRUE gives TRUE,
                ' and anything else, including empty, gives FALSE.
                WriteSettings.WriteAttributeString("TrastedConnection", IIf(UCase(TRASTCONN) = "TRUE", "TRUE", "FALSE"))
                WriteSettings.WriteAttributeString("HideInTray", IIf(UCase(HIDEINTRAY) = "TRUE", "TRUE", "FALSE"))
                WriteSettings.WriteAttributeString("HideWhenClosing", IIf(UCase(HIDEWHENCLOSING) = "TRUE", "TRUE", "FALSE"))
                ' Remind has the opposite default: only FALSE gives FALSE, so an empty or missing
                ' value becomes TRUE.
                WriteSettings.WriteAttributeString("Remind", IIf(UCase(REMIND) = "FALSE", "FALSE", "TRUE"))
                WriteSettings.WriteAttributeString("Refresh", REFRESH)
                ' Two end calls close Connection and then Settings, matching the two start calls.
                WriteSettings.WriteEndElement()
                WriteSettings.WriteEndElement()
                WriteSettings.Flush()
                WriteSettings.Close()
            Catch e As Exception
            End Try
        End If


    End Sub

End Class

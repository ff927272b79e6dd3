Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

''' <summary>
''' The program's start and the connection settings that frmMain reads.
''' </summary>
Public Module modMain
    ''' <summary>
    ''' Filled by Main before the form is created, so they are ready when it loads.
    ''' </summary>
    Public pstrConnString As String
    Public pstrServerName As String
    Public pstrDataBase As String
    Public pbulTrustConn As Boolean
    ''' <summary>
    ''' Stays Nothing when the settings ask for a trusted connection, since args is read only on the
    ''' other branch.
    ''' </summary>
    Public pstrUserName As String
    Public pstrPassword As String
    Public pstrSqlRealServerName As String
    Public pstrSqlRealDataBaseName As String
    Public pstrServerVer As String
    ''' <summary>
    ''' The major number of ProductVersion: "9.00.1399.06" gives 9.
    ''' </summary>
    Public pintServerVerNum As Integer

    ''' <summary>
    ''' Reads ConnSettings.xml, written by the installer into the program's folder; where the
    ''' connection is not trusted, the SQL login and password are the first two arguments.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim xmlSettings As New XmlDocument
        xmlSettings.Load(Path.Combine(My.Application.Info.DirectoryPath, "ConnSettings.xml"))
        ' Without a /Settings/Connection element this is Nothing, and the attribute reads below
        ' throw.
        Dim xmlConnection As XmlElement = CType(xmlSettings.SelectSingleNode("/Settings/Connection"), XmlElement)
        pstrServerName = xmlConnection.GetAttribute("ServerName")
        pstrDataBase = xmlConnection.GetAttribute("BaseName")
        ' UCase lets "true" or "True" count. Any other text, or a missing attribute (GetAttribute
        ' gives ""), means a SQL login.
        pbulTrustConn = UCase(xmlConnection.GetAttribute("TrastedConnection")) = "TRUE"

        Dim csbWrk As New SqlConnectionStringBuilder
        csbWrk.DataSource = pstrServerName
        csbWrk.InitialCatalog = pstrDataBase
        If pbulTrustConn Then
            csbWrk.IntegratedSecurity = True
        Else
            ' Here args must hold at least two items, or indexing throws before any window opens.
            pstrUserName = args(0)
            pstrPassword = args(1)
            csbWrk.UserID = pstrUserName
            csbWrk.Password = pstrPassword
        End If
        pstrConnString = csbWrk.ConnectionString

        Using sqlConWrk As New SqlConnection(pstrConnString)
            ' Opening here makes a wrong server, database or login fail before the form exists.
            sqlConWrk.Open()
            Dim sqlRdrWrk As SqlDataReader = New SqlCommand("select @@SERVERNAME, DB_NAME(), @@VERSION, CAST(SERVERPROPERTY('ProductVersion') AS nvarchar(128))", sqlConWrk).ExecuteReader()
            sqlRdrWrk.Read()
            pstrSqlRealServerName = sqlRdrWrk.GetString(0)
            pstrSqlRealDataBaseName = sqlRdrWrk.GetString(1)
            pstrServerVer = sqlRdrWrk.GetString(2)
            pintServerVerNum = CInt(sqlRdrWrk.GetString(3).Split("."c)(0))
            sqlRdrWrk.Close()
        End Using

        Application.EnableVisualStyles()
        Application.Run(New frmMain)
    End Sub

    ''' <summary>
    ''' Searches the server-wide logins in master, while IsDBUserExists searches the users of the
    ''' current database. The connection must already be open, because ExecuteScalar needs an open
    ''' connection.
    ''' </summary>
    Public Function IsLoginExists(ByVal sLogin As String, ByVal sqlCon As SqlConnection) As Boolean
        Return IsNameIn("select count(*) from master.dbo.syslogins where name = @name", sLogin, sqlCon)
    End Function

    Public Function IsDBUserExists(ByVal sName As String, ByVal sqlCon As SqlConnection) As Boolean
        Return IsNameIn("select count(*) from sysusers where name = @name", sName, sqlCon)
    End Function

    Private Function IsNameIn(ByVal sSQL As String, ByVal sName As String, ByVal sqlCon As SqlConnection) As Boolean
        Dim sqlCmdWrk As New SqlCommand(sSQL, sqlCon)
        ' Trimmed, so " DDaemonSystemUser " matches the stored name.
        sqlCmdWrk.Parameters.AddWithValue("@name", sName.Trim())
        Return CInt(sqlCmdWrk.ExecuteScalar()) > 0
    End Function
End Module

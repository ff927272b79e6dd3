Imports System.Net
Imports System.Net.Sockets
Imports System.Xml

''' <summary>
''' Each test starts its own SQL Server stand-in, writes ConnSettings.xml with the installer and
''' runs the program through Sub Main on a thread of its own, then works the form as a person
''' would; the message boxes that the handlers open are closed here.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' The installer writes this catalog into the settings, and ConnectionString uses it too, so
    ''' the program and the test's own queries reach the same database.
    ''' </summary>
    Private Const DataBase As String = "directum"
    ''' <summary>
    ''' Given to the server process as the sa password and to Main as args(1).
    ''' </summary>
    Private Const AdminPassword As String = "Secret1!"
    ''' <summary>
    ''' The server process of the current test, killed in Dispose.
    ''' </summary>
    Private standIn As Process
    Private port As Integer
    ''' <summary>
    ''' Set by StartProgram and cleared by CloseProgram. OnUi, Read and Ctl work through it, so they
    ''' need a running program.
    ''' </summary>
    Private form As Form
    Private programThread As Thread

    ''' <summary>
    ''' The folder of the program's assembly. ConnSettings.xml is written here because Main loads it
    ''' from its own folder.
    ''' </summary>
    Private Shared ReadOnly ProgramDir As String = Path.GetDirectoryName(GetType(DDRegistration.frmMain).Assembly.Location)

    Private Sub StartServer(Optional ByVal version As String = "9.0")
        ' Port 0 lets the system pick a free port. The listener stops right away so the server
        ' process can bind that number.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim binDir As New DirectoryInfo(ProgramDir)
        ' Goes five folders up from ProgramDir, then into the server project's output, reusing the
        ' name of ProgramDir's parent folder as the build folder.
        Dim standInDll As String = Path.Combine(binDir.Parent.Parent.Parent.Parent.Parent.FullName, "stubs", "SqlServerStandIn", "bin", binDir.Parent.Name, "net10.0", "SqlServerStandIn.dll")
        ' A new random data folder for each test, so rows from one test are not seen in another.
        Dim data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' The version argument sets the ProductVersion that the server reports, which Main turns
        ' into pintServerVerNum.
        Dim info As New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1} --data ""{2}"" --login sa --password {3} --schema ""{4}"" --version {5}",
            standInDll, port, data, AdminPassword, Path.Combine(ProgramDir, "Schema.sql"), version))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        standIn = Process.Start(info)
        ' The server counts as ready once the port accepts a TCP connection, with a
        ' TimeoutException after 30 s.
        WaitFor(Function() CanConnect(), 30000)
    End Sub

    ''' <summary>
    ''' Only a SocketException means the port is not yet listening; other exceptions reach the
    ''' caller.
    ''' </summary>
    Private Function CanConnect() As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The defaults log in as sa, while AssertDeployed passes the created login to prove that it
    ''' can log in. With pooling off, each Using block opens and closes a real connection.
    ''' </summary>
    Private Function ConnectionString(Optional ByVal login As String = "sa", Optional ByVal password As String = AdminPassword) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID={2};Password={3};Pooling=false", port, DataBase, login, password)
    End Function

    Private Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using connection As New SqlConnection(ConnectionString())
            connection.Open()
            Dim command As New SqlCommand(text, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Sub SetXIni(ByVal name As String, ByVal value As String)
        ' Each call adds a row, so setting the same name twice gives two rows.
        Sql("INSERT INTO XIni (Owner, Name, Value, Text) VALUES ('dbo', @p0, @p1, '')", name, value)
    End Sub

    ''' <summary>
    ''' The values stored under the name are joined with "|": rows "A" and "B" give "A|B", and no
    ''' row gives "". This lets a test tell an update from a second insert.
    ''' </summary>
    Private Function XIniValues(ByVal name As String) As String
        Using connection As New SqlConnection(ConnectionString())
            connection.Open()
            Dim command As New SqlCommand("SELECT Value FROM XIni WHERE Name = @p0", connection)
            command.Parameters.AddWithValue("@p0", name)
            Dim values As New List(Of String)
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    values.Add(reader.GetString(0))
                End While
            End Using
            Return String.Join("|", values)
        End Using
    End Function

    Private Sub StartProgram()
        ' The settings file must exist before Main starts, because reading it is the first thing
        ' Main does.
        Dim installer As New ClassLibraryInstall.Installer1
        installer.Context = New System.Configuration.Install.InstallContext()
        ' "host,port" is the SQL client's form for a server on a given TCP port.
        installer.Context.Parameters("SERVERNAME") = "127.0.0.1," & port
        installer.Context.Parameters("BASENAME") = DataBase
        ' The connection is not trusted, so Main takes the login and the password from its
        ' arguments.
        installer.Context.Parameters("TRASTCONN") = "FALSE"
        installer.Context.Parameters("NAMETARGETDIR") = ProgramDir & Path.DirectorySeparatorChar
        installer.Install(New Hashtable)

        programThread = New Thread(Sub() DDRegistration.modMain.Main({"sa", AdminPassword}))
        ' WinForms needs a single-threaded apartment for the clipboard and the file dialog that
        ' these tests use.
        programThread.SetApartmentState(ApartmentState.STA)
        programThread.Start()
        ' The form becomes visible only after Main has connected and run its query, so this wait
        ' covers start-up too.
        WaitFor(Function() Application.OpenForms.OfType(Of DDRegistration.frmMain)().Any(Function(f) f.Visible), 60000)
        form = Application.OpenForms.OfType(Of DDRegistration.frmMain)().First()
        ' Load sets the group's name near its end; Mono may run a call from this thread while Load
        ' waits for the server, so Load is over only when such a call sees the name and does not
        ' run inside Load.
        WaitFor(Function() Read(Function() Ctl(Of TextBox)("txtGroupName").Text <> "" AndAlso
                                    Not New StackTrace().GetFrames().Any(Function(f) f.GetMethod().Name = "frmMain_Load")), 30000)
    End Sub

    ''' <summary>
    ''' Closing the form ends Application.Run, so Main returns and the thread can be joined.
    ''' Clearing form makes Dispose skip a program that a test has already closed.
    ''' </summary>
    Private Sub CloseProgram()
        If form IsNot Nothing Then
            OnUi(Sub() form.Close())
            Assert.True(programThread.Join(30000))
            form = Nothing
        End If
    End Sub

    ''' <summary>
    ''' xUnit disposes the test class after each test, so the program closes and the server process
    ''' ends even when a test fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgram()
        If standIn IsNot Nothing AndAlso Not standIn.HasExited Then standIn.Kill()
    End Sub

    ''' <summary>
    ''' Polls every 50 ms and throws a TimeoutException once the limit passes without done returning
    ''' True.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean), ByVal milliseconds As Integer)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not done()
            If watch.ElapsedMilliseconds > milliseconds Then Throw New TimeoutException()
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>
    ''' Invoke runs the action on the form's thread and waits for it to finish, since the controls
    ''' may be touched only on that thread.
    ''' </summary>
    Private Sub OnUi(ByVal action As MethodInvoker)
        form.Invoke(action)
    End Sub

    Private Function Read(Of T)(ByVal getter As Func(Of T)) As T
        ' Invoke returns an Object, so the getter's result is cast back to T.
        Return CType(form.Invoke(getter), T)
    End Function

    Private Function Ctl(Of T As Control)(ByVal name As String) As T
        ' Searches nested controls as well and takes the first match. A name with no match throws.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Function Text(ByVal name As String) As String
        Return Read(Function() Ctl(Of Control)(name).Text)
    End Function

    Private Function Checked(ByVal name As String) As Boolean
        Return Read(Function() Ctl(Of CheckBox)(name).Checked)
    End Function

    Private Sub SetText(ByVal name As String, ByVal value As String)
        OnUi(Sub() Ctl(Of Control)(name).Text = value)
    End Sub

    ''' <summary>
    ''' Clicks a button and answers each window it opens, in turn, with the given action; gives
    ''' back the captions of those windows.
    ''' </summary>
    Private Function Click(ByVal name As String, Optional ByVal answer As Action(Of Form) = Nothing) As List(Of String)
        Dim done As Boolean = False
        Dim captions As New List(Of String)
        ' A button on a tab that is not shown cannot be clicked, so its tab is brought to the front.
        OnUi(Sub()
                 Dim page As Control = Ctl(Of Button)(name)
                 ' Climbs the parents until it reaches a TabPage, so the button must sit on one.
                 ' Otherwise page becomes Nothing and the loop throws.
                 While Not TypeOf page Is TabPage
                     page = page.Parent
                 End While
                 Ctl(Of TabControl)("TabControl1").SelectedTab = CType(page, TabPage)
             End Sub)
        ' Uses BeginInvoke rather than Invoke because PerformClick may open a modal window and
        ' return only when that window closes. This thread must stay free to find and answer the
        ' window. done turns True once the handler has returned.
        form.BeginInvoke(New MethodInvoker(Sub()
                                               Ctl(Of Button)(name).PerformClick()
                                               done = True
                                           End Sub))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not done
            ' Any visible form other than the main one is taken for the window that the handler
            ' opened.
            Dim window As Form = Read(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form AndAlso f.Visible))
            If window IsNot Nothing Then
                captions.Add(Read(Function() window.Text))
                If answer IsNot Nothing Then
                    ' A modal window runs its own message loop on the UI thread, so this Invoke is
                    ' served while the handler waits.
                    OnUi(Sub() answer(window))
                Else
                    OnUi(Sub() window.Close())
                End If
                ' Waits for the window to hide, so it is not found and answered a second time.
                WaitFor(Function() done OrElse Not Read(Function() window.Visible), 10000)
            End If
            ' Limits the whole click, including its windows, to 60 s.
            If watch.ElapsedMilliseconds > 60000 Then Throw New TimeoutException()
            Thread.Sleep(50)
        End While
        Return captions
    End Function

    ''' <summary>
    ''' Collects controls of type T at any depth, taking each child before its own children, in
    ''' Controls order.
    ''' </summary>
    Private Shared Function Descendants(Of T As Control)(ByVal parent As Control) As IEnumerable(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(CType(child, T))
            found.AddRange(Descendants(Of T)(child))
        Next
        Return found
    End Function

    <Fact>
    Public Sub Start_ShowsServerKeysOrganisationSystemUserAndDowntime()
        StartServer()
        ' The rows go in before StartProgram because the form shows them once it has loaded.
        SetXIni("DDOpenKey", "OPEN-1")
        SetXIni("DDCloseKey", "CLOSE-1")
        SetXIni("MB_ANameOrg", "ООО Ромашка")
        SetXIni("DDMaxDowntime", "30")
        StartProgram()

        Assert.Equal(Environment.MachineName, Text("txtServerName"))
        Assert.Equal(DataBase, Text("txtDataBase"))
        Assert.Contains("stand-in", Text("txtServerVer"))
        Assert.Equal("OPEN-1", Text("txtOpenKey"))
        Assert.Equal("CLOSE-1", Text("txtCloseKey"))
        Assert.Equal("ООО Ромашка", Text("txtCustomer"))
        Assert.Equal("DDaemonSystemUser", Text("txtSpecUserName"))
        ' The expected password is derived from that reported name, just as the form shows it.
        Assert.Equal(New DDRegistration.DDLaminaria.Personality(Environment.MachineName).GetDDaemonPassword, Text("txtSpecUserPass"))
        Assert.Equal(30D, Read(Function() Ctl(Of NumericUpDown)("numMaxTime").Value))
        Assert.True(Checked("chbGoodMaxTime"))
        Assert.False(Checked("chbGoodSpecUserName"))
        Assert.False(Checked("chbGoodGroupName"))
        Assert.False(Checked("cbRegisterAsDemo"))
    End Sub

    <Fact>
    Public Sub SelFile_ChoosesTheRequestFile()
        StartServer()
        StartProgram()
        Dim chosen As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        Dim captions As List(Of String) = Click("butSelFile", Sub(dialog)
                                                                   ' The combo box that holds the suggested
                                                                   ' "KeyRequest.xml" takes the chosen path, and Save
                                                                   ' then closes the dialog.
                                                                   Descendants(Of ComboBox)(dialog).First(Function(c) c.Text = "KeyRequest.xml").Text = chosen
                                                                   Descendants(Of Button)(dialog).First(Function(b) b.Text = "Save").PerformClick()
                                                               End Sub)
        ' One caption means the save dialog opened and no other window followed it.
        Assert.Equal(1, captions.Count)
        Assert.Equal(chosen, Text("txtFileName"))
    End Sub

    <Fact>
    Public Sub Generate_WritesTheKeyRequest()
        StartServer()
        SetXIni("MB_ANameOrg", "ООО Ромашка")
        StartProgram()
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        ' The file name is typed straight in, so no dialog opens during the click.
        SetText("txtFileName", file)

        Assert.Equal({"Информация"}, Click("butGenEnquiry"))
        Dim request As New XmlDocument
        request.Load(file)
        Assert.Equal("RegisterInfo", request.DocumentElement.Name)
        ' Fifteen values, each with a Key and a Code. The pattern accepts only uppercase hex
        ' pairs, the form that BitConverter.ToString and "X2" give in FrontwaysOne and
        ' FrontwaysTwo.
        Assert.Equal(15, request.DocumentElement.ChildNodes.Count)
        For Each element As XmlElement In request.DocumentElement.ChildNodes
            Assert.Matches("^([0-9A-F]{2})+$", element.GetAttribute("Key"))
            Assert.Matches("^([0-9A-F]{2})+$", element.GetAttribute("Code"))
        Next
    End Sub

    <Fact>
    Public Sub Generate_RefusesAnEmptyFileNameOrOrganisation()
        StartServer()
        StartProgram()
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        SetText("txtCustomer", "ООО Ромашка")
        ' The click runs first with no file name, then with a blank organisation. A single space
        ' counts as empty, and no file is written.
        Assert.Equal({"Ошибка"}, Click("butGenEnquiry"))
        SetText("txtFileName", file)
        SetText("txtCustomer", " ")
        Assert.Equal({"Ошибка"}, Click("butGenEnquiry"))
        Assert.False(System.IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub Register_InsertsBothKeysThenUpdatesThem()
        StartServer()
        StartProgram()
        SetText("txtOpenKey", "OPEN-1")
        SetText("txtCloseKey", "CLOSE-1")
        Assert.Equal({"Информация"}, Click("butRegApp"))
        Assert.Equal("OPEN-1", XIniValues("DDOpenKey"))
        Assert.Equal("CLOSE-1", XIniValues("DDCloseKey"))

        SetText("txtOpenKey", "OPEN-2")
        SetText("txtCloseKey", "CLOSE-2")
        ' The second click updates the rows; had it inserted new ones, XIniValues would give
        ' "OPEN-1|OPEN-2".
        Assert.Equal({"Информация"}, Click("butRegApp"))
        Assert.Equal("OPEN-2", XIniValues("DDOpenKey"))
        Assert.Equal("CLOSE-2", XIniValues("DDCloseKey"))
    End Sub

    <Fact>
    Public Sub Demo_PutsDemoInBothKeysAndGivesTheTypedOnesBack()
        StartServer()
        StartProgram()
        SetText("txtOpenKey", "OPEN-1")
        SetText("txtCloseKey", "CLOSE-1")
        ' Ticking demo puts DEMO in both keys and locks them, and clearing the tick gives back
        ' what was typed.
        OnUi(Sub() Ctl(Of CheckBox)("cbRegisterAsDemo").Checked = True)
        Assert.Equal("DEMO", Text("txtOpenKey"))
        Assert.Equal("DEMO", Text("txtCloseKey"))
        Assert.False(Read(Function() Ctl(Of TextBox)("txtOpenKey").Enabled))
        OnUi(Sub() Ctl(Of CheckBox)("cbRegisterAsDemo").Checked = False)
        Assert.Equal("OPEN-1", Text("txtOpenKey"))
        Assert.Equal("CLOSE-1", Text("txtCloseKey"))
    End Sub

    <Fact>
    Public Sub Start_WithDemoKeys_TicksDemoAndClearingGivesEmptyKeys()
        StartServer()
        SetXIni("DDOpenKey", "DEMO")
        SetXIni("DDCloseKey", "DEMO")
        StartProgram()
        ' Keys stored as DEMO tick the box at load. Because nothing was typed, clearing the box
        ' leaves both keys empty.
        Assert.True(Checked("cbRegisterAsDemo"))
        Assert.False(Read(Function() Ctl(Of TextBox)("txtCloseKey").Enabled))
        OnUi(Sub() Ctl(Of CheckBox)("cbRegisterAsDemo").Checked = False)
        Assert.Equal("", Text("txtOpenKey"))
        Assert.Equal("", Text("txtCloseKey"))
    End Sub

    <Fact>
    Public Sub PasteButtons_TakeTheKeysFromTheClipboard()
        StartServer()
        StartProgram()
        ' Set on the UI thread, because the clipboard needs the STA thread.
        OnUi(Sub() Clipboard.SetText("OPEN-FROM-CLIPBOARD"))
        ' No answer is given, so any window that the click opens is closed.
        Click("butPasteOpenKey")
        OnUi(Sub() Clipboard.SetText("CLOSE-FROM-CLIPBOARD"))
        Click("butPasteCloseKey")
        Assert.Equal("OPEN-FROM-CLIPBOARD", Text("txtOpenKey"))
        Assert.Equal("CLOSE-FROM-CLIPBOARD", Text("txtCloseKey"))
    End Sub

    ''' <summary>What "Выполнить" must leave behind: the login that logs in, its user with both roles, the downtime and the group.</summary>
    Private Sub AssertDeployed(ByVal downtime As String)
        Assert.Equal("", Text("txtErrorList"))
        Dim password As String = New DDRegistration.DDLaminaria.Personality(Environment.MachineName).GetDDaemonPassword
        ' Opening a connection with the derived password proves that the login exists with that
        ' password.
        Using connection As New SqlConnection(ConnectionString("DDaemonSystemUser", password))
            connection.Open()
        End Using
        Assert.Equal("DDaemonSystemUser", Sql("SELECT login FROM sysusers WHERE name = 'DDaemonSystemUser'"))
        ' There is one row per role, so 2 means the user is in both roles.
        Assert.Equal(2, CInt(Sql("SELECT count(*) FROM sysmembers WHERE member = 'DDaemonSystemUser' AND role IN ('db_datareader', 'db_datawriter')")))
        Assert.Equal(downtime, XIniValues("DDMaxDowntime"))
        ' The group with code DDEditMaxTime, its name and its category joined by "|".
        Assert.Equal("Изменение параметров автоотключения|Служебная", Sql("SELECT UserName || '|' || GroupCategory FROM MBUser WHERE UserKod = 'DDEditMaxTime' AND UserType = 'Г'"))
        AssertEveryStepTicked()
    End Sub

    Private Sub AssertEveryStepTicked()
        For Each box As String In {"chbGoodSpecUserName", "chbGoodSpecUserPass", "chbGoodMaxTime", "chbGoodGroupName"}
            Assert.True(Checked(box), box)
        Next
    End Sub

    <Fact>
    Public Sub Run_OnVersion9_DeploysEverything_AndTheNextStartTicksEveryStep()
        StartServer("9.0")
        StartProgram()
        ' Set before Run, so the stored downtime is 20, whereas tests that leave the box alone
        ' store 15.
        OnUi(Sub() Ctl(Of NumericUpDown)("numMaxTime").Value = 20)
        Assert.Equal({"Развертывание"}, Click("butCreateUser"))
        AssertDeployed("20")

        CloseProgram()
        ' A restart reads what Run left behind, so the four boxes are ticked with no click.
        StartProgram()
        AssertEveryStepTicked()
    End Sub

    <Fact>
    Public Sub Run_OnVersion8_DeploysWithTheOlderProcedures()
        ' A ProductVersion of "8.0" makes pintServerVerNum 8 in Main.
        StartServer("8.0")
        StartProgram()
        Assert.Equal({"Развертывание"}, Click("butCreateUser"))
        AssertDeployed("15")
    End Sub

    <Fact>
    Public Sub Run_WithAnExistingLogin_ResetsItsPasswordAndCreatesTheUser()
        StartServer()
        ' The login exists with another password before start, so its name box is ticked and its
        ' password box is not. Run must reset the password for AssertDeployed to log in.
        Sql("CREATE LOGIN [DDaemonSystemUser] WITH PASSWORD = 'old', CHECK_POLICY = OFF")
        StartProgram()
        Assert.True(Checked("chbGoodSpecUserName"))
        Assert.False(Checked("chbGoodSpecUserPass"))
        Assert.Equal({"Развертывание"}, Click("butCreateUser"))
        AssertDeployed("15")
    End Sub

    <Fact>
    Public Sub Run_WithAFailingStep_PutsItInTheErrorList()
        StartServer()
        StartProgram()
        ' The table is dropped after the form has loaded, so only the downtime step fails during
        ' Run, and the other checked steps still tick.
        Sql("DROP TABLE XIni")
        Assert.Equal({"Развертывание"}, Click("butCreateUser"))
        Assert.StartsWith("!!! Ошибка добавления параметра максимального времени простоя:", Text("txtErrorList"))
        Assert.False(Checked("chbGoodMaxTime"))
        Assert.True(Checked("chbGoodSpecUserName"))
        Assert.True(Checked("chbGoodGroupName"))
    End Sub
End Class

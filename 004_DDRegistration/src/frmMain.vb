' Runs a registration and setup form against a SQL Server database. On load it reads the stored
' keys, the organisation name and a downtime limit from XIni through XIniTableAdapterWrk, and it
' checks whether a service login, a database user and a group record exist. The user can write a
' request file in which fifteen values, four taken from the form and the rest random, are each
' passed through DDLaminaria.Cancer and written as attributes. Entered keys are saved back to
' XIni, with Inserted flags set on load choosing between Update and Insert. A separate button
' creates whatever the status check boxes show as missing, so those boxes also record what still
' needs doing.
Imports System.Data.SqlClient
Imports System.IO

Public Class frmMain
    ''' <summary>
    ''' True once a DDOpenKey row is known to exist in XIni, either found on load or inserted by
    ''' butRegApp_Click, which relies on it to choose Update over Insert.
    ''' </summary>
    Dim blnOpenKeyInserted As Boolean
    ''' <summary>
    ''' Same role as blnOpenKeyInserted, for the DDCloseKey row.
    ''' </summary>
    Dim blnCloseKeyInserted As Boolean
    ''' <summary>
    ''' Tracks whether a DDMaxDowntime row exists, so butCreateUser_Click updates instead of
    ''' inserting a second row.
    ''' </summary>
    Dim blnMaxDowntimeInserted As Boolean
    ''' <summary>
    ''' Keys shown before demo mode was switched on, put back when it is switched off.
    ''' </summary>
    Dim sOldOpenKey As String
    Dim sOldCloseKey As String

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim toolTipControl As New ToolTip()
        ' This connection serves only the existence checks and the group query below, and it is
        ' closed at the end of the handler.
        Dim sqlConWrk As New SqlConnection(pstrConnString)
        sqlConWrk.Open()

        toolTipControl.ShowAlways = True
        toolTipControl.SetToolTip(butPasteCloseKey, "Вставить ключ из буфера обмена")
        toolTipControl.SetToolTip(butPasteOpenKey, "Вставить ключ из буфера обмена")
        toolTipControl.SetToolTip(butSelFile, "Выбрать файл")

        blnOpenKeyInserted = False
        blnCloseKeyInserted = False

        txtDataBase.Text = pstrSqlRealDataBaseName
        txtServerName.Text = pstrSqlRealServerName
        txtServerVer.Text = pstrServerVer
        XIniTableAdapterWrk.Connection.ConnectionString = pstrConnString
        ' Fill is given the parameter name to look up, and each Fill replaces the table's rows, so
        ' every block below sees only the rows for its own parameter. Column 2 of the first row
        ' holds the value.
        XIniTableAdapterWrk.Fill(DirectumDataSetWrk.XIni, "DDOpenKey")
        With DirectumDataSetWrk.XIni.Rows
            If .Count > 0 Then
                txtOpenKey.Text = .Item(0).Item(2)
                blnOpenKeyInserted = True
            End If
        End With
        XIniTableAdapterWrk.Fill(DirectumDataSetWrk.XIni, "DDCloseKey")
        With DirectumDataSetWrk.XIni.Rows
            If .Count > 0 Then
                txtCloseKey.Text = .Item(0).Item(2)
                blnCloseKeyInserted = True
            End If
        End With

        ' Stored keys both equal to DEMO mean an earlier demo registration. Setting Checked fires
        ' cbRegisterAsDemo_CheckedChanged, which saves "DEMO" as the old keys. Clearing them
        ' afterwards means that unchecking demo mode leaves the fields empty instead of restoring
        ' DEMO.
        If (txtOpenKey.Text = "DEMO" And txtCloseKey.Text = "DEMO") Then
            cbRegisterAsDemo.Checked = True
            txtOpenKey.Enabled = False
            txtCloseKey.Enabled = False
            butPasteCloseKey.Enabled = False
            butPasteOpenKey.Enabled = False
            sOldOpenKey = ""
            sOldCloseKey = ""
        End If

        XIniTableAdapterWrk.Fill(DirectumDataSetWrk.XIni, "MB_ANameOrg")
        With DirectumDataSetWrk.XIni.Rows
            If .Count > 0 Then
                txtCustomer.Text = .Item(0).Item(2)
            Else
                ' The name box is left editable only when no organisation name is stored.
                txtCustomer.Enabled = True
            End If
        End With

        txtSpecUserName.Text = "DDaemonSystemUser"
        ' The status boxes start checked only for objects that already exist, and
        ' butCreateUser_Click acts only on unchecked boxes.
        chbGoodSpecUserName.Checked = IsLoginExists("DDaemonSystemUser", sqlConWrk)
        chbGoodSpecUserPass.Checked = IsDBUserExists("DDaemonSystemUser", sqlConWrk)

        Dim objPers As New DDLaminaria.Personality(pstrSqlRealServerName)
        ' The password shown is the one that butCreateUser_Click sets when it creates or updates
        ' the login.
        txtSpecUserPass.Text = objPers.GetDDaemonPassword

        blnMaxDowntimeInserted = False
        XIniTableAdapterWrk.Fill(DirectumDataSetWrk.XIni, "DDMaxDowntime")
        With DirectumDataSetWrk.XIni.Rows
            If .Count > 0 Then
                ' The value is assigned before the box is checked because changing numMaxTime
                ' fires numMaxTime_ValueChanged, which clears the box. The reverse order would
                ' leave the stored setting marked as not saved.
                numMaxTime.Value = .Item(0).Item(2)
                chbGoodMaxTime.Checked = True
                blnMaxDowntimeInserted = True
            Else
                ' The default of 15 goes through ValueChanged as well, so the box stays unchecked
                ' and the next setup run stores the value.
                numMaxTime.Value = 15
            End If
        End With

        txtGroupName.Text = "DDEditMaxTime - Изменение параметров автоотключения"
        ' The group counts as present if any row with that trimmed code and UserType 'Г' exists.
        ' Read returns True for the first row and False when there are none.
        Dim sqlCmdWrk As New SqlCommand("select UserID from MBUser where ltrim(rtrim(UserKod)) = 'DDEditMaxTime' and UserType = 'Г'", sqlConWrk)
        Dim sqlRdrWrk As SqlDataReader = sqlCmdWrk.ExecuteReader(CommandBehavior.Default)
        Dim bulRes As Boolean
        bulRes = sqlRdrWrk.Read
        sqlRdrWrk.Close()
        sqlConWrk.Close()
        chbGoodGroupName.Checked = bulRes

    End Sub

    ''' <summary>
    ''' Splits the current path at its last backslash so the dialog opens in that folder with that
    ''' name. For example, "C:\Temp\req.xml" stops the scan at index 7, giving the folder "C:\Temp"
    ''' and the name "req.xml". With no backslash, or only one at index 0, the whole text becomes
    ''' the file name and the folder stays the current directory.
    ''' </summary>
    Private Sub butSelFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSelFile.Click
        Dim sFileName As String
        Dim sInitDir As String
        Dim intPos As Integer
        Dim sFullPath As String

        sFileName = "KeyRequest.xml"
        sInitDir = Directory.GetCurrentDirectory

        If txtFileName.Text.Trim.Length > 0 Then
            sFullPath = txtFileName.Text.Trim
            intPos = sFullPath.Length - 1

            While (intPos >= 0) AndAlso (sFullPath.Substring(intPos, 1) <> "\")
                intPos = intPos - 1
            End While

            If intPos > 0 Then
                sFileName = sFullPath.Substring(intPos + 1)
                sInitDir = sFullPath.Substring(0, intPos)
            Else
                sFileName = sFullPath
            End If

        End If

        SaveFileDialogWrk.FileName = sFileName
        SaveFileDialogWrk.InitialDirectory = sInitDir
        If SaveFileDialogWrk.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtFileName.Text = SaveFileDialogWrk.FileName
        End If
    End Sub

    ''' <summary>
    ''' Builds the request file. Both the file name and the organisation name are required, and the
    ''' file is created only after those checks pass.
    ''' </summary>
    Private Sub butGenEnquiry_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butGenEnquiry.Click
        Dim cCancer As DDLaminaria.Cancer
        Dim I, intRn, J As Integer
        Dim r As New Random
        Dim sw As Xml.XmlTextWriter
        Dim sCode As String
        ' Both arrays are used from index 1 to 15, and index 0 is left unused.
        Dim sEncrip(15) As String

        Dim sKey As String
        Dim sEncripN(15) As String

        If txtFileName.Text.Trim = "" Then
            MsgBox("Не указано имя файла сохранения регистрационных данных", MsgBoxStyle.Critical, "Ошибка")
            Exit Sub
        End If

        If txtCustomer.Text.Trim = "" Then
            MsgBox("Необходимо указать наименование организации", MsgBoxStyle.Critical, "Ошибка")
            Exit Sub
        End If

        cCancer = New DDLaminaria.Cancer
        sw = New Xml.XmlTextWriter(txtFileName.Text.Trim, Nothing)
        With sw
            .Formatting = Xml.Formatting.Indented
            .WriteStartDocument(False)
            .WriteComment("Confidential")
            .WriteStartElement("RegisterInfo")
        End With

        For I = 1 To 15
            ' Slots 5, 8, 11 and 14 carry the server name, database, version text and
            ' organisation. The version text has all whitespace and the word "Microsoft" removed
            ' so that line breaks and spacing in the box do not change the value. Every other slot
            ' is filled with random printable characters with codes from 32 to 125.
            If I = 5 Then
                sEncrip(I) = Me.txtServerName.Text.Trim.ToLower
            ElseIf I = 8 Then
                sEncrip(I) = Me.txtDataBase.Text.Trim.ToLower
            ElseIf I = 11 Then
                sEncrip(I) = Me.txtServerVer.Text.Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "").Replace(vbVerticalTab, "").Replace("Microsoft", "")
            ElseIf I = 14 Then
                sEncrip(I) = Me.txtCustomer.Text.Trim
            Else
                intRn = r.Next(10, Me.txtServerVer.Text.Length)
                For J = 1 To intRn
                    sEncrip(I) = sEncrip(I) & Chr(r.Next(32, 126))
                Next
            End If
            ' Each slot gets a random six-letter element name. r.Next(65, 122) yields 65 to 121,
            ' and the loop redraws on the six punctuation codes from 91 to 96, so only A to Z and
            ' a to y remain.
            For J = 1 To 6
                intRn = 91
                While intRn >= 91 And intRn <= 96
                    intRn = r.Next(65, 122)
                End While
                sEncripN(I) = sEncripN(I) & Chr(intRn)
            Next
        Next

        For I = 1 To 15
            ' The Key that FrontwaysOne returns for a value is also passed to FrontwaysTwo, and
            ' the two results are stored together as one element's attributes.
            sKey = cCancer.FrontwaysOne(sEncrip(I))
            sCode = cCancer.FrontwaysTwo(sEncrip(I), sKey)
            With sw
                .WriteStartElement(sEncripN(I))
                .WriteAttributeString("Key", sKey)
                .WriteAttributeString("Code", sCode)
                .WriteEndElement()
            End With
        Next

        With sw
            ' Closes RegisterInfo. Close ends the document and releases the file.
            .WriteEndElement()
            .Flush()
            .Close()
        End With

        MsgBox("Генерация файла запроса завершена." & vbCr & "Для получения ключей регистрации Вам необходимо выслать созданный файл производителю программного обеспечения", MsgBoxStyle.Information, "Информация")

    End Sub

    ''' <summary>
    ''' Each key is saved on its own. A blank key is reported and skipped while the other one is
    ''' still saved, and the completion message appears only when both are filled.
    ''' </summary>
    Private Sub butRegApp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butRegApp.Click
        If txtOpenKey.Text.Length > 0 Then
            If blnOpenKeyInserted Then
                XIniTableAdapterWrk.Update(txtOpenKey.Text, "DDOpenKey", "dbo")
            Else
                XIniTableAdapterWrk.Insert("dbo", "DDOpenKey", txtOpenKey.Text, "")
                ' Marking the row as inserted makes a second click update it rather than insert a
                ' duplicate.
                blnOpenKeyInserted = True
            End If
        Else
            MsgBox("Для регистрации необходимо заполнить поле [Открытый ключ].", MsgBoxStyle.Information, "Информация")
        End If
        If txtCloseKey.Text.Length > 0 Then
            If blnCloseKeyInserted Then
                XIniTableAdapterWrk.Update(txtCloseKey.Text, "DDCloseKey", "dbo")
            Else
                XIniTableAdapterWrk.Insert("dbo", "DDCloseKey", txtCloseKey.Text, "")
                blnCloseKeyInserted = True
            End If
        Else
            MsgBox("Для регистрации необходимо заполнить поле [Закрытый ключ].", MsgBoxStyle.Information, "Информация")
        End If
        If txtOpenKey.Text.Length > 0 And txtCloseKey.Text.Length > 0 Then
            MsgBox("Регистрация приложения завершена." & vbCr & "Спасибо за сотрудничество!", MsgBoxStyle.Information, "Информация")
        End If
    End Sub

    Private Sub butPasteOpenKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butPasteOpenKey.Click
        ' Replaces the box's contents with the clipboard text.
        txtOpenKey.Text = Clipboard.GetText
        txtOpenKey.Focus()
    End Sub

    Private Sub butPasteCloseKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butPasteCloseKey.Click
        txtCloseKey.Text = Clipboard.GetText
        txtCloseKey.Focus()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value fits inside a quoted T-SQL string literal. For example,
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlLiteral(ByVal sValue As String) As String
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Wraps the value in square brackets for use as a T-SQL identifier and doubles any closing
    ''' bracket. For example, a]b becomes [a]]b].
    ''' </summary>
    Private Function SqlName(ByVal sValue As String) As String
        Return "[" & sValue.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Runs three independent blocks: service login and user, downtime setting, and group. Each
    ''' block runs only when its status box is unchecked and resets bulHasError for itself. Errors
    ''' are appended to txtErrorList, and bulWasError collects them for the final message.
    ''' </summary>
    Private Sub butCreateUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCreateUser.Click
        Dim sqlConWrk As New SqlConnection(pstrConnString)
        Dim bulHasError As Boolean
        Dim bulWasError As Boolean
        Dim sSQLCreateLogin As String
        Dim sSQLSetPassword As String
        Dim sSQLCreateUser As String
        Dim sSQLSetLogin As String
        Dim sSQLWrk As String
        Dim sqlExcCmd As SqlCommand

        bulWasError = False

        sqlConWrk.Open()

        'Создание и установка настроек системного пользователя
        If Not chbGoodSpecUserName.Checked Or Not chbGoodSpecUserPass.Checked Then
            bulHasError = False
            ' For server version numbers up to 8, the system stored procedures are used. Later
            ' versions use CREATE/ALTER LOGIN and CREATE/ALTER USER, with the password policy
            ' check turned off.
            If pintServerVerNum <= 8 Then
                sSQLCreateLogin = "sp_addlogin @loginame = '" + SqlLiteral(txtSpecUserName.Text.Trim()) + "',@passwd = '" + SqlLiteral(txtSpecUserPass.Text.Trim()) + "'"
                sSQLSetPassword = "sp_password @new = '" + SqlLiteral(txtSpecUserPass.Text.Trim()) + "',@loginame = '" + SqlLiteral(txtSpecUserName.Text.Trim()) + "'"
                sSQLCreateUser = "sp_grantdbaccess @loginame = '" + SqlLiteral(txtSpecUserName.Text.Trim()) + "',@name_in_db = '" + SqlLiteral(txtSpecUserName.Text.Trim()) + "'"
                sSQLSetLogin = "sp_change_users_login @Action = 'Update_One',@UserNamePattern = '" + SqlLiteral(txtSpecUserName.Text.Trim()) + "',@LoginName = '" + SqlLiteral(txtSpecUserName.Text.Trim()) + "'"
            Else
                sSQLCreateLogin = "CREATE LOGIN " + SqlName(txtSpecUserName.Text.Trim()) + " WITH PASSWORD = '" + SqlLiteral(txtSpecUserPass.Text.Trim()) + "', CHECK_POLICY = OFF"
                sSQLSetPassword = "ALTER LOGIN " + SqlName(txtSpecUserName.Text.Trim()) + " WITH PASSWORD = '" + SqlLiteral(txtSpecUserPass.Text.Trim()) + "', CHECK_POLICY = OFF;ALTER LOGIN " + SqlName(txtSpecUserName.Text.Trim()) + " ENABLE;"
                sSQLCreateUser = "CREATE USER " + SqlName(txtSpecUserName.Text.Trim()) + " FOR LOGIN " + SqlName(txtSpecUserName.Text.Trim())
                sSQLSetLogin = "ALTER USER " + SqlName(txtSpecUserName.Text.Trim()) + " WITH LOGIN = " + SqlName(txtSpecUserName.Text.Trim())
            End If
            ' An existing login only gets its password reset and is re-enabled, so rerunning setup
            ' does not fail on a duplicate login.
            If Not IsLoginExists(txtSpecUserName.Text, sqlConWrk) Then
                sSQLWrk = sSQLCreateLogin
            Else
                sSQLWrk = sSQLSetPassword
            End If
            Try
                sqlExcCmd = New SqlCommand(sSQLWrk, sqlConWrk)
                sqlExcCmd.ExecuteNonQuery()
            Catch ex As Exception
                bulHasError = True
                txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & "!!! Ошибка создания или изменения системного логина:" & vbCrLf & ex.Message
            End Try
            If Not IsDBUserExists(txtSpecUserName.Text, sqlConWrk) Then
                sSQLWrk = sSQLCreateUser
            Else
                ' For an existing user, the login is remapped to it, which reconnects a database
                ' user left without a matching login.
                sSQLWrk = sSQLSetLogin
            End If
            Try
                sqlExcCmd = New SqlCommand(sSQLWrk, sqlConWrk)
                sqlExcCmd.ExecuteNonQuery()
            Catch ex As Exception
                bulHasError = True
                txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & "!!! Ошибка создания или изменения системного пользователя базы данных:" & vbCrLf & ex.Message
            End Try
            ' Role membership is requested on every run, whether the user was created or updated,
            ' and a failure here only marks this block as failed.
            sqlExcCmd = New SqlCommand("sp_addrolemember @rolename = 'db_datareader',@membername = '" + SqlLiteral(txtSpecUserName.Text.Trim) + "'", sqlConWrk)
            Try
                sqlExcCmd.ExecuteNonQuery()
            Catch ex As Exception
                bulHasError = True
                txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & "!!! Ошибка назначени роли пользователю базы данных:" & vbCrLf & ex.Message
            End Try
            sqlExcCmd = New SqlCommand("sp_addrolemember @rolename = 'db_datawriter',@membername = '" + SqlLiteral(txtSpecUserName.Text.Trim) + "'", sqlConWrk)
            Try
                sqlExcCmd.ExecuteNonQuery()
            Catch ex As Exception
                bulHasError = True
                txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & "!!! Ошибка назначени роли пользователю базы данных:" & vbCrLf & ex.Message
            End Try
            chbGoodSpecUserName.Checked = Not bulHasError
            chbGoodSpecUserPass.Checked = Not bulHasError
            bulWasError = bulWasError Or bulHasError
        End If

        'Изменение настроек времени простоя
        If Not chbGoodMaxTime.Checked Then
            bulHasError = False

            'Добавление или изменение настройки времени простоя
            If blnMaxDowntimeInserted Then
                Try
                    XIniTableAdapterWrk.Update(numMaxTime.Value.ToString, "DDMaxDowntime", "dbo")
                Catch ex As Exception
                    bulHasError = True
                    txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & "!!! Ошибка изменения параметра максимального времени простоя:" & vbCrLf & ex.Message
                End Try
            Else
                Try
                    XIniTableAdapterWrk.Insert("dbo", "DDMaxDowntime", numMaxTime.Value.ToString, "")
                    blnMaxDowntimeInserted = True
                Catch ex As Exception
                    bulHasError = True
                    txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & "!!! Ошибка добавления параметра максимального времени простоя:" & vbCrLf & ex.Message
                End Try
            End If

            chbGoodMaxTime.Checked = Not bulHasError
            bulWasError = bulWasError Or bulHasError
        End If

        'Блок изменения/добавления группы "DDEditMaxTime - Изменение параметров автоотключения"
        If Not chbGoodGroupName.Checked Then
            ' The group is created or edited through a COM object created late-bound by ProgID.
            ' Each failing step records one message and jumps to CleaningMess, which skips the
            ' remaining steps.
            Dim objLogon As Object = Nothing
            Dim objMB As Object = Nothing
            Dim objGroups As Object = Nothing
            Dim strErrorLog As String
            bulHasError = False
            strErrorLog = ""
            Try
                objLogon = CreateObject("SBLogon.LoginPoint")
            Catch ex As Exception
                bulHasError = True
                strErrorLog = "!!! Ошибка создания объекта DIRECTUM:" + vbCrLf + ex.Message
            End Try

            If bulHasError Then GoTo CleaningMess
            Dim strSBKey As String
            strSBKey = "ServerName=" + pstrServerName + ";DBName=" + pstrDataBase + ";"
            If pbulTrustConn Then
                strSBKey = strSBKey + "IsOSAuth=true;"
            Else
                strSBKey = strSBKey + "UserName=" + pstrUserName + ";Password=" + pstrPassword + ";IsOSAuth=false;"
            End If
            Try
                ' The first attempt uses the application's own credentials or OS authentication.
                ' If it fails, a second attempt sends only the server and database, and only that
                ' attempt's error is logged.
                objMB = objLogon.GetApplication(strSBKey)
            Catch ex As Exception
                bulHasError = True
            End Try
            If bulHasError Then
                bulHasError = False
                strSBKey = "ServerName=" + pstrServerName + ";DBName=" + pstrDataBase + ";"
                Try
                    objMB = objLogon.GetApplication(strSBKey)
                Catch ex As Exception
                    bulHasError = True
                    strErrorLog = "!!! Ошибка подключения к DIRECTUM:" + vbCrLf + ex.Message
                End Try
            End If
            If bulHasError Then GoTo CleaningMess
            Try
                objGroups = objMB.ReferencesFactory.ReferenceFactory("SYSTEM_GROUPS").GetComponent
                objGroups.Open()
            Catch ex As Exception
                bulHasError = True
                strErrorLog = "!!! Ошибка получения справочника ""SYSTEM_GROUPS"":" + vbCrLf + ex.Message
            End Try
            If bulHasError Then GoTo CleaningMess
            ' An existing group with code DDEditMaxTime is opened for editing. Otherwise a new
            ' record is inserted with that code, and both paths then set the same name and
            ' category before saving.
            If objGroups.Locate("Код", "DDEditMaxTime") Then
                Try
                    objGroups.OpenRecord()
                Catch ex As Exception
                    bulHasError = True
                    strErrorLog = "!!! Ошибка получения группы:" + vbCrLf + ex.Message
                End Try
            Else
                Try
                    objGroups.Insert()
                    objGroups.Requisites("Код").Value = "DDEditMaxTime"
                Catch ex As Exception
                    bulHasError = True
                    strErrorLog = "!!! Ошибка добавления группы:" + vbCrLf + ex.Message
                End Try
            End If
            If bulHasError Then GoTo CleaningMess
            objGroups.Requisites("Наименование").Value = "Изменение параметров автоотключения"
            objGroups.Requisites("ISBGroupCategory").Value = "Служебная"
            Try
                objGroups.Save()
                objGroups.CloseRecord()
            Catch ex As Exception
                bulHasError = True
                strErrorLog = "!!! Ошибка сохранения группы:" + vbCrLf + ex.Message
            End Try
CleaningMess:

            If bulHasError Then
                txtErrorList.Text = txtErrorList.Text & IIf(txtErrorList.Text.Length > 0, vbCrLf, "") & strErrorLog
            End If

            chbGoodGroupName.Checked = Not bulHasError
            bulWasError = bulWasError Or bulHasError

            ' Dropping the references and forcing two collections around WaitForPendingFinalizers
            ' lets the runtime wrappers for the COM objects be finalized before the handler
            ' returns.
            objGroups = Nothing
            objMB = Nothing
            objLogon = Nothing

            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If

        sqlConWrk.Close()

        If Not bulWasError Then
            MsgBox("Генерация служебных данных выполнена успешно", MsgBoxStyle.Information, "Развертывание")
        Else
            MsgBox("В процессе генерации служебных данных произошла ошибка", MsgBoxStyle.Critical, "Развертывание")
        End If
    End Sub

    ''' <summary>
    ''' Checking the box saves the typed keys and shows DEMO in both, and it locks the key boxes and
    ''' paste buttons. Unchecking it restores the saved keys and unlocks them.
    ''' </summary>
    Private Sub cbRegisterAsDemo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbRegisterAsDemo.CheckedChanged
        Dim bulEnabled As Boolean

        If cbRegisterAsDemo.Checked Then
            sOldOpenKey = txtOpenKey.Text
            sOldCloseKey = txtCloseKey.Text
            txtOpenKey.Text = "DEMO"
            txtCloseKey.Text = "DEMO"
            bulEnabled = False
        Else
            txtOpenKey.Text = sOldOpenKey
            txtCloseKey.Text = sOldCloseKey
            bulEnabled = True
        End If
        txtOpenKey.Enabled = bulEnabled
        txtCloseKey.Enabled = bulEnabled
        butPasteCloseKey.Enabled = bulEnabled
        butPasteOpenKey.Enabled = bulEnabled
    End Sub

    ''' <summary>
    ''' Any change, including the ones made in frmMain_Load, marks the downtime setting as unsaved
    ''' so that the next butCreateUser_Click writes it.
    ''' </summary>
    Private Sub numMaxTime_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numMaxTime.ValueChanged
        chbGoodMaxTime.Checked = False
    End Sub
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtCustomer = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.butSelFile = New System.Windows.Forms.Button
        Me.txtFileName = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.butGenEnquiry = New System.Windows.Forms.Button
        Me.txtServerVer = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtDataBase = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtServerName = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.SaveFileDialogWrk = New System.Windows.Forms.SaveFileDialog
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cbRegisterAsDemo = New System.Windows.Forms.CheckBox
        Me.butPasteCloseKey = New System.Windows.Forms.Button
        Me.butPasteOpenKey = New System.Windows.Forms.Button
        Me.butRegApp = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtCloseKey = New System.Windows.Forms.TextBox
        Me.txtOpenKey = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPageReg = New System.Windows.Forms.TabPage
        Me.TabPageGen = New System.Windows.Forms.TabPage
        Me.Label15 = New System.Windows.Forms.Label
        Me.txtErrorList = New System.Windows.Forms.TextBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.chbGoodGroupName = New System.Windows.Forms.CheckBox
        Me.chbGoodMaxTime = New System.Windows.Forms.CheckBox
        Me.numMaxTime = New System.Windows.Forms.NumericUpDown
        Me.txtGroupName = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.chbGoodSpecUserPass = New System.Windows.Forms.CheckBox
        Me.chbGoodSpecUserName = New System.Windows.Forms.CheckBox
        Me.txtSpecUserPass = New System.Windows.Forms.TextBox
        Me.txtSpecUserName = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.butCreateUser = New System.Windows.Forms.Button
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.XIniTableAdapterWrk = New DDRegistration.DirectumDataSetTableAdapters.XIniTableAdapter
        Me.DirectumDataSetWrk = New DDRegistration.DirectumDataSet
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPageReg.SuspendLayout()
        Me.TabPageGen.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.numMaxTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.DirectumDataSetWrk, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtCustomer)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.butSelFile)
        Me.GroupBox1.Controls.Add(Me.txtFileName)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.butGenEnquiry)
        Me.GroupBox1.Controls.Add(Me.txtServerVer)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtDataBase)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtServerName)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(506, 182)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Запрос на получение рег. ключей"
        '
        'txtCustomer
        '
        Me.txtCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtCustomer.Location = New System.Drawing.Point(107, 97)
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.Size = New System.Drawing.Size(383, 20)
        Me.txtCustomer.TabIndex = 7
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label7.Location = New System.Drawing.Point(9, 100)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(77, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Организация:"
        '
        'butSelFile
        '
        Me.butSelFile.Location = New System.Drawing.Point(465, 123)
        Me.butSelFile.Name = "butSelFile"
        Me.butSelFile.Size = New System.Drawing.Size(25, 23)
        Me.butSelFile.TabIndex = 10
        Me.butSelFile.Text = "..."
        Me.butSelFile.UseVisualStyleBackColor = True
        '
        'txtFileName
        '
        Me.txtFileName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtFileName.Location = New System.Drawing.Point(107, 123)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(352, 20)
        Me.txtFileName.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label6.Location = New System.Drawing.Point(9, 126)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(84, 13)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Сохранить как:"
        '
        'butGenEnquiry
        '
        Me.butGenEnquiry.Image = My.Resources.Resources.panel_generate
        Me.butGenEnquiry.Location = New System.Drawing.Point(367, 149)
        Me.butGenEnquiry.Name = "butGenEnquiry"
        Me.butGenEnquiry.Size = New System.Drawing.Size(123, 24)
        Me.butGenEnquiry.TabIndex = 11
        Me.butGenEnquiry.Text = "Генерировать"
        Me.butGenEnquiry.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.butGenEnquiry.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.butGenEnquiry.UseVisualStyleBackColor = True
        '
        'txtServerVer
        '
        Me.txtServerVer.Enabled = False
        Me.txtServerVer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtServerVer.Location = New System.Drawing.Point(107, 71)
        Me.txtServerVer.Name = "txtServerVer"
        Me.txtServerVer.Size = New System.Drawing.Size(383, 20)
        Me.txtServerVer.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(92, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Версия сервера:"
        '
        'txtDataBase
        '
        Me.txtDataBase.Enabled = False
        Me.txtDataBase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtDataBase.Location = New System.Drawing.Point(107, 45)
        Me.txtDataBase.Name = "txtDataBase"
        Me.txtDataBase.Size = New System.Drawing.Size(185, 20)
        Me.txtDataBase.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label2.Location = New System.Drawing.Point(9, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "База данных:"
        '
        'txtServerName
        '
        Me.txtServerName.Enabled = False
        Me.txtServerName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtServerName.Location = New System.Drawing.Point(107, 19)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(185, 20)
        Me.txtServerName.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Сервер:"
        '
        'SaveFileDialogWrk
        '
        Me.SaveFileDialogWrk.Filter = "Файлы xml (*.xml)|*.xml|Все файлы (*.*)|*.*"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbRegisterAsDemo)
        Me.GroupBox2.Controls.Add(Me.butPasteCloseKey)
        Me.GroupBox2.Controls.Add(Me.butPasteOpenKey)
        Me.GroupBox2.Controls.Add(Me.butRegApp)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtCloseKey)
        Me.GroupBox2.Controls.Add(Me.txtOpenKey)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 194)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(506, 137)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Регистрация приложения"
        '
        'cbRegisterAsDemo
        '
        Me.cbRegisterAsDemo.AutoSize = True
        Me.cbRegisterAsDemo.Location = New System.Drawing.Point(13, 20)
        Me.cbRegisterAsDemo.Name = "cbRegisterAsDemo"
        Me.cbRegisterAsDemo.Size = New System.Drawing.Size(252, 17)
        Me.cbRegisterAsDemo.TabIndex = 7
        Me.cbRegisterAsDemo.Text = "Использование приложения в демо-режиме"
        Me.cbRegisterAsDemo.UseVisualStyleBackColor = True
        '
        'butPasteCloseKey
        '
        Me.butPasteCloseKey.Image = My.Resources.Resources.panel_paste
        Me.butPasteCloseKey.Location = New System.Drawing.Point(465, 72)
        Me.butPasteCloseKey.Name = "butPasteCloseKey"
        Me.butPasteCloseKey.Size = New System.Drawing.Size(25, 25)
        Me.butPasteCloseKey.TabIndex = 5
        Me.butPasteCloseKey.Tag = ""
        Me.butPasteCloseKey.UseVisualStyleBackColor = True
        '
        'butPasteOpenKey
        '
        Me.butPasteOpenKey.Image = My.Resources.Resources.panel_paste
        Me.butPasteOpenKey.Location = New System.Drawing.Point(465, 46)
        Me.butPasteOpenKey.Name = "butPasteOpenKey"
        Me.butPasteOpenKey.Size = New System.Drawing.Size(25, 25)
        Me.butPasteOpenKey.TabIndex = 2
        Me.butPasteOpenKey.Tag = ""
        Me.butPasteOpenKey.UseVisualStyleBackColor = True
        '
        'butRegApp
        '
        Me.butRegApp.Image = My.Resources.Resources.panel_register
        Me.butRegApp.Location = New System.Drawing.Point(367, 101)
        Me.butRegApp.Name = "butRegApp"
        Me.butRegApp.Size = New System.Drawing.Size(126, 24)
        Me.butRegApp.TabIndex = 6
        Me.butRegApp.Text = "Регистрировать"
        Me.butRegApp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.butRegApp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.butRegApp.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label5.Location = New System.Drawing.Point(9, 78)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Закрытый ключ:"
        '
        'txtCloseKey
        '
        Me.txtCloseKey.Location = New System.Drawing.Point(105, 75)
        Me.txtCloseKey.Name = "txtCloseKey"
        Me.txtCloseKey.Size = New System.Drawing.Size(354, 20)
        Me.txtCloseKey.TabIndex = 4
        '
        'txtOpenKey
        '
        Me.txtOpenKey.Location = New System.Drawing.Point(105, 49)
        Me.txtOpenKey.Name = "txtOpenKey"
        Me.txtOpenKey.Size = New System.Drawing.Size(354, 20)
        Me.txtOpenKey.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label4.Location = New System.Drawing.Point(9, 52)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Открытый ключ:"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageReg)
        Me.TabControl1.Controls.Add(Me.TabPageGen)
        Me.TabControl1.Location = New System.Drawing.Point(1, 3)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(526, 363)
        Me.TabControl1.TabIndex = 2
        '
        'TabPageReg
        '
        Me.TabPageReg.Controls.Add(Me.GroupBox1)
        Me.TabPageReg.Controls.Add(Me.GroupBox2)
        Me.TabPageReg.Location = New System.Drawing.Point(4, 22)
        Me.TabPageReg.Name = "TabPageReg"
        Me.TabPageReg.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageReg.Size = New System.Drawing.Size(518, 337)
        Me.TabPageReg.TabIndex = 0
        Me.TabPageReg.Text = "Регистрация"
        Me.TabPageReg.UseVisualStyleBackColor = True
        '
        'TabPageGen
        '
        Me.TabPageGen.Controls.Add(Me.Label15)
        Me.TabPageGen.Controls.Add(Me.txtErrorList)
        Me.TabPageGen.Controls.Add(Me.GroupBox4)
        Me.TabPageGen.Controls.Add(Me.GroupBox3)
        Me.TabPageGen.Controls.Add(Me.butCreateUser)
        Me.TabPageGen.Location = New System.Drawing.Point(4, 22)
        Me.TabPageGen.Name = "TabPageGen"
        Me.TabPageGen.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageGen.Size = New System.Drawing.Size(518, 337)
        Me.TabPageGen.TabIndex = 1
        Me.TabPageGen.Text = "Развертывание"
        Me.TabPageGen.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(4, 175)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(132, 13)
        Me.Label15.TabIndex = 13
        Me.Label15.Text = "Ошибки развертывания:"
        '
        'txtErrorList
        '
        Me.txtErrorList.Location = New System.Drawing.Point(7, 196)
        Me.txtErrorList.Multiline = True
        Me.txtErrorList.Name = "txtErrorList"
        Me.txtErrorList.ReadOnly = True
        Me.txtErrorList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtErrorList.Size = New System.Drawing.Size(505, 105)
        Me.txtErrorList.TabIndex = 12
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chbGoodGroupName)
        Me.GroupBox4.Controls.Add(Me.chbGoodMaxTime)
        Me.GroupBox4.Controls.Add(Me.numMaxTime)
        Me.GroupBox4.Controls.Add(Me.txtGroupName)
        Me.GroupBox4.Controls.Add(Me.Label13)
        Me.GroupBox4.Controls.Add(Me.Label14)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 89)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(506, 77)
        Me.GroupBox4.TabIndex = 4
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Автоматическое отключение"
        '
        'chbGoodGroupName
        '
        Me.chbGoodGroupName.AutoSize = True
        Me.chbGoodGroupName.Enabled = False
        Me.chbGoodGroupName.Location = New System.Drawing.Point(485, 47)
        Me.chbGoodGroupName.Name = "chbGoodGroupName"
        Me.chbGoodGroupName.Size = New System.Drawing.Size(15, 14)
        Me.chbGoodGroupName.TabIndex = 7
        Me.chbGoodGroupName.UseVisualStyleBackColor = True
        '
        'chbGoodMaxTime
        '
        Me.chbGoodMaxTime.AutoSize = True
        Me.chbGoodMaxTime.Enabled = False
        Me.chbGoodMaxTime.Location = New System.Drawing.Point(485, 21)
        Me.chbGoodMaxTime.Name = "chbGoodMaxTime"
        Me.chbGoodMaxTime.Size = New System.Drawing.Size(15, 14)
        Me.chbGoodMaxTime.TabIndex = 6
        Me.chbGoodMaxTime.UseVisualStyleBackColor = True
        '
        'numMaxTime
        '
        Me.numMaxTime.Location = New System.Drawing.Point(128, 19)
        Me.numMaxTime.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
        Me.numMaxTime.Name = "numMaxTime"
        Me.numMaxTime.Size = New System.Drawing.Size(120, 20)
        Me.numMaxTime.TabIndex = 4
        '
        'txtGroupName
        '
        Me.txtGroupName.Enabled = False
        Me.txtGroupName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtGroupName.Location = New System.Drawing.Point(128, 45)
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.Size = New System.Drawing.Size(334, 20)
        Me.txtGroupName.TabIndex = 3
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label13.Location = New System.Drawing.Point(9, 48)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(109, 13)
        Me.Label13.TabIndex = 2
        Me.Label13.Text = "Группа исключения:"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label14.Location = New System.Drawing.Point(9, 22)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(113, 13)
        Me.Label14.TabIndex = 0
        Me.Label14.Text = "Время простоя, мин:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chbGoodSpecUserPass)
        Me.GroupBox3.Controls.Add(Me.chbGoodSpecUserName)
        Me.GroupBox3.Controls.Add(Me.txtSpecUserPass)
        Me.GroupBox3.Controls.Add(Me.txtSpecUserName)
        Me.GroupBox3.Controls.Add(Me.Label16)
        Me.GroupBox3.Controls.Add(Me.Label17)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(506, 77)
        Me.GroupBox3.TabIndex = 1
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Системный пользователь"
        '
        'chbGoodSpecUserPass
        '
        Me.chbGoodSpecUserPass.AutoSize = True
        Me.chbGoodSpecUserPass.Enabled = False
        Me.chbGoodSpecUserPass.Location = New System.Drawing.Point(485, 47)
        Me.chbGoodSpecUserPass.Name = "chbGoodSpecUserPass"
        Me.chbGoodSpecUserPass.Size = New System.Drawing.Size(15, 14)
        Me.chbGoodSpecUserPass.TabIndex = 5
        Me.chbGoodSpecUserPass.UseVisualStyleBackColor = True
        '
        'chbGoodSpecUserName
        '
        Me.chbGoodSpecUserName.AutoSize = True
        Me.chbGoodSpecUserName.Enabled = False
        Me.chbGoodSpecUserName.Location = New System.Drawing.Point(485, 22)
        Me.chbGoodSpecUserName.Name = "chbGoodSpecUserName"
        Me.chbGoodSpecUserName.Size = New System.Drawing.Size(15, 14)
        Me.chbGoodSpecUserName.TabIndex = 4
        Me.chbGoodSpecUserName.UseVisualStyleBackColor = True
        '
        'txtSpecUserPass
        '
        Me.txtSpecUserPass.Enabled = False
        Me.txtSpecUserPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtSpecUserPass.Location = New System.Drawing.Point(128, 45)
        Me.txtSpecUserPass.Name = "txtSpecUserPass"
        Me.txtSpecUserPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSpecUserPass.Size = New System.Drawing.Size(334, 20)
        Me.txtSpecUserPass.TabIndex = 3
        '
        'txtSpecUserName
        '
        Me.txtSpecUserName.Enabled = False
        Me.txtSpecUserName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.txtSpecUserName.Location = New System.Drawing.Point(128, 19)
        Me.txtSpecUserName.Name = "txtSpecUserName"
        Me.txtSpecUserName.Size = New System.Drawing.Size(200, 20)
        Me.txtSpecUserName.TabIndex = 1
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label16.Location = New System.Drawing.Point(9, 48)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(48, 13)
        Me.Label16.TabIndex = 2
        Me.Label16.Text = "Пароль:"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label17.Location = New System.Drawing.Point(9, 22)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(83, 13)
        Me.Label17.TabIndex = 0
        Me.Label17.Text = "Пользователь:"
        '
        'butCreateUser
        '
        Me.butCreateUser.Image = My.Resources.Resources.panel_run
        Me.butCreateUser.Location = New System.Drawing.Point(389, 307)
        Me.butCreateUser.Name = "butCreateUser"
        Me.butCreateUser.Size = New System.Drawing.Size(123, 24)
        Me.butCreateUser.TabIndex = 11
        Me.butCreateUser.Text = "Выполнить"
        Me.butCreateUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.butCreateUser.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.butCreateUser.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label8.Location = New System.Drawing.Point(9, 100)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(77, 13)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Организация:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label9.Location = New System.Drawing.Point(9, 126)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(84, 13)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "Сохранить как:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label10.Location = New System.Drawing.Point(9, 74)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(92, 13)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Версия сервера:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label11.Location = New System.Drawing.Point(9, 48)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(75, 13)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "База данных:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label12.Location = New System.Drawing.Point(9, 22)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(47, 13)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Сервер:"
        '
        'XIniTableAdapterWrk
        '
        Me.XIniTableAdapterWrk.ClearBeforeFill = True
        '
        'DirectumDataSetWrk
        '
        Me.DirectumDataSetWrk.DataSetName = "DirectumDataSet"
        Me.DirectumDataSetWrk.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(526, 369)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Регистрация и развертывание DDaemon"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPageReg.ResumeLayout(False)
        Me.TabPageGen.ResumeLayout(False)
        Me.TabPageGen.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.numMaxTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.DirectumDataSetWrk, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDataBase As System.Windows.Forms.TextBox
    Friend WithEvents txtServerVer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents butGenEnquiry As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialogWrk As System.Windows.Forms.SaveFileDialog
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtCloseKey As System.Windows.Forms.TextBox
    Friend WithEvents txtOpenKey As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents butSelFile As System.Windows.Forms.Button
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents butRegApp As System.Windows.Forms.Button
    Friend WithEvents XIniTableAdapterWrk As DDRegistration.DirectumDataSetTableAdapters.XIniTableAdapter
    Friend WithEvents DirectumDataSetWrk As DDRegistration.DirectumDataSet
    Friend WithEvents butPasteOpenKey As System.Windows.Forms.Button
    Friend WithEvents butPasteCloseKey As System.Windows.Forms.Button
    Friend WithEvents txtCustomer As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPageReg As System.Windows.Forms.TabPage
    Friend WithEvents TabPageGen As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents butCreateUser As System.Windows.Forms.Button
    Friend WithEvents txtSpecUserPass As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtSpecUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cbRegisterAsDemo As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroupName As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents numMaxTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents chbGoodSpecUserPass As System.Windows.Forms.CheckBox
    Friend WithEvents chbGoodSpecUserName As System.Windows.Forms.CheckBox
    Friend WithEvents chbGoodGroupName As System.Windows.Forms.CheckBox
    Friend WithEvents chbGoodMaxTime As System.Windows.Forms.CheckBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtErrorList As System.Windows.Forms.TextBox

End Class

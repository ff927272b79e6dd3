' Stand-in for the Directum host program's SBLogon.LoginPoint, which these machines lack: a plain
' .NET class with that ProgId, placed beside DDRegistration.exe, so that CreateObject finds it. It
' does only what DDRegistration calls: it connects to the SQL server named in the key, and keeps
' the groups of the SYSTEM_GROUPS reference as MBUser rows with UserType 'Г'.

''' <summary>Connects to a Directum system named by a key of ServerName, DBName, UserName, Password and IsOSAuth.</summary>
<ProgId("SBLogon.LoginPoint")>
Public Class LoginPoint
    Public Function GetApplication(ByVal key As String) As SBApplication
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each part As String In key.Split(";"c)
            Dim pos As Integer = part.IndexOf("="c)
            If pos > 0 Then values(part.Substring(0, pos).Trim()) = part.Substring(pos + 1)
        Next
        If Not values.ContainsKey("UserName") Then
            Throw New COMException("OS authentication is not possible here: the key names no user.")
        End If
        Dim builder As New SqlConnectionStringBuilder
        builder.DataSource = values("ServerName")
        builder.InitialCatalog = values("DBName")
        builder.UserID = values("UserName")
        builder.Password = If(values.ContainsKey("Password"), values("Password"), "")
        Using connection As New SqlConnection(builder.ConnectionString)
            connection.Open()
        End Using
        Return New SBApplication(builder.ConnectionString)
    End Function
End Class

Public Class SBApplication
    Private ReadOnly factory As ReferencesFactory

    Friend Sub New(ByVal connectionString As String)
        factory = New ReferencesFactory(connectionString)
    End Sub

    Public ReadOnly Property ReferencesFactory() As ReferencesFactory
        Get
            Return factory
        End Get
    End Property
End Class

Public Class ReferencesFactory
    Private ReadOnly connectionString As String

    Friend Sub New(ByVal connectionString As String)
        Me.connectionString = connectionString
    End Sub

    Public Function ReferenceFactory(ByVal name As String) As ReferenceFactory
        If name <> "SYSTEM_GROUPS" Then
            Throw New COMException("Reference '" & name & "' is not kept by this stand-in.")
        End If
        Return New ReferenceFactory(connectionString)
    End Function
End Class

Public Class ReferenceFactory
    Private ReadOnly connectionString As String

    Friend Sub New(ByVal connectionString As String)
        Me.connectionString = connectionString
    End Sub

    Public Function GetComponent() As GroupsReference
        Return New GroupsReference(connectionString)
    End Function
End Class

''' <summary>
''' The groups, kept as MBUser rows with UserType 'Г'. Locate finds a record, OpenRecord or
''' Insert starts editing one, Requisites(name).Value sets its fields, Save writes it.
''' </summary>
Public Class GroupsReference
    Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {
        {"Код", "UserKod"}, {"Наименование", "UserName"}, {"ISBGroupCategory", "GroupCategory"}}

    Private ReadOnly connectionString As String
    Private connection As SqlConnection
    Private locatedID As Object
    Private editedID As Object
    Private isNew As Boolean
    Private isEditing As Boolean
    Private ReadOnly fields As New Dictionary(Of String, Requisite)

    Friend Sub New(ByVal connectionString As String)
        Me.connectionString = connectionString
    End Sub

    Public Sub Open()
        connection = New SqlConnection(connectionString)
        connection.Open()
    End Sub

    Public Function Locate(ByVal requisiteName As String, ByVal value As Object) As Boolean
        Dim command As New SqlCommand("SELECT UserID FROM MBUser WHERE UserType = N'Г' AND " & Columns(requisiteName) & " = @value", connection)
        command.Parameters.AddWithValue("@value", value)
        locatedID = command.ExecuteScalar()
        Return locatedID IsNot Nothing
    End Function

    Public Sub OpenRecord()
        If locatedID Is Nothing Then Throw New COMException("No record is located.")
        editedID = locatedID
        isNew = False
        isEditing = True
        fields.Clear()
    End Sub

    Public Sub Insert()
        editedID = Nothing
        isNew = True
        isEditing = True
        fields.Clear()
    End Sub

    Public Function Requisites(ByVal name As String) As Requisite
        If Not Columns.ContainsKey(name) Then Throw New COMException("Requisite '" & name & "' does not exist.")
        If Not fields.ContainsKey(name) Then fields(name) = New Requisite
        Return fields(name)
    End Function

    Public Sub Save()
        If Not isEditing Then Throw New COMException("No record is being edited.")
        Dim command As New SqlCommand("", connection)
        Dim assignments As New List(Of String)
        For Each field As KeyValuePair(Of String, Requisite) In fields
            Dim parameter As String = "@" & Columns(field.Key)
            command.Parameters.AddWithValue(parameter, If(field.Value.Value, DBNull.Value))
            assignments.Add(Columns(field.Key) & " = " & parameter)
        Next
        If isNew Then
            editedID = New SqlCommand("SELECT COALESCE(MAX(UserID), 0) + 1 FROM MBUser", connection).ExecuteScalar()
            command.CommandText = "INSERT INTO MBUser (UserID, UserType" & String.Concat(fields.Keys.Select(Function(k) ", " & Columns(k))) &
                ") VALUES (@UserID, N'Г'" & String.Concat(fields.Keys.Select(Function(k) ", @" & Columns(k))) & ")"
        Else
            command.CommandText = "UPDATE MBUser SET " & String.Join(", ", assignments) & " WHERE UserID = @UserID"
        End If
        command.Parameters.AddWithValue("@UserID", editedID)
        command.ExecuteNonQuery()
        isNew = False
    End Sub

    Public Sub CloseRecord()
        isEditing = False
        fields.Clear()
    End Sub
End Class

Public Class Requisite
    Private requisiteValue As Object

    Public Property Value() As Object
        Get
            Return requisiteValue
        End Get
        Set(ByVal value As Object)
            requisiteValue = value
        End Set
    End Property
End Class

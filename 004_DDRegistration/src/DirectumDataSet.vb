Imports System.Data.SqlClient

''' <summary>
''' The program's data set: the XIni settings table, where each row is a value stored under an
''' owner and a name.
''' </summary>
Public Class DirectumDataSet
    Inherits DataSet

    Private ReadOnly tableXIni As New XIniDataTable

    Public Sub New()
        DataSetName = "DirectumDataSet"
        Tables.Add(tableXIni)
    End Sub

    Public ReadOnly Property XIni() As XIniDataTable
        Get
            Return tableXIni
        End Get
    End Property

    ''' <summary>
    ''' The columns stand in the order that XIniTableAdapter.Insert takes them, so Item(2) is the
    ''' value.
    ''' </summary>
    Public Class XIniDataTable
        Inherits DataTable

        Public Sub New()
            TableName = "XIni"
            Columns.Add("Owner", GetType(String))
            Columns.Add("Name", GetType(String))
            Columns.Add("Value", GetType(String))
            Columns.Add("Text", GetType(String))
        End Sub
    End Class
End Class

Namespace DirectumDataSetTableAdapters

    ''' <summary>
    ''' Reads and writes rows of the XIni table through its own connection, which is opened for each
    ''' call and closed after it.
    ''' </summary>
    Public Class XIniTableAdapter
        Inherits System.ComponentModel.Component

        Private ReadOnly sqlConnection As New SqlConnection
        Private blnClearBeforeFill As Boolean

        Public ReadOnly Property Connection() As SqlConnection
            Get
                Return sqlConnection
            End Get
        End Property

        Public Property ClearBeforeFill() As Boolean
            Get
                Return blnClearBeforeFill
            End Get
            Set(ByVal value As Boolean)
                blnClearBeforeFill = value
            End Set
        End Property

        ''' <summary>
        ''' Fills the table with the rows stored under the given name.
        ''' </summary>
        Public Function Fill(ByVal dataTable As DirectumDataSet.XIniDataTable, ByVal Name As String) As Integer
            Dim adapter As New SqlDataAdapter(NewCommand("SELECT [Owner], [Name], [Value], [Text] FROM XIni WHERE [Name] = @Name", "@Name", Name))
            If blnClearBeforeFill Then
                dataTable.Clear()
            End If
            Return adapter.Fill(dataTable)
        End Function

        Public Function Update(ByVal Value As String, ByVal Name As String, ByVal Owner As String) As Integer
            Return Execute(NewCommand("UPDATE XIni SET [Value] = @Value WHERE [Name] = @Name AND [Owner] = @Owner", "@Value", Value, "@Name", Name, "@Owner", Owner))
        End Function

        Public Function Insert(ByVal Owner As String, ByVal Name As String, ByVal Value As String, ByVal Text As String) As Integer
            Return Execute(NewCommand("INSERT INTO XIni ([Owner], [Name], [Value], [Text]) VALUES (@Owner, @Name, @Value, @Text)", "@Owner", Owner, "@Name", Name, "@Value", Value, "@Text", Text))
        End Function

        ''' <summary>
        ''' Makes a command on the adapter's connection; the arguments after the text are pairs of
        ''' a parameter name and its value.
        ''' </summary>
        Private Function NewCommand(ByVal sText As String, ByVal ParamArray nameValues() As Object) As SqlCommand
            Dim command As New SqlCommand(sText, sqlConnection)
            For I As Integer = 0 To nameValues.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(nameValues(I)), If(nameValues(I + 1), DBNull.Value))
            Next
            Return command
        End Function

        Private Function Execute(ByVal command As SqlCommand) As Integer
            Dim blnWasClosed As Boolean = sqlConnection.State = ConnectionState.Closed
            If blnWasClosed Then
                sqlConnection.Open()
            End If
            Try
                Return command.ExecuteNonQuery()
            Finally
                If blnWasClosed Then
                    sqlConnection.Close()
                End If
            End Try
        End Function
    End Class
End Namespace

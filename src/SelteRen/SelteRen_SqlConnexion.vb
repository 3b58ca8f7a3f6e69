Imports System.Data.SqlClient
Imports System.Net

Namespace SelteRen
''' <summary>
''' Client of the licence database (SQL Server). Every call opens its own connection with a short timeout;
''' a failure never throws nor hangs: it returns no result and says why in its error message.
''' </summary>
Public Class SelteRen_SqlConnexion

    ''' <summary>Seconds allowed to find and open the server, and to run one command.</summary>
    Private Const TimeoutSeconds As Integer = 3

    Private ReadOnly _Server As String
    Private ReadOnly _ConnectionString As String

    Public Sub New(Database As String, Server As String, UserID As String, Password As String)
        _Server = Server
        _ConnectionString = New SqlConnectionStringBuilder With {
            .DataSource = Server, .InitialCatalog = Database, .UserID = UserID, .Password = Password,
            .ConnectTimeout = TimeoutSeconds, .Pooling = False}.ConnectionString
    End Sub


    ''' <summary>
    ''' Runs a query and returns the first column of its first row, or Nothing when the server can't answer
    ''' (ErrorMessage then says why; it is Nothing after a call that reached the server).
    ''' </summary>
    Public Function ExecuteScalar(Sql As String, ByRef ErrorMessage As String, ParamArray Parameters As SqlParameter()) As Object
        Return Execute(Sql, Parameters, ErrorMessage, Function(Cmd) Cmd.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Runs a statement and returns the number of rows it changed, or -1 when the server can't answer
    ''' (ErrorMessage then says why).
    ''' </summary>
    Public Function ExecuteNonQuery(Sql As String, ByRef ErrorMessage As String, ParamArray Parameters As SqlParameter()) As Integer
        Dim Rows As Object = Execute(Sql, Parameters, ErrorMessage, Function(Cmd) Cmd.ExecuteNonQuery())
        Return If(Rows Is Nothing, -1, CInt(Rows))
    End Function

    Private Function Execute(Sql As String, Parameters As SqlParameter(), ByRef ErrorMessage As String, Run As Func(Of SqlCommand, Object)) As Object
        ErrorMessage = Nothing
        Try
            ' A name that does not resolve is refused at once, before the slower connection attempt.
            Dim HostName As String = _Server.Replace("tcp:", "").Split(","c, "\"c)(0).Trim()
            Dim Lookup = Dns.GetHostAddressesAsync(HostName)
            If Not Lookup.Wait(TimeSpan.FromSeconds(TimeoutSeconds)) Then
                ErrorMessage = "the licence server " & _Server & " could not be found in time."
                Return Nothing
            End If

            Using Connection As New SqlConnection(_ConnectionString)
                Connection.Open()
                Using Cmd As New SqlCommand(Sql, Connection) With {.CommandTimeout = TimeoutSeconds}
                    If Parameters IsNot Nothing Then Cmd.Parameters.AddRange(Parameters)
                    Dim Value As Object = Run(Cmd)
                    Return If(TypeOf Value Is DBNull, Nothing, Value)
                End Using
            End Using

        Catch ex As Exception
            Dim Cause As Exception = If(TypeOf ex Is AggregateException, ex.GetBaseException(), ex)
            ErrorMessage = "the licence server " & _Server & " could not be reached (" & Cause.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault() & ")."
            Return Nothing
        End Try
    End Function

End Class
End Namespace

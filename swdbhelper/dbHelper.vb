''' <summary>
''' Runs command text on one of the application's connections, opening the connection when it is
''' closed, and reopening it first when bAlwaysReconnect is set.
''' </summary>
Public Class dbHelper

    Public Shared bAlwaysReconnect As Boolean

    Public Shared Function ExecuteReader(ByVal Connection As SqlConnection, ByVal CommandType As CommandType, ByVal CommandText As String) As SqlDataReader
        Return PrepareCommand(Connection, CommandType, CommandText).ExecuteReader()
    End Function

    Public Shared Function ExecuteNonQuery(ByVal Connection As SqlConnection, ByVal CommandType As CommandType, ByVal CommandText As String) As Integer
        Return PrepareCommand(Connection, CommandType, CommandText).ExecuteNonQuery()
    End Function

    Private Shared Function PrepareCommand(ByVal Connection As SqlConnection, ByVal CommandType As CommandType, ByVal CommandText As String) As SqlCommand
        If bAlwaysReconnect Then
            Connection.Close()
        End If
        If Connection.State <> ConnectionState.Open Then
            Connection.Open()
        End If
        Dim cmd As New SqlCommand(CommandText, Connection)
        cmd.CommandType = CommandType
        Return cmd
    End Function

End Class

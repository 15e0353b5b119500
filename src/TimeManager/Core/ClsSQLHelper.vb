Namespace Global.TimeManager.Core
    ''' <summary>
    ''' Opens connections and runs commands for one account. The connection string is read from
    ''' the TIMEMANAGER_CONNECTION setting.
    ''' </summary>
    Public Class ClsSQLHelper
        ''' <summary>
        ''' The constructor stores the account id here. None of the methods shown read it, and the
        ''' connection string does not depend on it.
        ''' </summary>
        Private vAccountId As Integer

        Public Sub New(ByVal AccountId As Integer)
            vAccountId = AccountId
        End Sub

        Public Function connString() As String
            ' Reads the environment variable on every call, so a changed value is used from the
            ' next connection on. When the variable is unset, the result is Nothing, and cn.Open
            ' in OpenDatabaseConnection throws.
            Return Environment.GetEnvironmentVariable("TIMEMANAGER_CONNECTION")
        End Function

        ''' <summary>
        ''' Returns a connection that is already open. The caller owns it and must close it. The
        ''' entity classes do this in a Finally block through CloseDatabaseConncetion.
        ''' </summary>
        Public Function OpenDatabaseConnection() As SqlConnection
            Dim cn As New SqlConnection(connString())
            cn.Open()
            Return cn
        End Function

        Private Function CreateCommand(ByVal cn As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, Optional ByVal params As SqlParameter() = Nothing) As SqlCommand
            Dim cmd As New SqlCommand(cmdText, cn)
            cmd.CommandType = cmdType
            If params IsNot Nothing Then
                For Each p As SqlParameter In params
                    ' ADO.NET treats a parameter whose Value is Nothing as not supplied. Swapping
                    ' in DBNull.Value sends SQL NULL instead.
                    If p.Value Is Nothing Then p.Value = DBNull.Value
                    ' A SqlParameter can belong to only one command's collection at a time, so
                    ' every call needs freshly built parameter objects.
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>The reader keeps the connection open; the caller closes it.</summary>
        Public Function ExecuteReader(ByVal cn As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, Optional ByVal params As SqlParameter() = Nothing) As SqlDataReader
            ' The command runs on the caller's connection without CommandBehavior.CloseConnection.
            ' Closing the reader leaves cn open, so the caller must still close it.
            Return CreateCommand(cn, cmdType, cmdText, params).ExecuteReader()
        End Function

        Public Function ExecuteScalar(ByVal connectionString As String, ByVal cmdType As CommandType, ByVal cmdText As String, Optional ByVal params As SqlParameter() = Nothing) As Object
            ' Unlike ExecuteReader, this method takes a connection string and opens and disposes
            ' its own connection for each call. Callers pass connString().
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                ' ExecuteScalar returns Nothing when no row comes back and DBNull when the first
                ' cell is NULL. Returning inside Using still disposes the connection.
                Return CreateCommand(cn, cmdType, cmdText, params).ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery(ByVal connectionString As String, ByVal cmdType As CommandType, ByVal cmdText As String, Optional ByVal params As SqlParameter() = Nothing) As Integer
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Return CreateCommand(cn, cmdType, cmdText, params).ExecuteNonQuery()
            End Using
        End Function

        Public Sub CloseDatabaseConncetion(ByVal cn As SqlConnection)
            ' The Nothing check lets Finally blocks call this even when OpenDatabaseConnection
            ' threw before cn was assigned.
            If cn IsNot Nothing Then cn.Close()
        End Sub
    End Class
End Namespace

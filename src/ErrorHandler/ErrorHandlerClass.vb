Namespace Global.ErrorHandler
    ''' <summary>
    ''' Records an error message with its account and time in the error log table, where it can be
    ''' read back. A failure to record is swallowed so that the caller's own error path goes on.
    ''' </summary>
    Public Class ErrorHandlerClass
        Public Sub GetErrorMessage(ByVal vMessage As String, ByVal vAccountId As Integer)
            Try
                Dim objSql As New TimeManager.Core.ClsSQLHelper(vAccountId)
                objSql.ExecuteNonQuery(objSql.connString(), CommandType.StoredProcedure, "spInsertErrorLog",
                    New SqlParameter() {New SqlParameter("@AccountId", vAccountId), New SqlParameter("@Message", vMessage), New SqlParameter("@LoggedOn", Now)})
            Catch ex As Exception
                Trace.WriteLine(vAccountId & " " & vMessage & " (not logged: " & ex.Message & ")")
            End Try
        End Sub
    End Class
End Namespace

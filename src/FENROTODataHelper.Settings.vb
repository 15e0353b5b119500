' Partial class that runs settings stored procedures for shift breaks, an ignore count and time
' zones. Every method clears the shared error state, then runs one parameterised EXEC text command
' through objSql. The scalar methods convert the result with Convert.ToInt32, and GetTimeZoneById
' copies reader rows into a new DataTable. On any exception a method sets vErrorFlag and a
' vErrorLog prefixed with its name, then returns 0 or Nothing. A 0 result alone cannot tell a
' failure from a stored 0, so callers check the flag.
Partial Public Class FENROTODataHelper

    Public Function GetMBreakmin(ByVal vEmpId As Integer, ByVal vShiftId As Integer, ByVal vProcessDate As Date) As Integer
        Try
            Call ClearErrors()
            Dim strQuery As String
            strQuery = "EXEC spGetMBreakmin @EmpId, @ShiftId, @ProcessDate"
            ' The .Date call drops the time of day, so the procedure always receives midnight of
            ' the process date.
            Dim params() As SqlClient.SqlParameter = {New SqlClient.SqlParameter("@EmpId", vEmpId), New SqlClient.SqlParameter("@ShiftId", vShiftId), New SqlClient.SqlParameter("@ProcessDate", vProcessDate.Date)}
            Dim Ids As Integer
            ' A result that cannot be converted to Int32 throws here, and the Catch turns that
            ' into 0 with the error flag set.
            Ids = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, params))
            Return Ids
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetMBreakmin :" & ex.Message
            Return 0
        End Try
    End Function

    Public Function GetIgnoreCount() As Integer
        Try
            Call ClearErrors()
            Dim strQuery As String
            strQuery = "EXEC spGetIgnoreCount"
            Dim IgCount As Integer
            ' The procedure takes no parameters, so Nothing is passed in place of a parameter
            ' array.
            IgCount = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, Nothing))
            Return IgCount
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetIgnoreCount :" & ex.Message
            Return 0
        End Try
    End Function

    Public Function GetTimezoneByBranchId(vBranchId As Integer) As Integer
        Try
            ClearErrors()
            Dim strQuery As String
            strQuery = "EXEC spGetTimezoneByBranchId @BranchId "
            Dim params() As SqlClient.SqlParameter = {New SqlClient.SqlParameter("@BranchId", vBranchId)}
            Dim Ids As Integer
            Ids = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, params))
            Return Ids
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTimezoneByBranchId :" & ex.Message
            Return 0
        End Try
    End Function

    Public Function GetTimeZoneById(vTZId As Integer) As DataTable
        Dim dtTimeIn As New DataTable
        Dim dr As SqlClient.SqlDataReader
        Dim cnn As SqlClient.SqlConnection = Nothing
        Try
            Call ClearErrors()
            ' Columns added without a type default to String, so both values are stored as text.
            dtTimeIn.Columns.Add("TimezoneName")
            dtTimeIn.Columns.Add("TimezoneId")
            Dim strQuery As String
            strQuery = "EXEC spGetTimeZoneById @TZId"
            Dim params() As SqlClient.SqlParameter = {New SqlClient.SqlParameter("@TZId", vTZId)}
            ' The connection is opened by hand because a reader needs it to stay open; the Finally
            ' block closes it on both the success and the failure path, even after Return.
            cnn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cnn, CommandType.Text, strQuery, params)
            While dr.Read
                ' Reader columns TimeZones and TimeZonesId are mapped by position onto
                ' TimezoneName and TimezoneId.
                dtTimeIn.Rows.Add(dr("TimeZones"), dr("TimeZonesId"))
            End While
            dr.Close()
            Return dtTimeIn
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTimeZoneById :" & ex.Message
            ' Failure yields Nothing rather than an empty table, so callers must test for Nothing
            ' before reading rows.
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cnn)
        End Try
    End Function

End Class

' Reads and deletes attendance time records through stored procedures, building each EXEC
' statement as text and passing it to the shared objSql helper. Reader-based methods open a
' connection, copy each row into a DataTable whose typed columns are defined first, and close the
' connection in Finally. Delete and scalar methods pass objSql.connString instead of an open
' connection. Every method calls ClearErrors first and, on any exception, sets vErrorFlag and
' vErrorLog and returns Nothing, False, 0 or a preset default instead of throwing, so callers must
' check the flag or the result. Option Strict Off lets Object results from ExecuteScalar be
' assigned to Date and Integer without explicit casts.
Option Strict Off

Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports TimeManager.Branch
Imports TimeManager.Employee
Imports TimeManager.Trainee
Imports TimeManager.Trainer
Imports TimeManager.Leave
Imports TimeManager.Shift
Imports TimeManager.Training
Imports TimeManager.LeaveManagement

Partial Public Class FENROTODataHelper


    ''' <summary>
    ''' Returns a one-column table of timestamps for vDUID and the branch, covering all of the day
    ''' of LastProcessTimeStamp and all of the following day; returns Nothing on failure.
    ''' </summary>
    Public Function GetTimeLogForAxBranchFPPWD(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim cmd As SqlCommand
        Dim sdr As SqlDataReader
        Dim sSQL As String = ""
        Dim dt As DataTable
        Dim conn As SqlConnection = Nothing

        Try
            ClearErrors()
            ' The column is typed DateTime, so each string added below is converted back to a
            ' DateTime when the row is stored, and the chosen string format decides how much
            ' precision survives.
            dt = New DataTable
            With dt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            Dim ToTransDate As Date
            ToTransDate = LastProcessTimeStamp.AddDays(1)
            ' The time of day of LastProcessTimeStamp is discarded for the lower bound, and the
            ' upper bound is the last second of the next day: a value of day D at 14:25 sends D
            ' 00:00:00 and D+1 23:59:59. vDUID is sent unquoted; the branch id is sent as a quoted
            ' literal.
            sSQL = "EXEC  spGetTimeLogForAxBranchFPPWD " & vDUID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") & "', '" & ToTransDate.ToString("yyyy-MM-dd 23:59:59") & "', '" & vBranchId & "' ;"

            conn = objSql.OpenDatabaseConnection()
            sdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)

            ' Rows are kept in the order the procedure returns them, with no sorting or duplicate
            ' removal here.
            While sdr.Read
                ' This compares two strings, not two dates. Because yyyy/MM/dd HH:mm text sorts in
                ' time order, the test works like a date comparison. A timestamp exactly at
                ' midnight of the literal's day formats as a prefix of the literal, so it compares
                ' smaller and takes the Else branch.
                If Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    ' Later timestamps are cut to the minute, so 08:15:42 is stored as 08:15:00
                    ' after conversion into the DateTime column.
                    dt.Rows.Add(Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    ' Timestamps at or before the literal keep their seconds.
                    dt.Rows.Add(Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While
            ' The reader is closed before Finally closes the connection it reads from.
            sdr.Close()

            Return dt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTimeLogForAxBranchFPPWD DB:" & ex.Message
            Return Nothing
        Finally
            ' Finally also runs after Return dt, so the connection is released on success and on
            ' failure; conn starts as Nothing, so a failure before opening passes Nothing here.
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Same as GetTimeLogForAxBranchFPPWD, but it calls a different procedure and the lower bound
    ''' keeps the full time of LastProcessTimeStamp, so only records from that moment onward are
    ''' requested.
    ''' </summary>
    Public Function GetTimeLogForAxBranchLastTr(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim cmd As SqlCommand
        Dim sdr As SqlDataReader
        Dim sSQL As String = ""
        Dim dt As DataTable
        Dim conn As SqlConnection = Nothing

        Try
            ClearErrors()
            dt = New DataTable
            With dt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            Dim ToTransDate As Date
            ToTransDate = LastProcessTimeStamp.AddDays(1)
            ' A value of day D at 14:25:30 sends D 14:25:30 and D+1 23:59:59, unlike the midnight
            ' lower bound in GetTimeLogForAxBranchFPPWD.
            sSQL = "EXEC  spGetTimeLogForAxBranchLastTR " & vDUID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & ToTransDate.ToString("yyyy-MM-dd 23:59:59") & "', '" & vBranchId & "' ;"

            conn = objSql.OpenDatabaseConnection()
            sdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)

            While sdr.Read
                ' Same textual cut-off as in GetTimeLogForAxBranchFPPWD: later timestamps lose
                ' their seconds and earlier ones keep them.
                If Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    dt.Rows.Add(Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    dt.Rows.Add(Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While
            sdr.Close()

            Return dt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTimeLogForAxBranchLastTr DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Combines the spGetTimeLogForAxBranchFPPWDLastTR procedure with the time-preserving lower
    ''' bound used in GetTimeLogForAxBranchLastTr.
    ''' </summary>
    Public Function GetTimeLogForAxBranchFPPWDLastTr(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim cmd As SqlCommand
        Dim sdr As SqlDataReader
        Dim sSQL As String = ""
        Dim dt As DataTable
        Dim conn As SqlConnection = Nothing

        Try
            ClearErrors()
            dt = New DataTable
            With dt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            Dim ToTransDate As Date
            ToTransDate = LastProcessTimeStamp.AddDays(1)
            ' The window runs from the exact LastProcessTimeStamp to the last second of the
            ' following day.
            sSQL = "EXEC  spGetTimeLogForAxBranchFPPWDLastTR " & vDUID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & ToTransDate.ToString("yyyy-MM-dd 23:59:59") & "', '" & vBranchId & "' ;"

            conn = objSql.OpenDatabaseConnection()
            sdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)

            While sdr.Read
                ' Same string comparison and minute truncation as the two methods above.
                If Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    dt.Rows.Add(Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    dt.Rows.Add(Convert.ToDateTime(sdr.Item("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While
            sdr.Close()

            Return dt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTimeLogForAxBranchFPPWDLastTr DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Returns True once ExecuteNonQuery completes without an exception, whether or not any rows
    ''' were deleted. Returns False and sets the error fields otherwise.
    ''' </summary>
    Public Function DeleteBreakTRByAttRegId(ByVal vAttRegId As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()
            sSQL = "EXEC spDeleteBreakTMByAttRegIdNew '" & vAttRegId & "'"
            ' The connection string is passed rather than an open connection, so this method has
            ' no connection of its own to close.
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeleteBreakTRByAttRegId : " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as DeleteBreakTRByAttRegId, but it calls the shift-record delete procedure.
    ''' </summary>
    Public Function DeleteSTRByAttRegId(ByVal vAttRegId As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()
            sSQL = "EXEC spDeleteShiftTRByAttRegIdNew '" & vAttRegId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeleteSTRByAttRegId: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the branch timestamp from the procedure as a Date, or the preset TmpDate value if
    ''' the call or the conversion fails.
    ''' </summary>
    Public Function GetBranchCretaedTS(ByVal vBranchId As Integer) As Date
        Dim sSQL As String
        Dim TmpDate As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)

        Try
            ClearErrors()

            sSQL = "EXEC spGetBranchCreatedTS '" & vBranchId & "'"
            ' Under Option Strict Off the Object result is converted to Date implicitly. A DBNull
            ' result cannot be converted and throws, so the Catch returns the untouched preset
            ' default with vErrorFlag set.
            TmpDate = objSql.ExecuteScalar(objSql.connString, CommandType.Text, sSQL, Nothing)

            Return TmpDate
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetBranchCretaedTS :" + ex.Message
            Return TmpDate
        End Try

    End Function

    ''' <summary>
    ''' Returns the transfer rows for an employee and branch within a date range, mapped into a
    ''' four-column table, or Nothing on failure.
    ''' </summary>
    Public Function GetEmpTransferDetails(ByVal vEmpId As Integer, ByVal vBranchId As Integer, ByVal vFromDate As Date, ByVal vToDate As Date) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        ' The table is created at declaration, before the Try, so its columns are defined before
        ' ClearErrors runs.
        Dim dt As New DataTable
        Dim conn As SqlConnection = Nothing

        Try
            With dt
                .Columns.Add("EmpId").DataType = GetType(System.Int32)
                .Columns.Add("TransferDate").DataType = GetType(System.DateTime)
                .Columns.Add("OldBranchId").DataType = GetType(System.Int32)
                .Columns.Add("NewBranchId").DataType = GetType(System.Int32)
            End With
            ClearErrors()

            ' Both range bounds are sent as dates without a time part; whether the end day is
            ' included is decided by the procedure.
            sSQL = "EXEC spGetEmpTransferDetailsAll '" & vEmpId & "','" & vBranchId & "','" & vFromDate.ToString("yyyy-MM-dd") & "','" & vToDate.ToString("yyyy-MM-dd") & "'"
            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                ' Source columns Transfer_Date, Old_BranchId and New_BranchId are copied into
                ' renamed columns by position. A source column that is missing or renamed makes
                ' Item throw, and the whole call returns Nothing.
                dt.Rows.Add(objRdr.Item("EmpId"), objRdr.Item("Transfer_Date"), objRdr.Item("Old_BranchId"), objRdr.Item("New_BranchId"))
            End While
            objRdr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTransferDetails :" + ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the procedure yields at least one row. No column values are read, so only
    ''' whether a row exists decides the result.
    ''' </summary>
    Public Function CheckAttTMValid(ByVal AttRegId As Integer, ByVal EmpId As Integer, ByVal SelectDate As Date) As Boolean
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim conn As SqlConnection = Nothing

        Try
            ClearErrors()
            sSQL = "EXEC spCheckAttTMValid '" & AttRegId & "','" & EmpId & "','" & SelectDate.ToString("yyyy-MM-dd") & "'"
            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            ' HasRows is checked before any Read, and the reader is closed on both branches before
            ' the connection is released in Finally.
            If objRdr.HasRows Then
                objRdr.Close()
                Return True
            Else
                objRdr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            ' Only the raw exception message is logged here, without the method-name prefix most
            ' other methods add.
            vErrorLog = ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the branch id for the employee, or 0 on failure. A DBNull result also fails the
    ''' implicit Integer conversion and returns 0, so callers cannot tell "no branch" apart from an
    ''' error without checking vErrorFlag.
    ''' </summary>
    Public Function GetBranchIdByEmpId(ByVal vEmpId As Integer) As Integer
        Dim sSQL As String
        Dim vBranchId As Integer = 0

        Try
            ClearErrors()
            sSQL = "EXEC spGetBranchIdByEmpId '" & vEmpId & "'"
            vBranchId = objSql.ExecuteScalar(objSql.connString, CommandType.Text, sSQL, Nothing)
            Return vBranchId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetBranchIdByEmpId DB: " + ex.Message
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the employee and branch id pairs that the procedure gives for the employee on the
    ''' given day, or Nothing on failure.
    ''' </summary>
    Public Function GetEmpAuxBrByTr(ByVal vEmpId As Integer, ByVal vTrDate As Date) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim dt As New DataTable
        Dim conn As New SqlConnection

        Try
            ClearErrors()
            With dt
                .Columns.Add("EmpId").DataType = GetType(System.Int32)
                .Columns.Add("BranchId").DataType = GetType(System.Int32)
            End With

            sSQL = "EXEC spGetEmpAuxBrByTR '" & vEmpId & "','" & vTrDate.ToString("yyyy-MM-dd") & "'"

            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                ' Reads Employee_id and Branch_id from the result and stores them under the
                ' table's EmpId and BranchId names.
                dt.Rows.Add(objRdr.Item("Employee_id"), objRdr.Item("Branch_id"))
            End While
            objRdr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpAuxBrByTr DB :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Returns attendance rows for an employee and attendance registration, or Nothing on failure.
    ''' Each row holds the date, in-time and out-time.
    ''' </summary>
    Public Function GetTRByAttIdEmpId(ByVal vAttRegId As Integer, ByVal vEmpId As Integer, ByVal vProcDate As Date, ByVal VLastEarnOutTime As Date) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim dt As New DataTable
        Dim conn As New SqlConnection

        Try
            ClearErrors()
            With dt
                .Columns.Add("EmployeeId").DataType = GetType(System.Int32)
                .Columns.Add("AttRegId").DataType = GetType(System.Int32)
                .Columns.Add("BranchId").DataType = GetType(System.Int32)
                .Columns.Add("AttDate").DataType = GetType(System.DateTime)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
            End With

            ' The employee id is sent before the registration id, in the reverse of this method's
            ' parameter order. vProcDate is sent as a day only, while VLastEarnOutTime keeps its
            ' seconds.
            sSQL = "EXEC spGetTRByAttIdEmpId '" & vEmpId & "','" & vAttRegId & "','" & vProcDate.ToString("yyyy-MM-dd") & "','" & VLastEarnOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"

            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                ' Date is reduced to the day, while InTime and OutTime keep their seconds, unlike
                ' the minute-level pair methods below. A NULL InTime or OutTime makes
                ' Convert.ToDateTime throw, so one such row makes the whole call return Nothing.
                dt.Rows.Add(objRdr.Item("Employee_id"), objRdr.Item("AttReg_Id"), objRdr.Item("Branch_ID"), Convert.ToDateTime(objRdr.Item("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(objRdr.Item("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToDateTime(objRdr.Item("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))
            End While
            objRdr.Close()
            objSql.CloseDatabaseConncetion(conn)
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTRByAttIdEmpId DB: " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the time record rows that spGetInComPair gives for an employee on a processing day,
    ''' including the record id as TrId, or Nothing on failure.
    ''' </summary>
    Public Function GetInComPair(ByVal vEmpId As Integer, ByVal vProcDate As Date) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim dt As New DataTable
        Dim conn As New SqlConnection

        Try
            ClearErrors()
            With dt
                .Columns.Add("TrId").DataType = GetType(System.Int32)
                .Columns.Add("EmpId").DataType = GetType(System.Int32)
                .Columns.Add("AttRegId").DataType = GetType(System.Int32)
                .Columns.Add("TMDate").DataType = GetType(System.DateTime)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
            End With

            sSQL = "EXEC spGetInComPair '" & vEmpId & "','" & vProcDate.ToString("yyyy-MM-dd") & "'"

            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                ' In and out times are cut to the minute before storage, so 17:59:48 becomes
                ' 17:59:00. A NULL time in any row throws, and the whole call returns Nothing.
                dt.Rows.Add(objRdr.Item("id"), objRdr.Item("Employee_id"), objRdr.Item("AttReg_Id"), Convert.ToDateTime(objRdr.Item("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(objRdr.Item("InTime")).ToString("yyyy-MM-dd HH:mm"), Convert.ToDateTime(objRdr.Item("OutTime")).ToString("yyyy-MM-dd HH:mm"))
            End While
            objRdr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetInComPair DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Same as GetInComPair, with the branch id sent as a third argument to spGetInComPairBranch.
    ''' </summary>
    Public Function GetInComPairBranch(ByVal vEmpId As Integer, ByVal vProcDate As Date, ByVal vBranchId As Integer) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim dt As New DataTable
        Dim conn As New SqlConnection

        Try
            ClearErrors()
            With dt
                .Columns.Add("TrId").DataType = GetType(System.Int32)
                .Columns.Add("EmpId").DataType = GetType(System.Int32)
                .Columns.Add("AttRegId").DataType = GetType(System.Int32)
                .Columns.Add("TMDate").DataType = GetType(System.DateTime)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
            End With

            sSQL = "EXEC spGetInComPairBranch '" & vEmpId & "','" & vProcDate.ToString("yyyy-MM-dd") & "','" & vBranchId & "'"

            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                ' Same minute truncation and NULL behaviour as GetInComPair.
                dt.Rows.Add(objRdr.Item("id"), objRdr.Item("Employee_id"), objRdr.Item("AttReg_Id"), Convert.ToDateTime(objRdr.Item("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(objRdr.Item("InTime")).ToString("yyyy-MM-dd HH:mm"), Convert.ToDateTime(objRdr.Item("OutTime")).ToString("yyyy-MM-dd HH:mm"))
            End While
            objRdr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetInComPairBranch DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the visibility hours scalar for a branch. On failure the preset 0 is returned, as it
    ''' is when the conversion of a DBNull result throws.
    ''' </summary>
    Public Function GetVisibilityHours(ByVal vBranchId As Integer) As Integer
        Dim sSQL As String
        Dim vVisibilityHours As Integer = 0

        Try
            ClearErrors()
            sSQL = "EXEC spGetVisibilityHours '" & vBranchId & "'"
            vVisibilityHours = objSql.ExecuteScalar(objSql.connString, CommandType.Text, sSQL, Nothing)
            Return vVisibilityHours
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return vVisibilityHours
        End Try

    End Function

    ''' <summary>
    ''' Returns the time records that spGetTRByPrCrDate gives for an employee across a previous and
    ''' a current date, with times cut to the minute, or Nothing on failure.
    ''' </summary>
    Public Function GetTRByPrCrDate(ByVal vEmpId As Integer, ByVal vPreDate As Date, ByVal vCurDate As Date) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim dt As New DataTable
        Dim conn As New SqlConnection

        Try
            ClearErrors()
            With dt
                .Columns.Add("TrId").DataType = GetType(System.Int32)
                .Columns.Add("EmpId").DataType = GetType(System.Int32)
                .Columns.Add("AttRegId").DataType = GetType(System.Int32)
                .Columns.Add("TMDate").DataType = GetType(System.DateTime)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
            End With

            ' The previous date is sent as a day only, while the current date is sent with an
            ' explicit midnight time part.
            sSQL = "EXEC spGetTRByPrCrDate '" & vEmpId & "','" & vPreDate.ToString("yyyy-MM-dd") & "','" & vCurDate.ToString("yyyy-MM-dd 00:00:00") & "'"

            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                ' A NULL InTime or OutTime in any row throws, so the method returns Nothing
                ' instead of a partial table.
                dt.Rows.Add(objRdr.Item("id"), objRdr.Item("Employee_id"), objRdr.Item("AttReg_Id"), Convert.ToDateTime(objRdr.Item("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(objRdr.Item("InTime")).ToString("yyyy-MM-dd HH:mm"), Convert.ToDateTime(objRdr.Item("OutTime")).ToString("yyyy-MM-dd HH:mm"))
            End While
            objRdr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Same as GetTRByPrCrDate, restricted by the branch id sent as a fourth argument.
    ''' </summary>
    Public Function GetTRByPrCrDateBranch(ByVal vEmpId As Integer, ByVal vPreDate As Date, ByVal vCurDate As Date, ByVal vBranchId As Integer) As DataTable
        Dim sSQL As String
        Dim objRdr As SqlDataReader
        Dim dt As New DataTable
        Dim conn As New SqlConnection

        Try
            ClearErrors()
            With dt
                .Columns.Add("TrId").DataType = GetType(System.Int32)
                .Columns.Add("EmpId").DataType = GetType(System.Int32)
                .Columns.Add("AttRegId").DataType = GetType(System.Int32)
                .Columns.Add("TMDate").DataType = GetType(System.DateTime)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
            End With

            ' Date formats match GetTRByPrCrDate: the previous date as a day only, the current
            ' date at midnight.
            sSQL = "EXEC spGetTRByPrCrDateBranch '" & vEmpId & "','" & vPreDate.ToString("yyyy-MM-dd") & "','" & vCurDate.ToString("yyyy-MM-dd 00:00:00") & "','" & vBranchId & "'"

            conn = objSql.OpenDatabaseConnection()
            objRdr = objSql.ExecuteReader(conn, CommandType.Text, sSQL, Nothing)
            While objRdr.Read
                dt.Rows.Add(objRdr.Item("id"), objRdr.Item("Employee_id"), objRdr.Item("AttReg_Id"), Convert.ToDateTime(objRdr.Item("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(objRdr.Item("InTime")).ToString("yyyy-MM-dd HH:mm"), Convert.ToDateTime(objRdr.Item("OutTime")).ToString("yyyy-MM-dd HH:mm"))
            End While
            objRdr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTRByPrCrDateBranch :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try

    End Function

    ''' <summary>
    ''' Runs the shift total-hours delete for one attendance registration. Returns True when no
    ''' exception occurs, whatever the row count.
    ''' </summary>
    Public Function DelShiftTotalHour(ByVal vAttRegId As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()

            sSQL = "EXEC spDelShiftTotalHour '" & vAttRegId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DelShiftTotalHour DB:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as DelShiftTotalHour, using spDelVariTotalHour. Returns False and sets the
    ''' error fields on any exception.
    ''' </summary>
    Public Function DelVariTotalHour(ByVal vAttRegId As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()

            sSQL = "EXEC spDelVariTotalHour '" & vAttRegId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DelVariTotalHour DB:" & ex.Message
            Return False
        End Try
    End Function

End Class

' Data access for attendance registers, time records, shift allocations, branch timestamps and
' earned leave, where each method wraps one stored procedure run through objSql. Every method
' calls ClearErrors, builds an EXEC text and executes it. On any exception it sets vErrorFlag to
' True, stores a prefixed message in vErrorLog and returns a fallback value instead of throwing.
' Most arguments are inlined as quoted literals; only two methods pass SqlParameter values. The
' fallbacks (False, 0, an empty string, Nothing or a date sentinel) can look like normal results,
' so callers read vErrorFlag after a call to tell a failure from an empty answer. Reader-based
' methods open their own connection and close it in Finally, while scalar and non-query calls pass
' objSql.connString.
Imports System.Data.SqlClient

Partial Public Class FENROTODataHelper

    ''' <summary>
    ''' Writes an attendance register row through spInsertattendRegister. True means only that no
    ''' exception was raised, because rows affected are never checked. Each value is inlined as a
    ''' quoted literal, so employee 5, status 1 and branch 3 give '5','&lt;date&gt;','1','3', and
    ''' the procedure converts the text.
    ''' </summary>
    Public Function StoreAttendanceRegister(ByVal vEmpId As Integer, ByVal AttDate As Date, _
                                            ByVal AttStatus As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            ' AttDate keeps only year, month and day, and any time part is dropped. The register
            ' insert, Aux insert, register-id lookup, process update and branch-status update use
            ' slashes here, while most other date strings in these methods use dashes.
            Dim strQuery = "EXEC spInsertattendRegister '" & vEmpId & "','" & AttDate.ToString("yyyy/MM/dd") & "','" & AttStatus & "','" & vBranchId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            ' On failure the flag and a method-tagged message are set and False is returned, so a
            ' caller must check the result before assuming the row was written.
            vErrorFlag = True
            vErrorLog = "DB_StoreAttendanceRegister :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes the same arguments in the same format as StoreAttendanceRegister but calls
    ''' spInsertattendRegisterForAux. The two differ only in the procedure called and the vErrorLog
    ''' tag.
    ''' </summary>
    Public Function StoreAttendanceRegisterForAux(ByVal vEmpId As Integer, ByVal AttDate As Date, _
                                            ByVal AttStatus As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spInsertattendRegisterForAux '" & vEmpId & "','" & AttDate.ToString("yyyy/MM/dd") & "','" & AttStatus & "','" & vBranchId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_StoreAttendanceRegisterForAux :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a register id by employee, date, status and branch through ExecuteScalar. A result
    ''' of 0 can mean either not found or an error.
    ''' </summary>
    Public Function GetAttendanceRegisterId(ByVal vEmpId As Integer, ByVal AttDate As Date, ByVal AttStatus As Integer, _
                                            ByVal vBranchId As Integer) As Integer
        Dim RegAttId As Integer = 0
        Try
            ClearErrors()
            Dim strQuery = "EXEC spgetRegAttId '" & vEmpId & "','" & AttDate.ToString("yyyy/MM/dd") & "','" & AttStatus & "','" & vBranchId & "'"
            ' The scalar is converted implicitly to Integer, so a Nothing result becomes 0. A
            ' value that cannot convert, such as DBNull, throws and reaches the Catch, which
            ' returns the still-zero RegAttId.
            RegAttId = objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return RegAttId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetAttendanceRegisterId :" & ex.Message
            Return RegAttId
        End Try
    End Function
    ''' <summary>
    ''' Asks spCheckWeekHoliday for the branch's week holiday and returns the WeekDay text. No rows
    ''' gives an empty string, which is also the value returned on error.
    ''' </summary>
    Public Function CheckWeekdayHoliday(ByVal vBranchId As Integer) As String
        Dim conn As SqlClient.SqlConnection = Nothing

        Try
            ClearErrors()
            Dim strWeek As String = String.Empty
            Dim strQuery = "EXEC spCheckWeekHoliday '" & vBranchId & "'"
            conn = objSql.OpenDatabaseConnection
            Dim dtrToken As SqlClient.SqlDataReader = objSql.ExecuteReader(conn, CommandType.Text, strQuery, Nothing)
            ' Each row overwrites strWeek, so when several rows come back only the last one read
            ' is returned.
            While dtrToken.Read
                ' The column value is converted implicitly to String. A DBNull would throw, and
                ' the method would then return String.Empty with vErrorFlag set.
                strWeek = dtrToken("WeekDay")
            End While
            dtrToken.Close()
            Return strWeek
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckWeekdayHoliday" & ex.Message
            Return String.Empty
        Finally
            ' Runs on both the success and the error path. It also runs when
            ' OpenDatabaseConnection itself threw, in which case conn is still Nothing.
            objSql.CloseDatabaseConncetion(conn)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when spGetHalfDayLeave yields at least one row for that employee and day, and
    ''' never reads the column values. False covers both no rows and a failed call, and vErrorFlag
    ''' tells them apart.
    ''' </summary>
    Public Function CheckHalfDayLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        Dim conn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            Dim Query = "EXEC spGetHalfDayLeave '" & pd.ToString("yyyy-MM-dd") & "','" & vEmpId & "';"
            conn = objSql.OpenDatabaseConnection
            Dim drData As SqlClient.SqlDataReader = objSql.ExecuteReader(conn, CommandType.Text, Query, Nothing)
            ' HasRows checks for a result without advancing the reader, so no Read is needed
            ' before closing.
            If drData.HasRows Then
                drData.Close()
                Return True
            Else
                drData.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckHalfDayLeave : " & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the branch's last download time from spGetBranchLastDownloadTimeStamp, or the
    ''' sentinel that ldt starts with when the call or its conversion throws.
    ''' </summary>
    Public Function GetBranchLastDownloadTimeStamp(ByVal vBranchID As Integer) As Date
        Dim ldt As Date = New DateTime(1900, 1, 1, 0, 0, 0)
        Try
            ClearErrors()
            Dim strQuery = "EXEC spGetBranchLastDownloadTimeStamp '" & vBranchID & "'"
            ' The scalar is converted implicitly to Date, and a Nothing result yields the default
            ' Date value rather than the sentinel. A comparison against the sentinel therefore
            ' only detects the exception path.
            ldt = objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return ldt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetBranchLastDownloadTimeStamp :" & ex.Message
            Return ldt
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as GetBranchLastDownloadTimeStamp but reads
    ''' spGetBranchLastProcessTimeStamp.
    ''' </summary>
    Public Function GetBranchLastProcessTimeStamp(ByVal vBranchId As Integer) As Date
        Dim ldt As Date = New DateTime(1900, 1, 1, 0, 0, 0)

        Try
            ClearErrors()
            Dim strQuery = "EXEC spGetBranchLastProcessTimeStamp '" & vBranchId & "'"
            ldt = objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return ldt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetBranchLastProcessTimeStamp :" & ex.Message
            Return ldt
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other branch lookups, the branch id arrives as a String and is sent as a
    ''' SqlParameter rather than as inlined text.
    ''' </summary>
    Public Function GetMaxLastDownloadTimeStamp(ByVal vBranchId As String) As Date
        Dim ldt As Date = New DateTime(1900, 1, 1, 0, 0, 0)
        Try
            ClearErrors()
            Dim strQuery = "EXEC spGetMaxDownloadTimeStamp @BranchId"
            ' The If operator replaces a Nothing vBranchId with an empty string, so the parameter
            ' always carries a value and the procedure receives an empty string rather than NULL.
            ldt = objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, New SqlParameter() {New SqlParameter("@BranchId", If(vBranchId, String.Empty))})
            Return ldt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetMaxLastDownloadTimeStamp :" & ex.Message
            Return ldt
        End Try
    End Function
    ''' <summary>
    ''' Updates the register row for the employee, date and branch with vStatus through
    ''' spUpdateAttendanceRegisterForProcess. vLastProcessDate is sent as a year/month/day string
    ''' with no time.
    ''' </summary>
    Public Function UpdateAttendanceRegister(ByVal vEmpId As Integer, ByVal vLastProcessDate As Date, ByVal vStatus As Integer, _
                                             ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateAttendanceRegisterForProcess '" & vEmpId & "','" & vLastProcessDate.ToString("yyyy/MM/dd") & "','" & vStatus & "','" & vBranchId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateAttendanceRegister :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the earn-leave settings for a branch on a given date into a two-column table. Reader
    ''' fields EarnLeave_Percentage and Working_Hour fill the differently named columns
    ''' EarnLeavePersentage and WorkingHours.
    ''' </summary>
    Public Function GetEarnLeaveSysByBrId(ByVal vBrId As Integer, ByVal vCurDate As Date) As DataTable
        Dim EarnLeave As New DataTable
        Dim conn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            ' The columns are added without a type, so DataTable makes them String and each value
            ' is stored as text that callers must convert back.
            With EarnLeave
                .Columns.Add("EarnLeavePersentage")
                .Columns.Add("WorkingHours")
            End With
            Dim strQuery = "EXEC spGetEarnLeaveSysByBrId '" & vBrId & "','" & vCurDate.ToString("yyyy-MM-dd") & "'"
            conn = objSql.OpenDatabaseConnection()
            Dim dtrData As SqlClient.SqlDataReader = objSql.ExecuteReader(conn, CommandType.Text, strQuery, Nothing)
            While dtrData.Read
                EarnLeave.Rows.Add(dtrData("EarnLeave_Percentage"), dtrData("Working_Hour"))
            End While
            dtrData.Close()
            Return EarnLeave
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEarnLeaveSysByBrId :" & ex.Message
            ' Nothing, not an empty table, signals failure. An empty table means the procedure
            ' returned no rows.
            Return Nothing

        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try
    End Function
    ''' <summary>
    ''' Reads the employee's earned-leave balances from SpGetEmployeeEarnLeaveData into EmpId,
    ''' AvailableLeave and AvailableConLeave, filled from Emp_Id, TotalEarns_Hours and
    ''' TotalConEarn_Hours. The columns are untyped String, and the method returns Nothing on error.
    ''' </summary>
    Public Function GetEmployeeAvailableLeave(ByVal EmpId As Integer) As DataTable
        Dim AvailableLeave As New DataTable
        Dim conn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            With AvailableLeave
                .Columns.Add("EmpId")
                .Columns.Add("AvailableLeave")
                .Columns.Add("AvailableConLeave")
            End With
            Dim strQuery = "EXEC SpGetEmployeeEarnLeaveData '" & EmpId & "'"
            conn = objSql.OpenDatabaseConnection()
            Dim dtrData As SqlClient.SqlDataReader = objSql.ExecuteReader(conn, CommandType.Text, strQuery, Nothing)
            While dtrData.Read
                AvailableLeave.Rows.Add(dtrData("Emp_Id"), dtrData("TotalEarns_Hours"), dtrData("TotalConEarn_Hours"))
            End While
            dtrData.Close()
            Return AvailableLeave
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmployeeAvailableLeave : " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(conn)
        End Try
    End Function
    ''' <summary>
    ''' Sends vAvailableDay to spUpdateEmployeeEarnLeave. The &amp; operator turns the Double into
    ''' text using the current culture's number format, so 2.5 is sent as '2.5' only where the
    ''' decimal separator is a dot.
    ''' </summary>
    Public Function UpdateEmployeeEarnLeave(ByVal vEmpId As Integer, ByVal vAvailableDay As Double) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateEmployeeEarnLeave '" & vEmpId & "','" & vAvailableDay & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateEmployeeEarnLeave :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has the same shape as UpdateEmployeeEarnLeave but calls spUpdateEmpConEL, and the Double
    ''' becomes culture-dependent text in the same way.
    ''' </summary>
    Public Function UpdateEmpConEL(ByVal vEmpId As Integer, ByVal vAvailableDay As Double) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateEmpConEL '" & vEmpId & "','" & vAvailableDay & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateEmpConEL :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a register id by employee, date and branch, without the status filter that
    ''' GetAttendanceRegisterId uses. A result of 0 means not found or failed.
    ''' </summary>
    Public Function GetAttendanceRegId(ByVal vEmpId As Integer, ByVal vRecDate As Date, ByVal vBranchId As Integer) As Integer
        Dim AttRegId As Integer = 0
        Try
            ClearErrors()
            Dim strQuery = "EXEC spGetAttRegId '" & vEmpId & "','" & vRecDate.ToString("yyyy-MM-dd") & "','" & vBranchId & "'"
            AttRegId = objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return AttRegId
        Catch ex As Exception
            vErrorFlag = True
            ' Unlike the other methods, the log holds only the exception message, with no method
            ' tag.
            vErrorLog = ex.Message
            Return AttRegId
        End Try
    End Function
    ''' <summary>
    ''' Sets a status on the employee's register row for vAttDate at vBranchId through
    ''' spUpdateAttendRegBranchStatus.
    ''' </summary>
    Public Function UpdateAttendRegBranchStatus(ByVal vEmpId As Integer, ByVal vAttDate As Date, ByVal vStatus As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateAttendRegBranchStatus '" & vEmpId & "','" & vAttDate.ToString("yyyy/MM/dd") & "','" & vStatus & "','" & vBranchId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateAttendRegBranchStatus DB:" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a reprocessed time record linking employee, register id and shift through
    ''' spAddTimeRecordReprocess. The ten values are passed to EXEC by position, so their order here
    ''' must match the procedure's parameter order.
    ''' </summary>
    Public Function SaveTimeRecordReprocess(ByVal EmpID As Integer, ByVal RegAttId As Integer, ByVal Shift_id As Integer, _
                    ByVal RecDate As Date, ByVal InTime As Date, ByVal OutTime As Date, ByVal Defaulter As Integer, _
                    ByVal Approved As Integer, ByVal vChgStatus As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            ' RecDate is sent as a date only, while InTime and OutTime keep the full date and
            ' 24-hour time. An out time at 06:00 on the day after a 22:00 in time therefore stays
            ' ordered after it.
            Dim strQuery = "EXEC spAddTimeRecordReprocess '" & EmpID & "', '" & RegAttId & "', '" & _
                            Shift_id & "', '" & RecDate.Date.ToString("yyyy-MM-dd") & "', '" & _
                            InTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & _
                            Defaulter & "','" & Approved & "','" & vChgStatus & "' ,'" & vBranchId & "';"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "SaveTimeRecordReprocess :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets vChgStatus on the time records for a register id and branch through
    ''' spUpdateTimeRecordsByAttRegId.
    ''' </summary>
    Public Function UpdateTimeRecordByAttRegId(ByVal vAttRegId As Integer, ByVal vChgStatus As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateTimeRecordsByAttRegId '" & vAttRegId & "','" & vChgStatus & "','" & vBranchId & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTimeRecordByAttRegId DB:" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Works like UpdateTimeRecordByAttRegId but takes no branch argument, passing only the
    ''' register id and change status.
    ''' </summary>
    Public Function UpdateTRStatusByAttId(ByVal vAttRegId As Integer, ByVal vChgStatus As Integer) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateTRStatusByAttId '" & vAttRegId & "','" & vChgStatus & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTRStatusByAttId DB:" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates one time record, selected by vTrId, with a valid-entry value and a change status.
    ''' </summary>
    Public Function UpdateTimeRecordReprocess(ByVal vTrId As Integer, ByVal vValidEntry As Integer, ByVal vChgStatus As Integer) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateTimeRecordReprocess '" & vTrId & "','" & vValidEntry & "','" & vChgStatus & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTimeRecordReprocess DB:" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a register id by employee and date only, with no status or branch filter. A result
    ''' of 0 again means not found or failed.
    ''' </summary>
    Public Function GetAttRegIdByEIdDate(ByVal vEmpId As Integer, ByVal vAttDate As Date) As Integer
        Dim AttRegId As Integer = 0
        Try
            ClearErrors()
            Dim strQuery = "EXEC spGetAttRegIdByEIDDate '" & vEmpId & "','" & vAttDate.ToString("yyyy-MM-dd") & "'"
            AttRegId = objSql.ExecuteScalar(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return AttRegId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetAttRegIdByEIdDate DB:" & ex.Message
            Return AttRegId
        End Try
    End Function
    Public Function UpdateTMRecStatusRemark(ByVal vTrId As Integer, ByVal vValidEntry As Integer, ByVal vChgStatus As Integer, ByVal vRemark As String) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spUpdateTMRecStatusRemark '" & vTrId & "','" & vValidEntry & "','" & vChgStatus & "',@Remark"
            ' A Nothing remark is sent as an empty string.
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, New SqlParameter() {New SqlParameter("@Remark", If(vRemark, String.Empty))})
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTMRecStatusRemark DB:" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the shifts allocated to an employee by spGetAllocatedShiftsForProcess over a two-day
    ''' window, as a typed table. Returns Nothing on error.
    ''' </summary>
    Public Function GetEmployeeShiftByDate(ByVal vEmpId As Integer, ByVal vShiftDate As Date) As DataTable
        Dim dtEmpShift As New DataTable
        Dim Conn As New SqlClient.SqlConnection
        Try
            ClearErrors()
            With dtEmpShift
                ' Typed columns make the DataTable convert each added value, so the strings built
                ' from the reader below are parsed back into DateTime and Integer.
                .Columns.Add("EmployeeId").DataType() = GetType(Integer)
                .Columns.Add("ShiftId").DataType() = GetType(Integer)
                .Columns.Add("StartDate").DataType() = GetType(DateTime)
                .Columns.Add("EndDate").DataType() = GetType(DateTime)
                .Columns.Add("SInTime").DataType() = GetType(DateTime)
                .Columns.Add("SOutTime").DataType() = GetType(DateTime)
                .Columns.Add("PlusDay").DataType() = GetType(Integer)
            End With


            Dim Query As String

            ' For a shift date D the procedure receives D-1 and D, so allocations that cover the
            ' previous day are returned as well.
            Query = "EXEC spGetAllocatedShiftsForProcess '" & vEmpId & "','" & vShiftDate.AddDays(-1).ToString("yyyy-MM-dd") & "','" & vShiftDate.ToString("yyyy-MM-dd") & "'"

            Conn = objSql.OpenDatabaseConnection
            Dim drData As SqlClient.SqlDataReader = objSql.ExecuteReader(Conn, CommandType.Text, Query, Nothing)
            While drData.Read
                ' StartDate and EndDate are cut to the date only. InTime and OutTime are cut to a
                ' time-of-day string that parses back into a DateTime with a date part unrelated
                ' to the record, so only the time of day in SInTime and SOutTime is meaningful.
                ' PlusDay is copied as is.
                dtEmpShift.Rows.Add(drData("Emp_Id"), drData("Shift_id"), Convert.ToDateTime(drData("StartDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(drData("EndDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(drData("InTime")).ToString("HH:mm:ss"), Convert.ToDateTime(drData("OutTime")).ToString("HH:mm:ss"), drData("PlusDay"))
            End While
            drData.Close()
            Return dtEmpShift
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmployeeShiftByDate DB :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same typed table over the same two-day window as GetEmployeeShiftByDate, but
    ''' filters by branch through spGetEmpShiftsBranch.
    ''' </summary>
    Public Function GetEmpShiftByDateBranch(ByVal vEmpId As Integer, ByVal vShiftDate As Date, ByVal vBranchId As Integer) As DataTable
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim dtEmpShift As New DataTable
        Try
            ClearErrors()
            With dtEmpShift
                .Columns.Add("EmployeeId").DataType() = GetType(Integer)
                .Columns.Add("ShiftId").DataType() = GetType(Integer)
                .Columns.Add("StartDate").DataType() = GetType(DateTime)
                .Columns.Add("EndDate").DataType() = GetType(DateTime)
                .Columns.Add("SInTime").DataType() = GetType(DateTime)
                .Columns.Add("SOutTime").DataType() = GetType(DateTime)
                .Columns.Add("PlusDay").DataType() = GetType(Integer)
            End With

            Dim Query As String
            ClearErrors()
            Query = "EXEC spGetEmpShiftsBranch '" & vEmpId & "','" & vShiftDate.AddDays(-1).ToString("yyyy-MM-dd") & "','" & vShiftDate.ToString("yyyy-MM-dd") & "','" & vBranchId & "'"

            Conn = objSql.OpenDatabaseConnection
            Dim drData As SqlClient.SqlDataReader = objSql.ExecuteReader(Conn, CommandType.Text, Query, Nothing)
            While drData.Read

                dtEmpShift.Rows.Add(drData("Emp_Id"), drData("Shift_id"), Convert.ToDateTime(drData("StartDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(drData("EndDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(drData("InTime")).ToString("HH:mm:ss"), Convert.ToDateTime(drData("OutTime")).ToString("HH:mm:ss"), drData("PlusDay"))
            End While
            drData.Close()
            Return dtEmpShift
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpShiftByDateBranch :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Stores a shift time record through spStoreShiftTimeRecord with eleven positional values.
    ''' vIntTime, vOutTime, vRInTime and vROutTime all keep the date and 24-hour time, while vDate
    ''' is sent as a date only.
    ''' </summary>
    Public Function StoreShiftTimeRecord(ByVal vEmpId As Integer, ByVal vAttRegId As Integer, ByVal vShiftId As Integer, _
                            ByVal vDate As Date, ByVal vIntTime As Date, ByVal vOutTime As Date, ByVal vDefaulter As Integer, _
                            ByVal vApproved As Integer, ByVal vBranchId As Integer, ByVal vRInTime As Date, ByVal vROutTime As Date) As Boolean
        Try
            ClearErrors()
            Dim strQuery = "EXEC spStoreShiftTimeRecord '" & vEmpId & "','" & vAttRegId & "','" & vShiftId & "','" & vDate.ToString("yyyy-MM-dd") & "', " & _
            " '" & vIntTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vDefaulter & "', " & _
            " '" & vApproved & "','" & vBranchId & "','" & vRInTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vROutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQuery, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreShiftTimeRecord DB :" & ex.Message
            Return False
        End Try
    End Function

End Class

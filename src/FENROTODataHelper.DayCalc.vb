' Wraps stored procedures for leave day counts, time records, rounding settings, approval states
' and raw clock logs, each method building an EXEC text command from its arguments. Writes go
' through objSql.ExecuteNonQuery with the connection string. Reads open a connection, copy rows
' from a SqlDataReader into a DataTable whose column names differ from the database names, and
' close the connection in Finally. Scalar checks go through ExecuteScalar and convert the result
' to Integer. No method lets an exception escape: each one sets vErrorFlag and a method-prefixed
' vErrorLog, then returns False or Nothing, so callers must check the return value or the flag.
Imports System.Data
Imports System.Data.SqlClient
Imports TimeManager.Core


Partial Public Class FENROTODataHelper


    ''' <summary>
    ''' Records a day value for one employee, leave type and date. Returns True once the procedure
    ''' runs without an exception, and False after logging one. Every argument is quoted, so the
    ''' procedure receives the integers and the double as text that SQL Server converts to its
    ''' parameter types.
    ''' </summary>
    Public Function InsertDateWiseDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAttDate As Date, ByVal vDayValue As Double) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            ' The date is cut to yyyy-MM-dd, so any time of day on vAttDate is not sent. The
            ' double is joined with &, which formats it with the current culture, e.g. 0.5 becomes
            ' '0.5' under a culture whose decimal separator is a dot.
            StrQuery = "EXEC spInsertDateWiseDayCalc '" & vEmpId & "'," & _
                                                     "'" & vLeaveId & "'," & _
                                                     "'" & vAttDate.ToString("yyyy-MM-dd") & "'," & _
                                                     "'" & vDayValue & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_InsertDateWiseDayCalc :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same argument layout as InsertDateWiseDayCalc but runs the update procedure, so
    ''' both must keep the parameter order the procedures expect. True only means no exception was
    ''' raised, because no result of ExecuteNonQuery is used.
    ''' </summary>
    Public Function UpdateDateWiseDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAttDate As Date, ByVal vDayValue As Double) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spUpdateDateWiseDayCalc '" & vEmpId & "'," & _
                                                    "'" & vLeaveId & "'," & _
                                                    "'" & vAttDate.ToString("yyyy-MM-dd") & "'," & _
                                                    "'" & vDayValue & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateDateWiseDayCalc :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads week totals for an employee, leave type and week-ending date into a five-column table,
    ''' mapping Emp_Id and Leave_Id to EmpId and LeaveId. Returns an empty table when no rows match
    ''' and Nothing on any failure.
    ''' </summary>
    Public Function GetWeekWiseDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vWeekEnd As Date) As DataTable
        Dim Dt As New DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Try
            ClearErrors()
            ClearErrors()
            With Dt.Columns
                .Add("Id")
                .Add("EmpId")
                .Add("LeaveId")
                ' Only WeekEnd is typed DateTime. The other columns default to String, so Id,
                ' EmpId and WeekValue come back as text and callers must convert them.
                .Add("WeekEnd").DataType = System.Type.GetType("System.DateTime")
                .Add("WeekValue")
            End With

            StrQuery = "EXEC spGetWeekWiseDayCalc '" & vEmpId & "'," & _
                                                  "'" & vLeaveId & "'," & _
                                                  "'" & vWeekEnd.ToString("yyyy-MM-dd") & "'"
            ' The reader needs its connection open while rows are read, so this method opens one
            ' and hands it to ExecuteReader instead of passing the connection string.
            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    ' WeekEnd is formatted to yyyy-MM-dd, then parsed back by the DateTime column,
                    ' so the time part is lost: a value at 18:30 is stored as midnight of the same
                    ' day. A DBNull WeekEnd makes Convert.ToDateTime throw InvalidCastException,
                    ' which lands in the Catch and returns Nothing.
                    .Rows.Add(objDR("Id"),
                              objDR("Emp_Id"),
                              objDR("Leave_Id"),
                              Convert.ToDateTime(objDR("WeekEnd")).ToString("yyyy-MM-dd"),
                              objDR("WeekValue")
                        )
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetWeekWiseDayCalc :" & ex.Message

            Return Nothing
        Finally
            ' Runs after Return Dt as well as after a failure, so the connection is handed back on
            ' both paths.
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function


    ''' <summary>
    ''' Stores a week value keyed by employee, leave type and week-ending date, quoting its
    ''' arguments like InsertDateWiseDayCalc. Only the date part of vWeekEnd is sent.
    ''' </summary>
    Public Function InsertWeekWiseDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vWeekEnd As Date, ByVal vWeekValue As Double) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spInsertWeekWiseDayCalc '" & vEmpId & "'," & _
                                                     "'" & vLeaveId & "'," & _
                                                     "'" & vWeekEnd.ToString("yyyy-MM-dd") & "'," & _
                                                     "'" & vWeekValue & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_InsertWeekWiseDayCalc :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Declared As Object, so the True or False it returns is boxed. Callers comparing the result
    ''' must convert it, unlike with the Boolean-typed updates.
    ''' </summary>
    Public Function UpdateWeekWiseDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vWeekEnd As Date, ByVal vWeekValue As Double) As Object
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spUpdateWeekWiseDayCalc '" & vEmpId & "'," & _
                                                  "'" & vLeaveId & "'," & _
                                                  "'" & vWeekEnd.ToString("yyyy-MM-dd") & "'," & _
                                                  "'" & vWeekValue & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateWeekWiseDayCalc :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the allocation rows for one employee and leave type. The Allocated_Days column is
    ''' exposed as AvailDays, so code reading this table uses that name. All three columns are
    ''' untyped strings.
    ''' </summary>
    Public Function GetEmployeeLeaveEmpIdLId(ByVal vEmpId As Integer, ByVal vLeaveId As Integer) As DataTable
        Dim Dt As New DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Try
            ClearErrors()
            With Dt.Columns
                .Add("EmpId")
                .Add("LeaveId")
                .Add("AvailDays")
            End With

            StrQuery = "EXEC spGetEmployeeLeaveEmpIdLId '" & vEmpId & "'," & _
                                                     "'" & vLeaveId & "'"
            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    .Rows.Add(objDR("Emp_Id"), _
                              objDR("Leave_Id"), _
                              objDR("Allocated_Days"))
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmployeeLeaveEmpIdLId :" & ex.Message

            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Writes an allocated day total for an employee and leave type. vAllocatedDays is turned into
    ''' text with the current culture before it is quoted.
    ''' </summary>
    Public Function InsertEmpTotalDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAllocatedDays As Double) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spInsertEmpTotalDayCalc '" & vEmpId & "'," & _
                                                     "'" & vLeaveId & "'," & _
                                                     "'" & vAllocatedDays & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_InsertEmpTotalDayCalc :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Update counterpart of InsertEmpTotalDayCalc, taking the same three arguments in the same
    ''' order.
    ''' </summary>
    Public Function UpdateEmpTotalDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAllocatedDays As Double) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spUpdateEmpTotalDayCalc '" & vEmpId & "'," & _
                                                  "'" & vLeaveId & "'," & _
                                                  "'" & vAllocatedDays & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateEmpTotalDayCalc :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the calculation log rows for one leave type, renaming Calc_Status, Old_Value and
    ''' New_Value to their unseparated names. Only CreatedOn is typed.
    ''' </summary>
    Public Function CheckLeaveStatusLog(ByVal vLeaveId As Integer) As DataTable
        Dim Dt As New DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Try
            ClearErrors()
            With Dt.Columns
                .Add("LeaveId")
                .Add("CalcStatus")
                .Add("OldValue")
                .Add("NewValue")
                .Add("CreatedOn").DataType = System.Type.GetType("System.DateTime")
            End With

            StrQuery = "EXEC spCheckLeaveStatusLog '" & vLeaveId & "'"
            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    ' CreatedOn passes through yyyy-MM-dd text before the DateTime column parses
                    ' it back, so entries keep only their date. A null CreatedOn throws, and the
                    ' whole call then returns Nothing rather than a partial table.
                    .Rows.Add(objDR("Leave_Id"), _
                              objDR("Calc_Status"), _
                              objDR("Old_Value"), _
                              objDR("New_Value"), _
                              Convert.ToDateTime(objDR("CreatedOn")).ToString("yyyy-MM-dd"))
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckLeaveStatusLog :" & ex.Message

            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first value of the procedure's result as an Integer. Convert.ToInt32 maps
    ''' Nothing to 0 but throws on DBNull, so a missing value and a NULL value take different paths.
    ''' </summary>
    Public Function CheckVisibilityStatus(ByVal vBranchId As Integer) As Integer
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spCheckVisibilityStatus '" & vBranchId & "'"
            Dim retval As Integer
            retval = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, StrQuery))
            Return retval
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckVisibilityStatus :" & ex.Message

            ' Nothing in an Integer function is 0, so a failure returns the same value as a
            ' genuine 0 result. Only vErrorFlag tells the two apart.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches time records for an employee and branch between a previous date and the current
    ''' date. Each row holds the record id, the attendance register id, and the date and in and out
    ''' times as formatted text.
    ''' </summary>
    Public Function GetTRCurrentTSInPrevious(ByVal vEmpId As Integer, ByVal vPreviousDate As Date, ByVal vCurrntDate As Date, ByVal vBranchId As Integer) As DataTable
        Dim Dt As New DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Try
            ClearErrors()
            With Dt.Columns
                .Add("TRId")
                .Add("AttRegId")
                .Add("AttDate")
                .Add("InTime")
                .Add("OutTime")
            End With

            ' vPreviousDate is sent as a bare date, while vCurrntDate is pinned to midnight with a
            ' literal 00:00:00, so neither reaches the procedure with its time of day.
            StrQuery = "EXEC spGetTRCurrentTSInPrevious '" & vEmpId & "'," & _
                                                     "'" & vPreviousDate.ToString("yyyy-MM-dd") & "'," & _
                                                    "'" & vCurrntDate.ToString("yyyy-MM-dd 00:00:00") & "'," & _
                                                     "'" & vBranchId & "'"
            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    ' All five columns are untyped, so AttDate is stored as yyyy-MM-dd text and
                    ' InTime and OutTime as yyyy-MM-dd HH:mm:ss text. A record whose OutTime is
                    ' NULL makes Convert.ToDateTime throw, and the method then returns Nothing
                    ' instead of the rows read so far.
                    .Rows.Add(objDR("id"), _
                               objDR("AttReg_Id"), _
                               Convert.ToDateTime(objDR("Date")).ToString("yyyy-MM-dd"), _
                               Convert.ToDateTime(objDR("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), _
                              Convert.ToDateTime(objDR("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                             )
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTRCurrentTSInPrevious :" & ex.Message

            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Runs the out-time update for one time record and attendance register entry. Only the date
    ''' part of vAttDate is sent, not its time of day.
    ''' </summary>
    Public Function UpdateTrOutTime(ByVal vTrId As Integer, ByVal vAttRegId As Integer, ByVal vAttDate As Date) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spUpdateTrOutTime '" & vTrId & "'," & _
                                                "'" & vAttRegId & "'," & _
                                                "'" & vAttDate.ToString("yyyy-MM-dd") & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateTrOutTime :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes no arguments and copies every row the procedure returns into two string columns,
    ''' storing Round_Status as RoundStatus and Deduction_Status as DeductStatus.
    ''' </summary>
    Public Function CheckRoundDeductStatus() As DataTable
        Dim StrQuery As String

        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Dim Dt As New DataTable
        Try
            ClearErrors()
            With Dt.Columns
                .Add("RoundStatus")
                .Add("DeductStatus")
            End With

            StrQuery = "EXEC spCheckRoundDeductStatus"

            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    .Rows.Add(objDR("Round_Status"), _
                              objDR("Deduction_Status")
                             )
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckRoundDeductStatus :" & ex.Message

            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Reads the rounding and grace settings for one branch. The three round-off amounts are typed
    ''' Int32, so a value that cannot convert makes Rows.Add throw and the call return Nothing. The
    ''' status and grace columns stay strings.
    ''' </summary>
    Public Function GetBranchRounding(ByVal vBranchId As Integer) As DataTable
        Dim StrQuery As String

        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Dim Dt As New DataTable
        Try
            ClearErrors()
            With Dt.Columns
                .Add("InTimeRoundOff").DataType = System.Type.GetType("System.Int32")
                .Add("OutTimeRoundOff").DataType = System.Type.GetType("System.Int32")
                .Add("OTRoundOff").DataType = System.Type.GetType("System.Int32")
                .Add("InTimeROStatus")
                .Add("OutTimeROStatus")
                .Add("OTROStatus")
                .Add("InGraceTime")
                .Add("OutGraceTime")
                .Add("EarlyLateGrace")
            End With

            StrQuery = "EXEC spGetBranchRounding '" & vBranchId & "'"

            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    ' Source columns ending in RoundOffStatus are stored under the shorter
                    ' ROStatus names, and the order of these values must match the column order
                    ' declared above.
                    .Rows.Add(objDR("InTimeRoundOff"), _
                              objDR("OutTimeRoundOff"), _
                              objDR("OTRoundOff"), _
                              objDR("InTimeRoundOffStatus"), _
                              objDR("OutTimeRoundOffStatus"), _
                              objDR("OTRoundOffStatus"), _
                              objDR("InGraceTime"), _
                              objDR("OutGraceTime"), _
                              objDR("EarlyLateGrace")
                             )
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_GetBranchRounding :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Saves rounded in and out times for one record. Unlike the date-only writes, both values keep
    ''' hours, minutes and seconds, so 09:07:30 is sent as 09:07:30.
    ''' </summary>
    Public Function UpdateRoundSTR(ByVal vSTRId As Integer, ByVal vRInTime As Date, ByVal vROutTime As Date) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spUpdateRoundSTR '" & vSTRId & "'," & _
                                             "'" & vRInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'," & _
                                             "'" & vROutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateRoundSTR :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a late or early flag against one attendance register entry, passing the integer
    ''' through quoted and unchanged.
    ''' </summary>
    Public Function UpdateLateEarlyFlag(ByVal vAttRegId As Integer, ByVal vLateEarlyFlag As Integer) As Boolean
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spUpdateLateEarlyFlag '" & vAttRegId & "'," & _
                                                 "'" & vLateEarlyFlag & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, StrQuery)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateLateEarlyFlag :" & ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar result for one employee as an Integer, following the same
    ''' rules as CheckVisibilityStatus: DBNull throws, and a failure returns 0 with vErrorFlag set.
    ''' </summary>
    Public Function GetPWDapproveStatus(ByVal vEmpId As Integer) As Integer
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spGetPWDapproveStatus '" & vEmpId & "'"
            Dim retval As Integer
            retval = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, StrQuery))
            Return retval
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetPWDapproveStatus :" & ex.Message

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same scalar pattern as GetPWDapproveStatus but through spGetHWapproveStatus. A 0 result must
    ''' be checked against vErrorFlag before it is trusted as a status.
    ''' </summary>
    Public Function GetHWapproveStatus(ByVal vEmpId As Integer) As Integer
        Try
            ClearErrors()
            Dim StrQuery As String
            StrQuery = "EXEC spGetHWapproveStatus '" & vEmpId & "'"
            Dim retval As Integer
            retval = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, StrQuery))
            Return retval
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetHWapproveStatus :" & ex.Message

            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Loads raw clock timestamps for one employee into a single-column table named tblTimeLog. The
    ''' range covers the day of LastProcessTimeStamp and the whole following day.
    ''' </summary>
    Public Function GetEmpTimeLogFP(ByVal vEmpId As Integer, ByVal LastProcessTimeStamp As DateTime) As DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Dim Dt As DataTable
        Dim NextDay As DateTime
        Try
            ClearErrors()
            Dt = New DataTable

            With Dt
                With .Columns
                    .Add("TimeStamp").DataType = System.Type.GetType("System.DateTime")
                End With

                .TableName = "tblTimeLog"
            End With

            ' The window starts at midnight of the last processed day and ends at 23:59:59 of the
            ' next. For a stamp on day D at 14:20, that gives D 00:00:00 to D+1 23:59:59, so
            ' punches earlier on D are read again.
            NextDay = LastProcessTimeStamp.AddDays(1)
            ' vEmpId is left unquoted here, unlike in the other procedure calls in this class.
            StrQuery = "EXEC  spGetEmpTimeLogFP " & vEmpId & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") & "', " _
                        & "'" & NextDay.ToString("yyyy-MM-dd 23:59:59") & "';"

            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    ' Each stamp is formatted year first with the invariant culture and compared
                    ' as text against a fixed cutoff. Zero-padded, year-first text sorts in the
                    ' same order as the times, so this works as a chronological test. Stamps after
                    ' the cutoff lose their seconds: 08:15:42 becomes 08:15 and is stored as
                    ' 08:15:00 once the DateTime column parses it. Earlier stamps keep their
                    ' seconds.
                    If Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00" Then
                        Dt.Rows.Add(Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                    Else
                        Dt.Rows.Add(Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                    End If
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogFP :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same window, cutoff and seconds handling as GetEmpTimeLogFP, but reads through
    ''' spGetEmpTimeLogFPHW. A change to the cutoff must be made in all three time log readers to
    ''' keep them consistent.
    ''' </summary>
    Public Function GetEmpTimeLogFPHW(ByVal vEmpId As Integer, ByVal LastProcessTimeStamp As DateTime) As DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Dim Dt As DataTable
        Dim NextDay As DateTime
        Try
            ClearErrors()
            Dt = New DataTable

            With Dt
                With .Columns
                    .Add("TimeStamp").DataType = System.Type.GetType("System.DateTime")
                End With

                .TableName = "tblTimeLog"
            End With

            NextDay = LastProcessTimeStamp.AddDays(1)
            StrQuery = "EXEC  spGetEmpTimeLogFPHW " & vEmpId & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") & "', " _
                        & "'" & NextDay.ToString("yyyy-MM-dd 23:59:59") & "';"

            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    If Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00" Then
                        Dt.Rows.Add(Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                    Else
                        Dt.Rows.Add(Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                    End If
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogFPHW :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

    ''' <summary>
    ''' Like GetEmpTimeLogFP, except the window starts at the exact time of LastProcessTimeStamp
    ''' instead of midnight, e.g. D 14:20:00 to D+1 23:59:59.
    ''' </summary>
    Public Function GetEmpTimeLogFPLastTr(ByVal vEmpId As Integer, ByVal LastProcessTimeStamp As DateTime) As DataTable
        Dim StrQuery As String
        Dim objDR As SqlDataReader
        Dim Conn As SqlConnection = Nothing
        Dim Dt As DataTable
        Dim NextDay As DateTime
        Try
            ClearErrors()
            Dt = New DataTable

            With Dt
                With .Columns
                    .Add("TimeStamp").DataType = System.Type.GetType("System.DateTime")
                End With

                .TableName = "tblTimeLog"
            End With

            NextDay = LastProcessTimeStamp.AddDays(1)
            ' Keeping HH:mm:ss in the start bound lets the procedure skip punches before the last
            ' processed moment, while the end bound still runs to 23:59:59 of the next day.
            StrQuery = "EXEC  spGetEmpTimeLogFPLastTr " & vEmpId & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "', " _
                        & "'" & NextDay.ToString("yyyy-MM-dd 23:59:59") & "';"

            Conn = objSql.OpenDatabaseConnection()
            objDR = objSql.ExecuteReader(Conn, CommandType.Text, StrQuery)
            With Dt
                While objDR.Read
                    ' Applies the same cutoff test as the other two readers. Later stamps lose
                    ' their seconds, so a punch at 14:20:30 read after a last process at 14:20:00
                    ' comes back as 14:20:00, equal to the start of the window.
                    If Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00" Then
                        Dt.Rows.Add(Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                    Else
                        Dt.Rows.Add(Convert.ToDateTime(objDR("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                    End If
                End While
                objDR.Close()
            End With
            Return Dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogFPLastTr :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Conn)
        End Try
    End Function

End Class

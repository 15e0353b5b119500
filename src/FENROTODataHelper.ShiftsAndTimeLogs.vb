Imports System.Data.SqlClient
Imports TimeManager.Core

Partial Public Class FENROTODataHelper


    Public Function UpdateShiftTimeRecord(ByVal vSTRID As Integer, ByVal vShiftId As Integer, ByVal vIntTime As Date,
                                          ByVal vOutTime As Date, ByVal vDefaulter As Integer, ByVal vApproved As Integer,
                                          ByVal vBranchId As Integer, ByVal vRInTime As Date, ByVal vROutTime As Date) As Boolean
        Try

            ' Each method here calls ClearErrors before doing any work. In this file, vErrorFlag
            ' and vErrorLog are written only in the Catch blocks, so a successful call leaves them
            ' exactly as ClearErrors left them.
            ClearErrors()

            Dim vSQL As String

            ' Every value, including the integers, is sent as a quoted literal. The procedure's
            ' parameter order must match this argument order exactly: id, shift, in, out,
            ' defaulter, approved, branch, then the two R times.
            vSQL = "EXEC spUpdateShiftTimeRecord " & "'" & vSTRID & "'" & "," & "'" & vShiftId _
                            & "','" & vIntTime.ToString("yyyy-MM-dd HH:mm:ss") _
                            & "','" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") _
                            & "','" & vDefaulter & "','" & vApproved & "','" & vBranchId _
                            & "','" & vRInTime.ToString("yyyy-MM-dd HH:mm:ss") _
                            & "','" & vROutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"

            ' This runs against objSql.connString and not against a connection opened here. So,
            ' unlike the reader methods below, there is no Finally block and nothing for this
            ' method to close.
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSQL)
            ' True means only that no exception was raised. The number of rows the procedure
            ' changed is never checked, so a call whose procedure completes without error but
            ' touches nothing still returns True.
            Return True

        Catch ex As Exception
            vErrorFlag = True
            ' The message is prefixed with the method name, so a caller reading vErrorLog after a
            ' False result can tell which call failed.
            vErrorLog = "UpdateShiftTimeRecord DB :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills a new table from spGetShiftTimeRecordNew for one employee, date and vAttRegId. The
    ''' caller gets an empty table when no rows come back and Nothing when any step throws.
    ''' </summary>
    Public Function GetShiftTimeRecord(ByVal vEmpId As Integer, ByVal vProDate As Date, ByVal vAttRegId As Integer) As DataTable
        Dim ShiftTimeRecordDT As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing

        Try

            ClearErrors()

            ShiftTimeRecordDT = New DataTable
            With ShiftTimeRecordDT
                ' A column added without a DataType defaults to String. So id, ShiftId, Defaulter,
                ' Approved and Remark hold the reader values as text, and only Date, InTime,
                ' OutTime and BranchId are typed.
                .Columns.Add("id")
                .Columns.Add("ShiftId")
                .Columns.Add("Date").DataType = GetType(System.DateTime)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
                .Columns.Add("Defaulter")
                .Columns.Add("Approved")
                .Columns.Add("Remark")
                .Columns.Add("BranchId").DataType = GetType(System.Int32)
            End With

            Dim sSQL As String
            ' Only the date part of vProDate is sent, so any time on the caller's value has no
            ' effect.
            sSQL = "EXEC spGetShiftTimeRecordNew " & "'" & vEmpId & "','" & vProDate.ToString("yyyy-MM-dd") & "','" & vAttRegId & "'"

            ' The connection is opened only after the table layout and the command text are ready.
            ' If OpenDatabaseConnection throws, cdrSTR is still Nothing when Finally runs.
            cdrSTR = objSql.OpenDatabaseConnection()

            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            ' Each date is turned into text and then parsed back by its DateTime column. Date
            ' therefore ends at midnight, and InTime and OutTime lose any fraction of a second. A
            ' NULL in any of the three makes Convert.ToDateTime throw, which drops the whole table
            ' and returns Nothing.
            While dr.Read()
                ' Values are added by position, so this order must match the column order above.
                ' The reader's "Branch_ID" fills the "BranchId" column.
                ShiftTimeRecordDT.Rows.Add(dr("id"), dr("ShiftId"),
                                                Convert.ToDateTime(dr("Date")).ToString("yyyy-MM-dd"),
                                                Convert.ToDateTime(dr("InTime")).ToString("yyyy-MM-dd HH:mm:ss"),
                                                Convert.ToDateTime(dr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"),
                                                dr("Defaulter"), dr("Approved"), dr("Remark"), dr("Branch_ID"))

            End While

            ' The reader is closed here only on the success path. When an exception is thrown,
            ' only cdrSTR is handed to CloseDatabaseConncetion in Finally.
            dr.Close()
            Return ShiftTimeRecordDT

        Catch ex As Exception
            vErrorFlag = True
            ' Unlike most methods here, the log gets no method-name prefix, only the exception
            ' text, so the failing call cannot be identified from vErrorLog alone.
            vErrorLog = ex.Message
            Return Nothing
        Finally
            ' This runs on success and failure alike, after the Return value has already been
            ' chosen.
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    Public Function GetShiftTimeRecordId(ByVal vEmpId As Integer, ByVal vAttRegId As Integer, ByVal vShiftId As Integer, ByVal vDate As Date, ByVal vIntTime As Date, ByVal vOutTime As Date, ByVal vBranchId As Integer) As Integer
        ' Starting at 0 makes the Catch return the same value as the no-match case. A DBNull
        ' scalar, unlike Nothing, makes Convert.ToInt32 throw InvalidCastException, so it also
        ' ends as 0 but with vErrorFlag set.
        Dim vId As Integer = 0
        Try

            ClearErrors()

            Dim vSQL As String

            ' vDate goes as a date only, while the in and out times keep full seconds.
            vSQL = "EXEC spGetshiftTimeRecordId " & "'" & vEmpId & "','" & vAttRegId & "','" & vShiftId & "','" & vDate.ToString("yyyy-MM-dd") & "','" & vIntTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vBranchId & "'"

            ' Convert.ToInt32 turns a Nothing scalar (no row) into 0. So 0 is returned both when
            ' nothing matches and when the call fails; only vErrorFlag tells the two apart.
            vId = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString, CommandType.Text, vSQL))

            ' The id is the first column of the first row that spGetshiftTimeRecordId returns, as
            ' ExecuteScalar reads it; any further rows or columns are ignored.
            Return vId

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return vId
        End Try
    End Function

    ''' <summary>
    ''' Passes vSTRID to spDeleteBreakTimeRecord. It has the same Boolean contract as
    ''' UpdateShiftTimeRecord: True means only that no exception reached this method.
    ''' </summary>
    Public Function DeleteBreakTimeRecord(ByVal vSTRID As Integer) As Boolean
        Try

            ClearErrors()

            Dim vSQL As String
            ' The id is the only argument and is sent as a quoted literal, like the integers in
            ' UpdateShiftTimeRecord.
            vSQL = "EXEC spDeleteBreakTimeRecord " & "'" & vSTRID & "'"

            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSQL)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeleteBreakTimeRecord :" & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the same four-column layout as GetBranchDayShift and GetEmployeeShiftByDate232.
    ''' </summary>
    Public Function GetVariableShiftBranchId(ByVal vBranchId As Integer) As DataTable

        ' The table is created at declaration, but on failure the Catch returns Nothing, so a
        ' partly filled table never reaches the caller.
        Dim vShiftDT As New DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing

        Try

            ClearErrors()

            With vShiftDT
                ' These columns are typed. A reader value that cannot convert to Int32 or DateTime
                ' makes Rows.Add throw, and the method returns Nothing. DBNull is still accepted,
                ' because new columns allow nulls by default.
                .Columns.Add("ShiftId").DataType = GetType(System.Int32)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
                .Columns.Add("PlusDay").DataType = GetType(System.Int32)
            End With

            Dim sSQL As String
            sSQL = "EXEC spGetBranchWPShift " & "'" & vBranchId & "'"

            cdrSTR = objSql.OpenDatabaseConnection()

            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' The procedure's "id" column fills ShiftId.
                vShiftDT.Rows.Add(dr("id"), dr("InTime"), dr("OutTime"), dr("PlusDay"))
            End While

            dr.Close()
            ' An empty table means the procedure returned no rows for this branch. Nothing means a
            ' failure, with the reason in vErrorLog.
            Return vShiftDT

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariableShiftBranchId DB :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    ''' <summary>
    ''' Reads the shifts that spGetBranchDayShift returns for one branch and day name into the
    ''' four-column layout. How vDayName is matched (case, spelling, abbreviations) is decided by
    ''' the procedure, not here.
    ''' </summary>
    Public Function GetBranchDayShift(ByVal vBranchId As Integer, ByVal vDayName As String) As DataTable
        Dim vShiftDT As New DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing

        Try

            ClearErrors()

            With vShiftDT
                .Columns.Add("ShiftId").DataType = GetType(System.Int32)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
                .Columns.Add("PlusDay").DataType = GetType(System.Int32)
            End With

            Dim sSQL As String
            ' Only the day name travels as a real parameter. The branch id is inlined into the
            ' command text.
            sSQL = "EXEC spGetBranchDayShift" & " '" & vBranchId & "', @DayName"

            cdrSTR = objSql.OpenDatabaseConnection()

            ' A Nothing day name is sent as an empty string instead of being omitted.
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL, New SqlParameter() {New SqlParameter("@DayName", If(vDayName, String.Empty))})

            While dr.Read()
                ' Unlike GetVariableShiftBranchId, the shift id is read from a column named
                ' "ShiftId".
                vShiftDT.Rows.Add(dr("ShiftId"), dr("InTime"), dr("OutTime"), dr("PlusDay"))
            End While

            dr.Close()
            Return vShiftDT

        Catch ex As Exception
            vErrorFlag = True
            ' This prefix, unlike most others in the file, does not match the method name exactly.
            vErrorLog = "DB_GetBranchDayShift :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    ''' <summary>
    ''' Reads the shifts allocated to one employee on one date into the four-column layout, so
    ''' callers can treat the result like the branch shift tables.
    ''' </summary>
    Public Function GetEmployeeShiftByDate232(ByVal vEmpId As Integer, ByVal vShiftDate As Date) As DataTable
        ' cdrSTR starts as a new, unopened connection and not as Nothing. If
        ' OpenDatabaseConnection throws, Finally receives that unopened object instead.
        Dim cdrSTR As New SqlConnection
        Dim vShiftDT As New DataTable
        Dim dr As SqlDataReader

        Try
            ClearErrors()

            With vShiftDT
                .Columns.Add("ShiftId").DataType = GetType(System.Int32)
                .Columns.Add("InTime").DataType = GetType(System.DateTime)
                .Columns.Add("OutTime").DataType = GetType(System.DateTime)
                .Columns.Add("PlusDay").DataType = GetType(System.Int32)
            End With

            Dim sSQL As String

            ' The same date is passed as both ends of the range, so only shifts allocated to that
            ' single day are requested.
            sSQL = "EXEC spGetAllocatedShiftsForProcess" & " '" & vEmpId & "','" & vShiftDate.ToString("yyyy-MM-dd") & "','" & vShiftDate.ToString("yyyy-MM-dd") & "'"
            'Attendance_NightShift_Changes
            cdrSTR = objSql.OpenDatabaseConnection()
            ' The command text is built before any connection is opened, so a formatting failure
            ' never reaches the database.
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' The source column here is "Shift_id", unlike "ShiftId" and "id" in the other
                ' shift readers.
                vShiftDT.Rows.Add(dr("Shift_id"), dr("InTime"), dr("OutTime"), dr("PlusDay"))
            End While
            dr.Close()

            ' An empty table means no shift was allocated on that date. Nothing means the call
            ' failed.
            Return vShiftDT

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmployeeShiftByDate232 DB :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    ''' <summary>
    ''' Returns punches as a single DateTime column named TimeStamp in a table named tblTimeLog. The
    ''' other time-log readers below share this shape.
    ''' </summary>
    Public Function GetEmployeeTimeLogByDate(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date) As DataTable

        ' Callers get an empty tblTimeLog when the procedure returns no punches and Nothing on any
        ' failure, so the return value alone tells the two cases apart.
        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable
            With vTimeLogDt
                ' Because the column is DateTime, the strings added in the loop are parsed back
                ' into dates as each row is added. A string the column cannot parse makes Rows.Add
                ' throw, and the method returns Nothing.
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With
            ' The window spans two calendar days. For processing day D it runs from D 00:00:00 to
            ' D+1 23:59:59, so punches from the following day are returned too. Any time on
            ' LastProcessTimeStamp is ignored.
            Dim NestDay As Date = LastProcessTimeStamp.AddDays(1)
            ' If LastProcessTimeStamp is on the last representable day, AddDays(1) above throws
            ' ArgumentOutOfRangeException and the call returns Nothing.
            Dim sSQL As String
            ' EmpID is inlined unquoted, as a bare number, while both bounds are quoted. For EmpID
            ' 42 and day D the text reads EXEC spGetEmpAttLogByDate 42, 'D 00:00:00', 'D+1
            ' 23:59:59'.
            sSQL = "EXEC  spGetEmpAttLogByDate " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") &
                        "', '" & NestDay.ToString("yyyy-MM-dd 23:59:59") &
                        "';"
            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' This is a string comparison, not a date comparison. It works only because both
                ' sides are fixed-width and zero-padded. A punch at exactly midnight on the
                ' cut-over day formats to a prefix of the literal, so it sorts before it and keeps
                ' its seconds.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    ' Later punches are cut to minute precision before being parsed back into the
                    ' DateTime column. For example, 08:59:47 is stored as 08:59:00, so two punches
                    ' in the same minute become equal.
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    ' Earlier punches keep their seconds.
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            ' Rows keep the order the procedure returned them in. Nothing here sorts them or
            ' removes the duplicates that minute truncation can create.
            dr.Close()
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmployeeTimeLog :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    'FPPWD
    Public Function GetEmployeeTimeLogByDateFPPWD(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date) As DataTable

        ' Takes the same steps and returns the same output as GetEmployeeTimeLogByDate; only the
        ' procedure name and the vErrorLog prefix differ. A change to the window or the truncation
        ' rule has to be repeated in every copy.
        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable
            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With
            ' Uses the same D 00:00:00 to D+1 23:59:59 window as GetEmployeeTimeLogByDate, but
            ' calls a different procedure.
            Dim NestDay As Date = LastProcessTimeStamp.AddDays(1)
            Dim sSQL As String
            sSQL = "EXEC  spGetEmpAttLogByDateFPPWD " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") &
                        "', '" & NestDay.ToString("yyyy-MM-dd 23:59:59") &
                        "';"
            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' This is the same string cut-over test as in GetEmployeeTimeLogByDate: punches
                ' after the literal are stored to the minute, and earlier ones keep their seconds.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmployeeTimeLogByDateFPPWD :" & ex.Message
            ' Only this prefix shows which of the near-identical readers failed.
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    ''' <summary>
    ''' Reads one employee's punches for a single calendar day, with no spill into the next day.
    ''' </summary>
    Public Function GetEmployeeTimeLogBy24Date(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date) As DataTable

        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable
            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            ' The time of day on LastProcessTimeStamp is ignored here too. A value of D 15:00
            ' still asks for D 00:00:00 to D 23:59:59.
            Dim sSQL As String
            ' Unlike GetEmployeeTimeLogByDate, both bounds fall on the same day, so only punches
            ' from that one calendar day are requested.
            sSQL = "EXEC  spGetEmpAttLogByDate " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") &
                        "', '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 23:59:59") &
                        "';"

            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' Punches are converted exactly as in GetEmployeeTimeLogByDate, so the two results
                ' differ only in which rows the window lets through.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            ' This prefix is identical to GetEmployeeTimeLogByDate's, so the log text alone does
            ' not show which of the two failed.
            vErrorLog = "GetEmployeeTimeLog :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    '. START: UPDATION TO AVOID MIDNIGHT DOUBLE PUNCH -- 05.2017
    Public Function GetEmployeeTimeLogLastTR(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date) As DataTable
        ' Reads the punches from the last processed moment to the end of that same day, through
        ' spGetEmpAttLogLastTr.
        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable

            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            ' The start bound keeps whole seconds only. A stamp of 18:30:05.750 is sent as
            ' 18:30:05, so the window starts a fraction of a second earlier than the given
            ' instant.
            Dim sSQL As String

            ' The start keeps the full time of LastProcessTimeStamp, and the end is 23:59:59 of
            ' the same day. For example, 18:30:00 gives 18:30:00 to 23:59:59, so punches earlier
            ' that day are not requested.
            sSQL = "EXEC  spGetEmpAttLogLastTr " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") &
                        "', '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 23:59:59") &
                        "';"

            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' The minute truncation can move a punch before the start it was fetched with. For
                ' example, with a start of 18:30:05, a punch at 18:30:40 after the cut-over is
                ' stored as 18:30:00.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            ' A LastProcessTimeStamp at 23:59:59 leaves a one-second window, so an empty table
            ' here is an expected result and not an error.
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmployeeTimeLogLastTR :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    'FPPWD
    Public Function GetEmployeeTimeLogFPPWDLastTR(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date) As DataTable
        ' Takes the same steps as GetEmployeeTimeLogLastTR but calls spGetEmpAttLogFPPWDLastTr and
        ' uses its own vErrorLog prefix.
        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable

            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            Dim sSQL As String

            ' Uses the same window as GetEmployeeTimeLogLastTR, passed to a different procedure.
            sSQL = "EXEC  spGetEmpAttLogFPPWDLastTr " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") &
                        "', '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 23:59:59") &
                        "';"

            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' The conversion is the same as in the other time-log readers, so punches from
                ' both procedures compare alike once loaded.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmployeeTimeLogFPPWDLastTR :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    ''' <summary>
    ''' Reads one employee's punches over the two-day window, with vBranchId passed on to
    ''' spGetEmpAttLogForTra.
    ''' </summary>
    Public Function GetEmpTimeLogByDateTra(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable

        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable
            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With
            Dim NestDay As Date = LastProcessTimeStamp.AddDays(1)
            Dim sSQL As String
            ' Same two-day window as GetEmployeeTimeLogByDate, with the branch id as a fourth
            ' quoted argument.
            sSQL = "EXEC  spGetEmpAttLogForTra " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") &
                        "', '" & NestDay.ToString("yyyy-MM-dd 23:59:59") &
                        "', '" & CInt(vBranchId) &
                        "' ;"

            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            ' Rows are converted exactly as in GetEmployeeTimeLogByDate; the branch id affects
            ' only which rows the procedure returns.
            While dr.Read()
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTimeLogByDateTra :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    'ADDED FOR FPPWD CASE
    Public Function GetEmpTimeLogByDateTraFPPWD(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable

        ' Matches GetEmpTimeLogByDateTra step for step, except for the procedure name and the
        ' vErrorLog prefix.
        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            vTimeLogDt = New DataTable
            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With
            Dim NestDay As Date = LastProcessTimeStamp.AddDays(1)
            Dim sSQL As String
            ' Same two-day window and branch argument as GetEmpTimeLogByDateTra, passed to a
            ' different procedure.
            sSQL = "EXEC  spGetEmpAttLogForTraFPPWD " & EmpID &
                        ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") &
                        "', '" & NestDay.ToString("yyyy-MM-dd 23:59:59") &
                        "', '" & CInt(vBranchId) &
                        "' ;"

            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' This is the same cut-over test, so a change to it has to be repeated in each
                ' reader in this file.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTimeLogByDateTraFPPWD :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

    ''' <summary>
    ''' Reads punches for a branch over the two-day window. No employee id is sent, so any
    ''' per-person filtering depends on vDUID and the procedure.
    ''' </summary>
    Public Function GetTimeLogForAxBranch(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable

        Dim vTimeLogDt As DataTable
        Dim dr As SqlDataReader
        Dim cdrSTR As SqlConnection = Nothing
        Try
            ClearErrors()

            ' The result uses the same tblTimeLog shape as the employee readers, so callers can
            ' handle both alike.
            vTimeLogDt = New DataTable
            With vTimeLogDt
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With
            Dim NestDay As Date = LastProcessTimeStamp.AddDays(1)
            Dim sSQL As String
            ' The first argument is vDUID, not an employee id. The window is again D 00:00:00 to
            ' D+1 23:59:59, followed by the branch id.
            sSQL = "EXEC  spGetTimeLogForAxBranch " & vDUID _
                        & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") _
                        & "', '" & NestDay.ToString("yyyy-MM-dd 23:59:59") _
                        & "', '" & CInt(vBranchId) _
                        & "' ;"

            cdrSTR = objSql.OpenDatabaseConnection()
            dr = objSql.ExecuteReader(cdrSTR, CommandType.Text, sSQL)

            While dr.Read()
                ' Punches after the cut-over are again cut to the minute. Two different people
                ' punching in the same minute therefore load as equal timestamps, with nothing in
                ' the row to tell them apart.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    vTimeLogDt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            dr.Close()
            ' An empty table means the procedure found no punches in the window; Nothing means the
            ' call failed.
            Return vTimeLogDt

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTimeLogForAxBranch DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cdrSTR)
        End Try
    End Function

End Class

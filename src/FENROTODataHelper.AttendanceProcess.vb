' Data-access helpers for attendance processing: each method runs one stored procedure against the
' shared objSql helper and returns its result as a DataTable, an Integer flag or a Boolean. Every
' method first calls ClearErrors, and on any exception sets vErrorFlag and vErrorLog and returns
' Nothing, 0 or False, so callers must check vErrorFlag to tell a failure from an empty or zero
' result. Methods that open a connection through objSql.OpenDatabaseConnection release it in a
' Finally block. The scalar and non-query methods pass objSql.connString() instead and leave
' connection handling to objSql. Timestamps are usually reformatted as text before being stored,
' which sets how much precision survives in the returned tables.
Imports System.Data.SqlClient
Imports Core

Partial Public Class FENROTODataHelper

#Region "Att Rules.."

    ''' <summary>
    ''' Returns one typed row per attendance register from spRptGetEmployeeHours, with total and
    ''' break hours as Double. The XML document is passed unchanged as a typed Xml parameter. A NULL
    ''' in any of the four source columns makes Convert throw, so the whole call returns Nothing
    ''' instead of a partial table.
    ''' </summary>
    Public Function GetEmpTotalHoursData(ByVal vAttRegXml As String) As DataTable
        Dim Con As New SqlConnection
        Try
            ClearErrors()
            Dim vTotalHoursTable As New DataTable
            With vTotalHoursTable
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("TotalHour").DataType = GetType(Double)
                .Columns.Add("BreakHour").DataType = GetType(Double)
            End With
            Dim vSql As String = "spRptGetEmployeeHours"
            Dim p(0) As SqlParameter
            ' The parameter name @vAttXml must match the procedure's declaration; the shift
            ' variant below uses a different name, @vAttRegXml.
            p(0) = New SqlParameter("@vAttXml", SqlDbType.Xml)
            p(0).Value = vAttRegXml

            Con = objSql.OpenDatabaseConnection()
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.StoredProcedure, vSql, p)
            Do While R.Read
                vTotalHoursTable.Rows.Add(Convert.ToInt32(R("AttReg_Id")), _
                                          Convert.ToInt32(R("Branch_Id")), _
                                          Convert.ToDouble(R("TotalHours")), Convert.ToDouble(R("BreakHours")))
            Loop
            ' The reader is closed only on success. If reading fails, the Finally block still
            ' closes the connection it was opened on.
            R.Close()
            Return vTotalHoursTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_GetEmpTotalHoursData:- " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Same shape as GetEmpTotalHoursData, but it reads spRptGetShiftTotalHours and splits the
    ''' hours into actual, early-deduction, late-deduction, deducted and break parts, plus an
    ''' IsDefault flag. Column names in the returned table differ from the reader's (for example
    ''' Early_DeHours becomes EarlyDeHour), so callers must use the names declared here.
    ''' </summary>
    Public Function GetEmpShiftTotalHoursData(ByVal vAttRegXml As String) As DataTable
        Dim Con As New SqlConnection
        Try
            ClearErrors()
            Dim vTotalHoursTable As New DataTable
            With vTotalHoursTable
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("ActualHour").DataType = GetType(Double)
                .Columns.Add("EarlyDeHour").DataType = GetType(Double)
                .Columns.Add("LateDeHour").DataType = GetType(Double)
                .Columns.Add("DeductedHour").DataType = GetType(Double)
                .Columns.Add("BreakHour").DataType = GetType(Double)
                .Columns.Add("Default").DataType = GetType(Integer)
            End With
            Dim vSql As String = "spRptGetShiftTotalHours"
            Dim p(0) As SqlParameter
            ' The parameter is named @vAttRegXml, unlike @vAttXml in GetEmpTotalHoursData; each
            ' name is bound to its own procedure.
            p(0) = New SqlParameter("@vAttRegXml", SqlDbType.Xml)
            p(0).Value = vAttRegXml

            Con = objSql.OpenDatabaseConnection()
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.StoredProcedure, vSql, p)
            Do While R.Read
                vTotalHoursTable.Rows.Add(Convert.ToInt32(R("AttReg_Id")), _
                                          Convert.ToInt32(R("Branch_Id")), _
                                          Convert.ToDouble(R("ActualHours")), _
                                          Convert.ToDouble(R("Early_DeHours")), _
                                          Convert.ToDouble(R("Late_DeHours")), _
                                          Convert.ToDouble(R("DeductedHour")), _
                                          Convert.ToDouble(R("BreakHours")), _
                                          Convert.ToInt32(R("IsDefault")))
            Loop
            R.Close()
            Return vTotalHoursTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_GetEmpShiftTotalHoursData:- " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function


#End Region


#Region "Attendance Process.."

    ''' <summary>
    ''' Reads the employee's last time record for the processing date. Both times pass through a
    ''' "yyyy-MM-dd HH:mm" string before entering the DateTime columns, so seconds are always
    ''' dropped; for example, 08:15:42 comes back as 08:15:00.
    ''' </summary>
    Public Function GetEmpLastTimeRecord(ByVal vEmpId As Integer, ByVal vProDate As Date) As DataTable
        Dim Con As New SqlConnection
        Try
            ClearErrors()
            Dim vTRTable As New DataTable
            vTRTable.Columns.Add("InTime").DataType = GetType(DateTime)
            vTRTable.Columns.Add("OutTime").DataType = GetType(DateTime)
            ' Both arguments are spliced into the EXEC text as quoted literals. The date is sent
            ' in yyyy-MM-dd form with no time part.
            Dim vSql As String = "EXEC spGetEmpLastTimeRecord '" & vEmpId & "','" & vProDate.ToString("yyyy-MM-dd") & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While R.Read
                ' A NULL InTime or OutTime makes Convert.ToDateTime throw, so an open record
                ' without an out time turns the whole result into Nothing with vErrorFlag set.
                vTRTable.Rows.Add(Convert.ToDateTime(R("InTime")).ToString("yyyy-MM-dd HH:mm"), Convert.ToDateTime(R("OutTime")).ToString("yyyy-MM-dd HH:mm"))
            Loop
            R.Close()
            Return vTRTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpLastTimeRecord : " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Fetches raw clock timestamps for one employee and branch, from the last processed timestamp
    ''' up to the end of the following calendar day. For example, a last timestamp of 17:30:15 on
    ''' day D gives the range 17:30:15 on D through 23:59:59 on D+1. Returns a single-column table
    ''' named tblTimeLog.
    ''' </summary>
    Public Function GetEmpTimeLogForLastTR(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable
        Dim DT, cTbl As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()

            cTbl = New DataTable
            With cTbl
                .Columns.Add("TimeStamp").DataType = GetType(DateTime)
                .TableName = "tblTimeLog"
            End With
            ' Only the date part of this value is used, because the format string below hard-codes
            ' 23:59:59 as the time.
            Dim vNextStartTme As Date = LastProcessTimeStamp.AddDays(1)
            Dim vSql As String = "EXEC  spGetEmpTimeLogForLastTR " & EmpID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & vNextStartTme.ToString("yyyy-MM-dd 23:59:59") & "', '" & vBranchId & "' ;"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While (R.Read())
                ' This is an ordinal string comparison of the invariant-formatted timestamp
                ' against a fixed cutoff text, not a date comparison. Later timestamps take the
                ' first branch and are stored to the minute; earlier ones keep their seconds. A
                ' timestamp of exactly midnight on the cutoff day formats to a shorter string that
                ' is a prefix of the literal, so it compares as smaller and falls into the seconds
                ' branch.
                If (Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00") Then
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            Loop
            R.Close()
            ' The returned table contains one row per reader row, in the order the procedure
            ' returns them. No sorting or de-duplication is done here.
            DT = cTbl
            Return DT

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogForLastTR :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Identical in range, cutoff logic and output shape to GetEmpTimeLogForLastTR, but it calls
    ''' spGetEmpTimeLogForLastTRFPPWD. Any change to the timestamp handling here should be kept in
    ''' step with the sibling methods.
    ''' </summary>
    Public Function GetEmpTimeLogForLastTRFPPWD(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable
        Dim DT, cTbl As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()

            cTbl = New DataTable
            With cTbl
                .Columns.Add("TimeStamp").DataType = GetType(DateTime)
                .TableName = "tblTimeLog"
            End With
            Dim vNextStartTme As Date = LastProcessTimeStamp.AddDays(1)
            Dim vSql As String = "EXEC  spGetEmpTimeLogForLastTRFPPWD " & EmpID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & vNextStartTme.ToString("yyyy-MM-dd 23:59:59") & "', '" & vBranchId & "' ;"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While (R.Read())
                ' The cutoff literal includes seconds, as in GetEmpTimeLogForLastTR, so a midnight
                ' timestamp on the cutoff day keeps its seconds.
                If (Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00") Then
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            Loop
            R.Close()
            DT = cTbl
            Return DT

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogForLastTRFPPWD :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Same window and output as the other time-log readers, but it reads
    ''' spGetEmpTimeLogForLastTRFP.
    ''' </summary>
    Public Function GetEmpTimeLogForLastTRFP(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable
        Dim DT, cTbl As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()

            cTbl = New DataTable
            With cTbl
                .Columns.Add("TimeStamp").DataType = GetType(DateTime)
                .TableName = "tblTimeLog"
            End With
            Dim vNextStartTme As Date = LastProcessTimeStamp.AddDays(1)
            Dim vSql As String = "EXEC spGetEmpTimeLogForLastTRFP " & EmpID & ",'" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vNextStartTme.ToString("yyyy-MM-dd 23:59:59") & "','" & vBranchId & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While (R.Read())
                ' Here the cutoff literal has no seconds, so a midnight timestamp on the cutoff
                ' day formats to a string equal to it. Because the test is strictly greater-than,
                ' that timestamp still takes the seconds branch, giving the same outcome as the
                ' seconds-bearing literal.
                If (Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00") Then
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            Loop
            R.Close()
            DT = cTbl
            Return DT

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogForLastTRFP :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Same window, cutoff comparison and output as GetEmpTimeLogForLastTRFP, but it reads
    ''' spGetEmpTimeLogForLastTRFPHW.
    ''' </summary>
    Public Function GetEmpTimeLogForLastTRFPHW(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable
        Dim DT, cTbl As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()

            cTbl = New DataTable
            With cTbl
                .Columns.Add("TimeStamp").DataType = GetType(DateTime)
                .TableName = "tblTimeLog"
            End With
            Dim vNextStartTme As Date = LastProcessTimeStamp.AddDays(1)
            Dim vSql As String = "EXEC spGetEmpTimeLogForLastTRFPHW " & EmpID & ",'" & LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vNextStartTme.ToString("yyyy-MM-dd 23:59:59") & "','" & vBranchId & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While (R.Read())
                If (Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00") Then
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    cTbl.Rows.Add(Convert.ToDateTime(R("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            Loop
            R.Close()
            DT = cTbl
            Return DT

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogForLastTRFPHW :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Returns the job role and its break-ignore setting for an employee on a given shift and date.
    ''' The columns are untyped, so reader values, including DBNull, are stored as returned. The
    ''' output column is spelled IgnorBreak while the reader field is IgnoreBreak, so callers must
    ''' use the table's spelling.
    ''' </summary>
    Public Function GetJobRoleEmpIdShId(ByVal vEmpId As Integer, ByVal vShiftId As Integer, ByVal vShiftDate As Date) As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()
            Dim vJobRoleTable As New DataTable
            vJobRoleTable.Columns.Add("JobRoleId")
            vJobRoleTable.Columns.Add("IgnorBreak")
            Dim vSql As String = "EXEC spGetJobRoleEmpIdShId '" & vEmpId & "','" & vShiftId & "','" & vShiftDate.ToString("yyyy-MM-dd") & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While R.Read
                vJobRoleTable.Rows.Add(R("JobRoleId"), R("IgnoreBreak"))
            Loop
            R.Close()
            Return vJobRoleTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetJobRoleEmpIdShId :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Same two-column table as GetJobRoleEmpIdShId, but looked up by employee only, with no shift
    ''' or date filter.
    ''' </summary>
    Public Function GetEmpIgnoreBreak(ByVal vEmpId As Integer) As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()
            Dim vJobRoleTable As New DataTable
            vJobRoleTable.Columns.Add("JobRoleId")
            vJobRoleTable.Columns.Add("IgnorBreak")
            Dim vSql As String = "EXEC spGetEmpIgnoreBreak '" & vEmpId & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While R.Read
                vJobRoleTable.Rows.Add(R("JobRoleId"), R("IgnoreBreak"))
            Loop
            R.Close()
            Return vJobRoleTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpIgnoreBreak :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Returns the manual attendance entries for an employee on the processing date. The date is
    ''' stored as yyyy-MM-dd text and the in and out times as yyyy-MM-dd HH:mm text in untyped
    ''' columns, so seconds are lost and callers parse the strings back. A NULL date or time throws
    ''' and yields Nothing.
    ''' </summary>
    Public Function CheckEmployeeManualAtt(ByVal vEmpId As Integer, ByVal vProDate As Date) As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()
            Dim vMAttTbl As New DataTable
            vMAttTbl.Columns.Add("EmpId")
            vMAttTbl.Columns.Add("ShiftId")
            vMAttTbl.Columns.Add("AttRegId")
            vMAttTbl.Columns.Add("AttDate")
            vMAttTbl.Columns.Add("InTime")
            vMAttTbl.Columns.Add("OutTime")
            vMAttTbl.Columns.Add("BranchId")
            Dim vSql As String = "EXEC spCheckEmployeeManualAtt '" & vEmpId & "','" & vProDate.ToString("yyyy-MM-dd") & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While R.Read
                ' The reader fields Employee_id, Shift_id and Date are renamed to EmpId, ShiftId
                ' and AttDate in the output, and the column order here must match the Columns.Add
                ' order above.
                vMAttTbl.Rows.Add(R("Employee_id"), R("Shift_id"), R("AttReg_Id"), Convert.ToDateTime(R("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(R("InTime")).ToString("yyyy-MM-dd HH:mm"), Convert.ToDateTime(R("OutTime")).ToString("yyyy-MM-dd HH:mm"), R("Branch_Id"))
            Loop
            R.Close()
            Return vMAttTbl
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckEmployeeManualAtt :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Reads a single system-wide flag through ExecuteScalar. A missing row gives 0 because
    ''' Convert.ToInt32 of Nothing is 0. A DBNull throws and also returns 0, but with vErrorFlag
    ''' set.
    ''' </summary>
    Public Function GetHolidayShowFlag() As Integer
        Dim vFlag As Integer
        Try
            ClearErrors()
            Dim vSql As String = "EXEC spGetHolidayShowFlag"
            vFlag = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, vSql, Nothing))
            Return vFlag
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetHolidayShowFlag :" & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar for the employee and shift date. This procedure name has no
    ''' sp prefix, unlike the others. The value is 0 when no row is returned, and also 0 on failure,
    ''' where vErrorFlag tells the two apart.
    ''' </summary>
    Public Function CheckEmpShiftPlusDay(ByVal vEmpId As Integer, ByVal vShiftDate As Date) As Integer
        Try
            ClearErrors()
            Dim vSql As String = "EXEC CheckEmpShiftPlusDay '" & vEmpId & "','" & vShiftDate.ToString("yyyy-MM-dd") & "'"
            Dim vChk As Integer = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, vSql, Nothing))
            Return vChk
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_CheckEmpShiftPlusDay: " & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the employee's shift assignment for the date, with typed columns. The from-date is
    ''' passed as yyyy-MM-dd text into a Date column, so it arrives at midnight. InTime and OutTime
    ''' are passed as HH:mm text, so only the time of day carries over; the date part of those
    ''' DateTime values does not come from the record.
    ''' </summary>
    Public Function GetEmpShiftByEmpId(ByVal vEmpId As Integer, ByVal vShiftDate As Date) As DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()
            Dim vShisftTbl As New DataTable
            vShisftTbl.Columns.Add("EmpId").DataType = GetType(Integer)
            vShisftTbl.Columns.Add("ShiftId").DataType = GetType(Integer)
            vShisftTbl.Columns.Add("ShiftDate").DataType = GetType(Date)
            vShisftTbl.Columns.Add("PlusDay").DataType = GetType(Integer)
            vShisftTbl.Columns.Add("InTime").DataType = GetType(DateTime)
            vShisftTbl.Columns.Add("OutTime").DataType = GetType(DateTime)

            Dim vSql As String = "EXEC spGetEmpShiftByEmpId '" & vEmpId & "','" & vShiftDate.ToString("yyyy-MM-dd") & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While R.Read
                ' PlusDay comes straight from Plus_Day and must convert to Integer; a value that
                ' cannot be converted makes Rows.Add throw and the method return Nothing.
                vShisftTbl.Rows.Add(R("Emp_id"), R("Shift_id"), Convert.ToDateTime(R("Frm_Date")).ToString("yyyy-MM-dd"), R("Plus_Day"), Convert.ToDateTime(R("InTime")).ToString("HH:mm"), Convert.ToDateTime(R("OutTime")).ToString("HH:mm"))
            Loop
            R.Close()
            Return vShisftTbl
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpShiftByEmpId :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Sets the status of one attendance register row. It returns True whenever the procedure runs
    ''' without an exception, even if no row matched vAttRegId.
    ''' </summary>
    Public Function UpdateAttendanceRegisterByATtID(ByVal vAttRegId As Integer, ByVal vAttStatus As Integer) As Boolean
        Try
            ClearErrors()
            Dim vSql As String = "EXEC spUpdateAttendanceRegister '" & vAttRegId & "','" & vAttStatus & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateAttendanceRegisterByATtID :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns time records that link the previous date to the current date for one employee and
    ''' branch. Unlike the other readers, in and out times keep their seconds (yyyy-MM-dd HH:mm:ss)
    ''' and are stored as text in untyped columns.
    ''' </summary>
    Public Function GetTRCurrentTSInOutPreviousDate(ByVal vEmpId As Integer, ByVal vPreviousDate As Date, ByVal vCurrntDate As Date, ByVal vBranchId As Integer) As DataTable
        Dim vTRTable As New DataTable
        Dim Con As SqlConnection = Nothing
        Try
            ClearErrors()
            vTRTable.Columns.Add("TRId")
            vTRTable.Columns.Add("AttRegId")
            vTRTable.Columns.Add("AttDate")
            vTRTable.Columns.Add("InTime")
            vTRTable.Columns.Add("OutTime")
            ' The previous date is sent as a bare date, while the current date is sent with an
            ' explicit 00:00:00 time. Any change to one format must match what the procedure
            ' expects for that argument.
            Dim vSql As String = "EXEC spGetTRCurrentTSInOutPreviousDate '" & vEmpId & "','" & vPreviousDate.ToString("yyyy-MM-dd") & "','" & vCurrntDate.ToString("yyyy-MM-dd 00:00:00") & "','" & vBranchId & "'"
            Con = objSql.OpenDatabaseConnection
            Dim R As SqlDataReader = objSql.ExecuteReader(Con, CommandType.Text, vSql, Nothing)
            Do While R.Read
                vTRTable.Rows.Add(R("id"), R("AttReg_Id"), Convert.ToDateTime(R("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(R("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToDateTime(R("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))
            Loop
            R.Close()
            Return vTRTable

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTRCurrentTSInOutPreviousDate :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(Con)
        End Try
    End Function

    ''' <summary>
    ''' Reads a per-branch Integer flag. A missing row yields 0, and a failure also yields 0 with
    ''' vErrorFlag set.
    ''' </summary>
    Public Function GetBranchPWOSFlag(ByVal vBranchId As Integer) As Integer
        Dim vFlag As Integer
        Try
            ClearErrors()
            Dim vSql As String = "EXEC spGetBranchPWOSFlag '" & vBranchId & "'"
            vFlag = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, vSql, Nothing))
            Return vFlag
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetBranchPWOSFlag :" & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads a global Integer flag with no arguments. As with the other scalar readers, 0 means
    ''' either a zero value, no row, or a failure, and vErrorFlag distinguishes the failure case.
    ''' </summary>
    Public Function GetMBreakFlag() As Integer
        Dim vFlag As Integer
        Try
            ClearErrors()
            Dim vSql As String = "EXEC spGetMBreakFlag"
            vFlag = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, vSql, Nothing))
            Return vFlag
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetMBreakFlag :" & ex.Message
            Return 0
        End Try
    End Function

#End Region


End Class

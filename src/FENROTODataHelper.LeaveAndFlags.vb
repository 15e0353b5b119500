' Reads attendance time logs, looks up the leave year start, checks leave eligibility and loads
' attendance-flag and employee rows from SQL Server, all as methods of the shared
' FENROTODataHelper partial class. Every method follows one pattern: it calls ClearErrors first,
' builds SqlParameters, runs a command through objSql and, for reads, copies the reader into a new
' DataTable whose connection is closed in Finally. Failures are not rethrown; the catch blocks set
' vErrorFlag and vErrorLog with a method-named prefix and return Nothing, False or a 1900-01-01
' sentinel date, so callers must check the result or the flag. The eligibility checks depend on
' objJR and objLeave, and they treat the same 1900-01-01 year start as a failure.
Imports System.Data.SqlClient
Imports Core
Imports Leaves
Imports JobRole

Partial Public Class FENROTODataHelper


#Region "Data Members"

    ''' <summary>
    ''' Returns the employee's time-log stamps from the exact LastProcessTimeStamp through the end
    ''' of the next day, as a one-column table named tblTimeLog. The whole day count, including the
    ''' window edges, is decided by spGetEmpTimeLogFPHWLastTr. On any failure it returns Nothing
    ''' with vErrorFlag set, never an empty table.
    ''' </summary>
    Public Function GetEmpTimeLogFPHWLastTr(ByVal vEmpId As Integer, ByVal LastProcessTimeStamp As Date) As DataTable

        Dim strQry As String
        Dim drEmpLog As SqlDataReader = Nothing
        Dim dtEmpLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtEmpLog
                ' The column is typed DateTime, so each formatted string added below is parsed
                ' back into a DateTime by the DataTable. The string format therefore decides which
                ' parts of the stamp survive.
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            ' The window ends one day after the last processed day. If LastProcessTimeStamp is day
            ' D 14:30:05, ToDate becomes day D+1 23:59:59.
            vDate = LastProcessTimeStamp.AddDays(1)
            strQry = "EXEC  spGetEmpTimeLogFPHWLastTr @EmpId, @FromDate, @ToDate;"

            Dim strParam(2) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.Int)
            strParam(0).Value = vEmpId
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            ' This LastTr variant keeps the time of day, so the window starts at D 14:30:05, not
            ' at midnight. Both dates travel as VarChar text, so the procedure must accept this
            ' yyyy-MM-dd HH:mm:ss layout.
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")

            ' The connection is held by this method until the Finally block closes it, including
            ' when the read throws.
            ConStr = objSql.OpenDatabaseConnection

            ' The command is plain text that calls EXEC, and the @ names in it are bound to
            ' strParam by name. Renaming a parameter on one side only breaks the call.
            drEmpLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)

            While drEmpLog.Read()
                tmpTimeStamp = Convert.ToDateTime(drEmpLog("TimeStamp"))
                ' The invariant culture fixes the separators, so the text comparison on the next
                ' line compares like with like on any machine culture.
                vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                ' Plain string comparison stands in for a time comparison here; it works only
                ' because the year-first, zero-padded text sorts in time order.
                If vTTTS > "2013/02/06 00:00" Then
                    ' Stamps after the cutoff are stored at minute precision. A stamp of 08:15:42
                    ' is written as 08:15 and parsed back as 08:15:00, so its seconds are lost.
                    dtEmpLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                Else
                    ' Stamps at or before the cutoff keep their seconds, including one that falls
                    ' exactly on the cutoff minute, because equal strings are not greater.
                    dtEmpLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While
            ' The reader is closed only on the success path. The connection close in Finally
            ' covers the error path.
            drEmpLog.Close()
            Return dtEmpLog
        Catch ex As Exception
            ' Callers tell a failure from an empty result by the Nothing return together with
            ' vErrorFlag and vErrorLog.
            vErrorFlag = True
            vErrorLog = "DB_GetEmpTimeLogFPHWLastTr :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try

    End Function

    ''' <summary>
    ''' Same output shape as GetEmpTimeLogFPHWLastTr, but it filters by branch as well and starts
    ''' the window at midnight of the last processed day.
    ''' </summary>
    Public Function GetEmpTimeLogByDateTraFP(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable
        Dim strQry As String
        Dim drEmpLog As SqlDataReader = Nothing
        Dim dtEmpLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtEmpLog
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With


            ' If LastProcessTimeStamp is day D at any time, the window runs from D 00:00:00 to D+1
            ' 23:59:59. That covers two whole calendar days, even when part of D was already
            ' processed.
            vDate = LastProcessTimeStamp.AddDays(1)
            strQry = "EXEC spGetEmpAttLogForTraFP @EmpId,@FromDate,@ToDate,@BranchId"

            Dim strParam(3) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.Int)
            strParam(0).Value = EmpID
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            ' The format string writes a literal midnight, so the time part of
            ' LastProcessTimeStamp is ignored here.
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")
            strParam(3) = New SqlParameter("@BranchId", SqlDbType.Int)
            strParam(3).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection


            drEmpLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)



            ' With no rows, the loop is skipped and the caller gets an empty tblTimeLog table that
            ' still has its TimeStamp column, not Nothing.
            If drEmpLog.HasRows Then
                While drEmpLog.Read()

                    tmpTimeStamp = Convert.ToDateTime(drEmpLog("TimeStamp"))
                    vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                    ' Same minute-precision rule as in GetEmpTimeLogFPHWLastTr: later stamps lose
                    ' their seconds when parsed back into the DateTime column.
                    If vTTTS > "2013/02/06 00:00" Then
                        dtEmpLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                    Else
                        dtEmpLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                    End If
                End While
            End If
            drEmpLog.Close()
            Return dtEmpLog
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTimeLogByDateTraFP :" & ex.Message
            ' The error text carries no DB_ prefix, unlike some sibling methods, so anything that
            ' matches on vErrorLog prefixes must allow for both.
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try


    End Function

    ''' <summary>
    ''' Same as GetEmpTimeLogByDateTraFP, with the same midnight-to-next-day window and branch
    ''' filter, but the rows come from spGetEmpAttLogForTraFPHW.
    ''' </summary>
    Public Function GetEmpTimeLogByDateTraFPHW(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer) As DataTable
        Dim strQry As String
        Dim drEmpLog As SqlDataReader = Nothing
        Dim dtEmpLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtEmpLog
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            vDate = LastProcessTimeStamp.AddDays(1)

            ' Only the procedure name differs from the FP variant. Parameter names and order must
            ' match spGetEmpAttLogForTraFPHW.
            strQry = "EXEC spGetEmpAttLogForTraFPHW @EmpId,@FromDate,@ToDate,@BranchId"

            Dim strParam(3) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.Int)
            strParam(0).Value = EmpID
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")
            strParam(3) = New SqlParameter("@BranchId", SqlDbType.Int)
            strParam(3).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection


            drEmpLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)


            If drEmpLog.HasRows Then
                While drEmpLog.Read()

                    tmpTimeStamp = Convert.ToDateTime(drEmpLog("TimeStamp"))
                    vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                    ' After-cutoff stamps are truncated to the minute here too, so both variants
                    ' return comparable precision.
                    If vTTTS > "2013/02/06 00:00" Then
                        dtEmpLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                    Else
                        dtEmpLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                    End If
                End While
            End If

            drEmpLog.Close()
            Return dtEmpLog
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTimeLogByDateTraFPHW :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try

    End Function


    Public Function GetTimeLogForAxBranchFP(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim strQry As String
        Dim drTimeLog As SqlDataReader = Nothing
        Dim dtLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtLog
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            ' ToDate is the end of the day after LastProcessTimeStamp, so day D gives D+1
            ' 23:59:59.
            vDate = LastProcessTimeStamp.AddDays(1)

            ' The procedure parameter order is DUID, FromDate, ToDate, BranchId. Binding is by
            ' name, so the order of strParam does not have to match.
            strQry = "EXEC  spGetTimeLogForAxBranchFP @DUID, @FromDate, @ToDate, @BranchId ;"

            Dim strParam(3) As SqlParameter
            strParam(0) = New SqlParameter("@DUID", SqlDbType.Int)
            strParam(0).Value = vDUID
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")
            strParam(3) = New SqlParameter("@BranchId", SqlDbType.Int)
            strParam(3).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection

            drTimeLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)

            While drTimeLog.Read()

                tmpTimeStamp = Convert.ToDateTime(drTimeLog("TimeStamp"))
                vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                ' This literal carries seconds but vTTTS does not. A stamp on the exact cutoff
                ' minute is a shorter prefix of the literal, so it sorts lower and takes the Else
                ' branch, the same outcome as the shorter literal used above.
                If vTTTS > "2013/02/06 00:00:00" Then
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                Else
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                End If

            End While
            drTimeLog.Close()
            Return dtLog
        Catch ex As Exception
            vErrorFlag = True
            ' The prefix ends in " DB:" here, a different style from the DB_ prefixes. Keep it in
            ' mind if logs are filtered by pattern.
            vErrorLog = "GetTimeLogForAxBranchFP DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try


    End Function

    ''' <summary>
    ''' Identical to GetTimeLogForAxBranchFP, with the same window, parameters and precision rule,
    ''' but the rows come from spGetTimeLogForAxBranchFPHW.
    ''' </summary>
    Public Function GetTimeLogForAxBranchFPHW(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim strQry As String
        Dim drTimeLog As SqlDataReader = Nothing
        Dim dtLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtLog
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With


            ' The window runs from midnight of LastProcessTimeStamp's day to 23:59:59 of the
            ' following day.
            vDate = LastProcessTimeStamp.AddDays(1)
            strQry = "EXEC  spGetTimeLogForAxBranchFPHW @DUID, @FromDate, @ToDate, @BranchId ;"

            Dim strParam(3) As SqlParameter
            strParam(0) = New SqlParameter("@DUID", SqlDbType.Int)
            strParam(0).Value = vDUID
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")
            strParam(3) = New SqlParameter("@BranchId", SqlDbType.Int)
            strParam(3).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection

            drTimeLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)

            While drTimeLog.Read()

                tmpTimeStamp = Convert.ToDateTime(drTimeLog("TimeStamp"))
                vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                ' Same cutoff rule: only stamps after it are reduced to minute precision.
                If vTTTS > "2013/02/06 00:00:00" Then
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                Else
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                End If

            End While
            drTimeLog.Close()
            Return dtLog
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTimeLogForAxBranchFPHW DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try


    End Function

    ''' <summary>
    ''' Like GetTimeLogForAxBranchFP, but the window starts at the exact LastProcessTimeStamp
    ''' instead of midnight.
    ''' </summary>
    Public Function GetTimeLogForAxBranchFPLastTR(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim strQry As String
        Dim drTimeLog As SqlDataReader = Nothing
        Dim dtLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtLog
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            vDate = LastProcessTimeStamp.AddDays(1)

            strQry = "EXEC  spGetTimeLogForAxBranchFPLastTR @DUID, @FromDate, @ToDate, @BranchId ;"

            Dim strParam(3) As SqlParameter
            strParam(0) = New SqlParameter("@DUID", SqlDbType.Int)
            strParam(0).Value = vDUID
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            ' The time of day is kept. With a last stamp at D 09:05:00, stamps earlier on day D
            ' fall outside the requested range.
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")
            strParam(3) = New SqlParameter("@BranchId", SqlDbType.Int)
            strParam(3).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection

            drTimeLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)

            While drTimeLog.Read()

                tmpTimeStamp = Convert.ToDateTime(drTimeLog("TimeStamp"))
                vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                ' After-cutoff stamps are truncated to the minute before they are stored.
                If vTTTS > "2013/02/06 00:00:00" Then
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                Else
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While
            drTimeLog.Close()
            Return dtLog
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTimeLogForAxBranchFPLastTR:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try


    End Function

    ''' <summary>
    ''' HW counterpart of GetTimeLogForAxBranchFPLastTR, with the same exact-time start and next-day
    ''' end, calling spGetTimeLogForAxBranchFPHWLastTR.
    ''' </summary>
    Public Function GetTimeLogForAxBranchFPHWLastTR(ByVal LastProcessTimeStamp As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As DataTable
        Dim strQry As String
        Dim drTimeLog As SqlDataReader = Nothing
        Dim dtLog As New DataTable()
        Dim ConStr As SqlConnection = Nothing
        Dim tmpTimeStamp As DateTime
        Dim vTTTS As String
        Dim vDate As Date

        Try
            ClearErrors()
            With dtLog
                .Columns.Add("TimeStamp").DataType = GetType(System.DateTime)
                .TableName = "tblTimeLog"
            End With

            vDate = LastProcessTimeStamp.AddDays(1)

            strQry = "EXEC  spGetTimeLogForAxBranchFPHWLastTR @DUID, @FromDate, @ToDate, @BranchId ;"

            Dim strParam(3) As SqlParameter
            strParam(0) = New SqlParameter("@DUID", SqlDbType.Int)
            strParam(0).Value = vDUID
            strParam(1) = New SqlParameter("@FromDate", SqlDbType.VarChar, 30)
            ' The exact LastProcessTimeStamp, including seconds, is sent as the lower bound.
            strParam(1).Value = LastProcessTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
            strParam(2) = New SqlParameter("@ToDate", SqlDbType.VarChar, 30)
            strParam(2).Value = vDate.ToString("yyyy-MM-dd 23:59:59")
            strParam(3) = New SqlParameter("@BranchId", SqlDbType.Int)
            strParam(3).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection

            drTimeLog = objSql.ExecuteReader(ConStr, CommandType.Text, strQry, strParam)

            While drTimeLog.Read()

                tmpTimeStamp = Convert.ToDateTime(drTimeLog("TimeStamp"))
                vTTTS = tmpTimeStamp.ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                If vTTTS > "2013/02/06 00:00:00" Then
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm"))
                Else
                    dtLog.Rows.Add(tmpTimeStamp.ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            End While

            ' An empty result still returns the typed empty table. Only exceptions produce
            ' Nothing.
            drTimeLog.Close()
            Return dtLog
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetTimeLogForAxBranchFPHWLastTR:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try

    End Function

    ''' <summary>
    ''' Wraps objLeave.GetYearStartDetails and reports its failure through this class's error
    ''' fields. It returns 1900-01-01 both when the lookup signals failure and when it throws.
    ''' </summary>
    Public Function GetYearStartDate() As DateTime
        Dim dtYearStart As DateTime
        ' 1900-01-01 is the sentinel for "no year start". It stays in place if GetYearStartDetails
        ' throws before assigning.
        dtYearStart = New DateTime(1900, 1, 1)
        Dim strErrMsg As String
        Try
            ClearErrors()
            dtYearStart = objLeave.GetYearStartDetails()
            ' The check compares date text only, so a sentinel carrying any time of day is still
            ' caught.
            strErrMsg = dtYearStart.ToString("yyyy-MM-dd")
            If strErrMsg = "1900-01-01" Then
                ' Throwing here moves objLeave's own error text into the catch block, which
                ' prefixes it and sets vErrorFlag.
                Throw New Exception(objLeave.ErrorLog)
            Else
                Return dtYearStart
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetYearStartDate :" & ex.Message
            ' Both failure paths return the sentinel. Callers must test for 1900-01-01 or
            ' vErrorFlag, not for an exception.
            Return dtYearStart
        End Try
    End Function

#End Region
#Region "Leave"

    ''' <summary>
    ''' Returns True when today lies within 52 weeks (364 days) counted inclusively from the later
    ''' of the leave year start and the join date. It returns False for an employee whose job role
    ''' check gives 0, and also on any error.
    ''' </summary>
    Public Function Check47Week(ByVal vDOJ As Date, ByVal vEmpId As Integer) As Boolean
        ' The threshold comes from vCntWeek, not from the method name: 52 × 7 = 364 days.
        Dim vCntWeek As Integer = 52
        Dim dtYearStart As DateTime
        Dim tsDiff As TimeSpan
        Dim vToDate As DateTime
        Dim vDiff As Integer
        Try
            ClearErrors()
            ' Only the date part of Now is used, so the time of day cannot shift the count.
            vToDate = Now.Date

            '' check allowed leave member 
            Dim vRes As Integer
            ' A result of 0 stops the check. Any other value, negative included, lets it continue.
            vRes = objJR.CheckJobroleHHAllowByEmpId(vEmpId)
            If vRes = 0 Then
                ' A 0 that comes with objJR.ErrorFlag is rethrown and logged. A plain 0 returns
                ' False with no error set, so callers must read vErrorFlag to tell the two apart.
                If objJR.ErrorFlag = True Then
                    Throw New Exception(objJR.ErrorLog)
                Else
                    Return False
                End If
            End If

            '' end check allowed leave member 
            dtYearStart = objLeave.GetYearStartDetails()
            ' A failed year-start lookup becomes an exception, so the method ends in the catch
            ' block with False and vErrorFlag set.
            If dtYearStart.ToString("yyyy-MM-dd") = "1900-01-01" Then
                Throw New Exception(objLeave.ErrorLog)
            End If
            ' Counting starts from whichever is later. Someone who joined after the year start is
            ' measured from the join date.
            If vDOJ.Date > dtYearStart.Date Then
                dtYearStart = vDOJ.Date
            End If
            tsDiff = (vToDate.Date.Subtract(dtYearStart.Date))
            ' The count includes both ends. A start and today on the same day give 1, and today
            ' 363 days after the start gives 364.
            vDiff = CInt(tsDiff.TotalDays + 1)

            Dim vDiffDay As Integer
            vDiffDay = CInt(vCntWeek) * 7

            ' 364 is still allowed (True) and 365 is not. A start later than today gives a
            ' negative count and therefore True.
            If vDiff > vDiffDay Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "Check47Week :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rule as Check47Week, but it measures up to vCurDate instead of today, so past or future
    ''' dates can be checked.
    ''' </summary>
    Public Function Check47WeekWithDate(ByVal vCurDate As Date, ByVal vDOJ As Date, ByVal vEmpId As Integer) As Boolean
        Dim vCntWeek As Integer = 52
        Dim dtYearStart As DateTime
        Dim tsDiff As TimeSpan
        Dim vToDate As DateTime
        Dim vDiff As Integer
        Try
            ClearErrors()
            ' The caller's time of day is dropped at the subtraction below, where only the date
            ' parts are used.
            vToDate = vCurDate

            '' check allowed leave member 
            Dim vRes As Integer
            vRes = objJR.CheckJobroleHHAllowByEmpId(vEmpId)
            If vRes = 0 Then
                If objJR.ErrorFlag = True Then
                    Throw New Exception(objJR.ErrorLog)
                Else
                    Return False
                End If
            End If

            '' end check allowed leave member 
            dtYearStart = objLeave.GetYearStartDetails()
            If dtYearStart.ToString("yyyy-MM-dd") = "1900-01-01" Then
                Throw New Exception(objLeave.ErrorLog)
            End If
            ' As in Check47Week, the later of the join date and the year start is the starting
            ' point.
            If vDOJ.Date > dtYearStart.Date Then
                dtYearStart = vDOJ.Date
            End If
            tsDiff = (vToDate.Date.Subtract(dtYearStart.Date))
            ' Inclusive count, for example vCurDate 10 days after the start gives 11.
            vDiff = CInt(tsDiff.TotalDays + 1)

            Dim vDiffDay As Integer
            vDiffDay = CInt(vCntWeek) * 7

            If vDiff > vDiffDay Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "Check47WeekWithDate :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Measures from the join date alone, ignoring the leave year start, and otherwise applies the
    ''' same 364-day inclusive limit up to vCurDate.
    ''' </summary>
    Public Function Check47WeekWithDateDOJ(ByVal vCurDate As Date, ByVal vDOJ As Date, ByVal vEmpId As Integer) As Boolean
        Dim vCntWeek As Integer = 52
        Dim dtYearStart As DateTime
        Dim tsDiff As TimeSpan
        Dim vToDate As DateTime
        Dim vDiff As Integer
        Try
            ClearErrors()
            vToDate = vCurDate

            '' check allowed leave member 
            Dim vRes As Integer
            vRes = objJR.CheckJobroleHHAllowByEmpId(vEmpId)
            If vRes = 0 Then
                If objJR.ErrorFlag = True Then
                    Throw New Exception(objJR.ErrorLog)
                Else
                    Return False
                End If
            End If

            '' end check allowed leave member 
            dtYearStart = objLeave.GetYearStartDetails()
            ' The year start is fetched but never used in the count. A failed lookup still forces
            ' False with vErrorFlag set.
            If dtYearStart.ToString("yyyy-MM-dd") = "1900-01-01" Then
                Throw New Exception(objLeave.ErrorLog)
            End If

            ' For vDOJ on the same day as vCurDate the count is 1. If vCurDate is before vDOJ, the
            ' count is zero or negative and the method returns True.
            tsDiff = (vToDate.Date.Subtract(vDOJ.Date))
            vDiff = CInt(tsDiff.TotalDays + 1)

            Dim vDiffDay As Integer
            vDiffDay = CInt(vCntWeek) * 7

            If vDiff > vDiffDay Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "Check47WeekWithDateDOJ :" & ex.Message
            Return False
        End Try
    End Function


#End Region

#Region "DeleteWeekEnd"
    ''' <summary>
    ''' Runs spDeleteWeekEnd for one employee and date. It returns True whenever the command
    ''' completes, whether or not any row was affected.
    ''' </summary>
    Public Function DeleteWeekEnd(ByVal vEmpId As Integer, ByVal vWeekEnd As Date) As Boolean
        Dim strQry As String

        Try
            ClearErrors()
            strQry = "EXEC spDeleteWeekEnd @EmpId,@WeekEnd"

            Dim strParam(1) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.Int)
            strParam(0).Value = vEmpId
            strParam(1) = New SqlParameter("@WeekEnd", SqlDbType.VarChar, 30)
            ' Only the date part is sent, as yyyy-MM-dd text, so the time in vWeekEnd has no
            ' effect.
            strParam(1).Value = vWeekEnd.ToString("yyyy-MM-dd")

            ' Here objSql receives the connection string rather than an opened connection, so no
            ' connection is kept or closed in this method.
            objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, strQry, strParam)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_DeleteWeekEnd :" & ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Att Flag"

    ''' <summary>
    ''' Loads the attendance rows that spCheckAttFlag returns for an employee, date and branch, and
    ''' maps them into AttRegId, AttDate, AttStatus and AttFlag columns.
    ''' </summary>
    Public Function CheckAttFlag(ByVal vEmpId As Integer, ByVal vAttDate As Date, ByVal vBranchId As Integer) As DataTable
        Dim vDtAtt As New DataTable
        Dim dtAttDetails As SqlDataReader = Nothing
        Dim ConStr As SqlConnection = Nothing
        Try
            ClearErrors()
            With vDtAtt
                .Columns.Add("AttRegId")
                ' Only AttDate is typed. The other columns default to String, so ids and flags
                ' come back as text.
                .Columns.Add("AttDate", GetType(System.DateTime))
                .Columns.Add("AttStatus")
                .Columns.Add("AttFlag")
            End With

            Dim strProc As String
            ' This call uses CommandType.StoredProcedure with the bare procedure name, unlike the
            ' EXEC text used by most methods here.
            strProc = "spCheckAttFlag"

            Dim strParam(2) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.BigInt)
            strParam(0).Value = vEmpId
            strParam(1) = New SqlParameter("@AttDate", SqlDbType.DateTime)
            ' The parameter is typed DateTime but receives date-only text, which SqlClient
            ' converts on send. The time part of vAttDate is dropped.
            strParam(1).Value = vAttDate.ToString("yyyy-MM-dd")
            strParam(2) = New SqlParameter("@BranchId", SqlDbType.BigInt)
            strParam(2).Value = vBranchId

            ConStr = objSql.OpenDatabaseConnection
            dtAttDetails = objSql.ExecuteReader(ConStr, CommandType.StoredProcedure, strProc, strParam)
            While dtAttDetails.Read()
                ' The source columns id, Attendance_Date, AttStatus and Late_Early_Status are
                ' renamed. Attendance_Date is formatted and parsed back, so AttDate holds midnight
                ' of that day.
                vDtAtt.Rows.Add(dtAttDetails("id"), Convert.ToDateTime(dtAttDetails("Attendance_Date")).ToString("yyyy-MM-dd"), dtAttDetails("AttStatus"), dtAttDetails("Late_Early_Status"))
            End While
            dtAttDetails.Close()
            Return vDtAtt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckAttFlag :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try
    End Function

    ''' <summary>
    ''' Returns EmpId, DesId and Email for each row that spGetNotiAprrovalEmpIds gives for one
    ''' employee. All three columns are strings.
    ''' </summary>
    Public Function GetNotiAprrovalEmpIds(ByVal vEmpId As Integer) As DataTable
        Dim ConStr As SqlConnection = Nothing
        Dim dtList As New DataTable

        Try
            ClearErrors()
            With dtList
                .Columns.Add("EmpId")
                .Columns.Add("DesId")
                .Columns.Add("Email")
            End With

            Dim strProc As String
            strProc = "spGetNotiAprrovalEmpIds"
            Dim strParam(0) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.BigInt)
            strParam(0).Value = vEmpId

            ConStr = objSql.OpenDatabaseConnection
            ' The reader is declared inside the Try block, while the connection is closed in
            ' Finally whatever happens.
            Dim dtMsgList As SqlDataReader = objSql.ExecuteReader(ConStr, CommandType.StoredProcedure, strProc, strParam)
            While dtMsgList.Read()
                ' The columns are filled by position in this order: Emp_Id, Designation_Id, Email.
                dtList.Rows.Add(dtMsgList("Emp_Id"), dtMsgList("Designation_Id"), dtMsgList("Email"))
            End While
            dtMsgList.Close()
            Return dtList
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetNotiAprrovalEmpIds :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try
    End Function

    ''' <summary>
    ''' Returns code, full name and branch fields for one employee from spGetEmpDetails. It adds one
    ''' row per reader row, so the table is empty if no employee matches.
    ''' </summary>
    Public Function GetEmpDetails(ByVal vEmpId As Integer) As DataTable
        Dim ConStr As New SqlConnection
        Dim dtList As New DataTable

        Try
            ClearErrors()
            With dtList
                .Columns.Add("EmpId")
                .Columns.Add("EmpCode")
                .Columns.Add("EmpName")
                .Columns.Add("BranchId")
                .Columns.Add("BranchCode")
                .Columns.Add("BranchName")
            End With

            Dim strProc As String
            strProc = "spGetEmpDetails"
            Dim strParam(0) As SqlParameter
            strParam(0) = New SqlParameter("@EmpId", SqlDbType.BigInt)
            strParam(0).Value = vEmpId

            ' The SqlConnection created in the declaration is replaced here by the one that objSql
            ' opens, and that one is closed in Finally.
            ConStr = objSql.OpenDatabaseConnection
            Dim dtMsgList As SqlDataReader = objSql.ExecuteReader(ConStr, CommandType.StoredProcedure, strProc, strParam)
            While dtMsgList.Read()
                ' The display name is FirstName, a space and LastName. All six columns are
                ' untyped, so the values are stored as text.
                dtList.Rows.Add(dtMsgList("Id"), dtMsgList("Emp_Code"), dtMsgList("FirstName") + " " + dtMsgList("LastName"), dtMsgList("Branch_Id"), dtMsgList("Branch_Code"), dtMsgList("Branch_Name"))
            End While
            dtMsgList.Close()
            Return dtList
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpDetails :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try
    End Function

    ''' <summary>
    ''' Loads attendance rows by registration id and flag value through spCheckEmployeeAttFlag,
    ''' using the same column mapping as CheckAttFlag.
    ''' </summary>
    Public Function CheckEmployeeAttFlag(ByVal vAttRegId As Integer, ByVal vAttFlag As Integer) As DataTable
        Dim vDtAtt As New DataTable
        Dim ConStr As New SqlConnection
        Dim dtAttDetails As SqlDataReader

        Try
            ClearErrors()
            With vDtAtt
                .Columns.Add("AttRegId")
                ' Unlike CheckAttFlag, AttDate is untyped here, so it keeps the yyyy-MM-dd text
                ' instead of a DateTime.
                .Columns.Add("AttDate")
                .Columns.Add("AttStatus")
                .Columns.Add("AttFlag")
            End With

            Dim strProc As String
            ' Plain EXEC text with named placeholders. @AttRegId and @AttFlag must match the
            ' procedure's parameter names.
            strProc = "EXEC spCheckEmployeeAttFlag @AttRegId,@AttFlag"

            Dim strParam(1) As SqlParameter
            strParam(0) = New SqlParameter("@AttRegId", SqlDbType.Int)
            strParam(0).Value = vAttRegId
            strParam(1) = New SqlParameter("@AttFlag", SqlDbType.Int)
            strParam(1).Value = vAttFlag

            ConStr = objSql.OpenDatabaseConnection
            dtAttDetails = objSql.ExecuteReader(ConStr, CommandType.Text, strProc, strParam)
            While dtAttDetails.Read()
                ' Attendance_Date is reformatted as date-only text, and Late_Early_Status is
                ' returned in the AttFlag column.
                vDtAtt.Rows.Add(dtAttDetails("id"), Convert.ToDateTime(dtAttDetails("Attendance_Date")).ToString("yyyy-MM-dd"), dtAttDetails("AttStatus"), dtAttDetails("Late_Early_Status"))
            End While
            dtAttDetails.Close()
            Return vDtAtt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckEmployeeAttFlag :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ConStr)
        End Try
    End Function


#End Region

End Class

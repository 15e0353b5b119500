' Wraps SQL Server stored procedures for late and early attendance actions, their notifications, a
' per-employee processing list, shift and attendance checks, and lookup data for the attendance
' register. Each database method first calls ClearErrors, then builds SqlParameter arrays and runs
' the call through objSql. A failure is never rethrown: the catch sets vErrorFlag, writes a tagged
' message to vErrorLog and returns a fallback (False, Nothing, 0 or a default date), so callers
' must read the return value or the error fields. Reader-based methods open their own connection
' and close it in Finally, while non-query and scalar calls pass objSql.connString() and leave the
' connection to objSql. The Check methods return True when their procedure yields at least one
' row, so the procedure alone decides the answer.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Math
Imports TimeManager.TMConfiguration
Imports TimeManager.Utility
Imports TimeManager.LeaveManagement
Imports TimeManager.Employees
Imports TimeManager.PayManagement
Imports TimeManager.ShiftManagement
Imports TimeManager.ExceptionManagement


Partial Public Class FENROTODataHelper

#Region "Pending Early Exits Actions need to be Executed"

    Public Function StoreLateEarlyAction(ByVal vAttRegId As Integer, ByVal vNotiId As Integer, ByVal vAttFlag As Integer, ByVal vRequestFor As Integer, ByVal vRequestOn As Date, ByVal vStatus As Integer) As Boolean
        Try
            ClearErrors()
            Dim strSTProc As String = "spStoreLateEarlyAction"
            Dim params(5) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", SqlDbType.BigInt)
            params(0).Value = vAttRegId
            params(1) = New SqlParameter("@NotiId", SqlDbType.BigInt)
            params(1).Value = vNotiId
            params(2) = New SqlParameter("@AttFalg", SqlDbType.SmallInt)
            params(2).Value = vAttFlag
            params(3) = New SqlParameter("@RequestFor", SqlDbType.BigInt)
            params(3).Value = vRequestFor
            params(4) = New SqlParameter("@RequestOn", SqlDbType.DateTime)
            ' The time is sent as text in a DateTime-typed parameter and converted back by the
            ' provider, so fractional seconds are lost: 14:05:09.750 reaches the server as
            ' 14:05:09.
            params(4).Value = vRequestOn.ToString("yyyy-MM-dd HH:mm:ss")
            params(5) = New SqlParameter("@Status", SqlDbType.SmallInt)
            params(5).Value = vStatus

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.StoredProcedure, strSTProc, params)

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_StoreLateEarlyAction :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored late or early actions for one register row, request target and flag into a
    ''' new table. The columns are added without a type, so they default to String and every value
    ''' is kept as text. An empty result gives an empty table, while a failure gives Nothing, so
    ''' callers must test for Nothing before using Rows.
    ''' </summary>
    Public Function GetLEApproveStatus(ByVal vAttRegId As Integer, ByVal vRequestFor As Integer, ByVal vAttFlag As Integer) As DataTable
        Dim connection As New SqlConnection
        Dim strSQL As String
        Dim dtApprovedLAs As New DataTable
        Try

            ClearErrors()
            dtApprovedLAs.Columns.Add("LEId")
            dtApprovedLAs.Columns.Add("AttRegId")
            dtApprovedLAs.Columns.Add("NotiId")
            dtApprovedLAs.Columns.Add("RequestFor")
            dtApprovedLAs.Columns.Add("ApproveStatus")

            ' The text command passes its arguments to the procedure by position, so the order of
            ' the placeholders in this string decides which procedure parameter gets which value.
            ' The values go in as strings and the server converts them to the declared types.
            strSQL = "EXEC spGetLEApproveStatus @AttRegId, @RequestFor, @AttFlag"
            Dim params(2) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            params(1) = New SqlParameter("@RequestFor", vRequestFor.ToString())
            params(2) = New SqlParameter("@AttFlag", vAttFlag.ToString())
            ' The reader depends on this connection, so the connection has to stay open until the
            ' loop ends; the Finally block closes it on both the success and the error path.
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            While dr.Read()
                ' Reader column names differ from the table's: id becomes LEId, Noti_Id becomes
                ' NotiId and Status becomes ApproveStatus. Renaming a column in the procedure
                ' makes this lookup throw, and the method then returns Nothing.
                dtApprovedLAs.Rows.Add(dr("id"), dr("AttRegId"), dr("Noti_Id"), dr("RequestFor"), dr("Status"))
            End While
            dr.Close()
            Return dtApprovedLAs
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetLEApproveStatus :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function
    ''' <summary>
    ''' Deletes one late or early action, narrowed by register row, request target and its LEId as
    ''' returned in the LEId column by GetLEApproveStatus. Returns False and sets the error fields
    ''' if the procedure fails.
    ''' </summary>
    Public Function DeleteLEAction(ByVal vAttRegId As Integer, ByVal vRequestFor As Integer, ByVal vLEId As Integer) As Boolean
        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spDeleteLEAction @AttRegId, @RequestFor, @LEId"
            Dim params(2) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            params(1) = New SqlParameter("@RequestFor", vRequestFor.ToString())
            params(2) = New SqlParameter("@LEId", vLEId.ToString())
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_DeleteLEAction :" & ex.Message
            Return False
        End Try
    End Function


    Public Function DeleteLeNotifi(ByVal vAttRegId As Integer, ByVal vNotiId As Integer) As Boolean

        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spDeleteLeNotifi @NotiId, @AttRegId"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@NotiId", vNotiId.ToString())
            params(1) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_DeleteLeNotifi :" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds an employee and date pair through spStoreProcessEmployee. Only the date part is sent,
    ''' formatted yyyy-MM-dd, so any time of day on vProcessDate is ignored.
    ''' </summary>
    Public Function StoreProcessEmployee(ByVal vEmpId As Integer, ByVal vProcessDate As Date) As Boolean
        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spStoreProcessEmployee @EmpId, @ProcessDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            params(1) = New SqlParameter("@ProcessDate", vProcessDate.ToString("yyyy-MM-dd"))
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_StoreProcessEmployee :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the same employee and date pair that StoreProcessEmployee adds, using the same
    ''' yyyy-MM-dd key format, so any time of day on vProcessDate does not affect the match.
    ''' </summary>
    Public Function DeleteProcessEmployee(ByVal vEmpId As Integer, ByVal vProcessDate As Date) As Boolean
        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spDeleteProcessEmployee @EmpId, @ProcessDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            params(1) = New SqlParameter("@ProcessDate", vProcessDate.ToString("yyyy-MM-dd"))
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_DeleteProcessEmployee :" & ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "ShiftAttendanceAfterPEII"
    ''' <summary>
    ''' Returns True when spGetEmployeeShiftByDate yields any row for the employee on that date. No
    ''' column is read. False means either no row or a failure, and only vErrorFlag tells the two
    ''' apart.
    ''' </summary>
    Public Function GetEmployeeShiftPerDate(ByVal EmpId As Integer, vShiftDate As Date) As Boolean
        Dim connection As New SqlConnection
        Dim strSQL As String
        Try

            ClearErrors()
            strSQL = "EXEC spGetEmployeeShiftByDate @EmpId, @ShiftDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", EmpId.ToString())
            params(1) = New SqlParameter("@ShiftDate", vShiftDate.ToString("yyyy-MM-dd"))

            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            ' HasRows looks only at the first result set and counts a row even if all its values
            ' are NULL.
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmployeeShiftPerDate :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function
    ''' <summary>
    ''' Same existence test as GetEmployeeShiftPerDate, driven by spCheckEmpLateORApp for one
    ''' employee and date. The time of day is dropped, and False also covers a failed call.
    ''' </summary>
    Public Function CheckEmpLateORApp(ByVal vEmpId As Integer, vAttDate As Date) As Boolean
        Dim connection As New SqlConnection
        Dim strSQL As String
        Try

            ClearErrors()
            strSQL = "EXEC spCheckEmpLateORApp @EmpId, @AttDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            params(1) = New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd"))
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckEmpLateORApp :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function

    ''' <summary>
    ''' Existence test through spCheckEmpClockInEarlyOrApp: True when the procedure returns any row
    ''' for the employee on that date, False when it returns none or fails.
    ''' </summary>
    Public Function CheckEmpClockInEarlyOrApp(ByVal vEmpId As Integer, vAttDate As Date) As Boolean
        Dim connection As New SqlConnection
        Dim strSQL As String

        Try

            ClearErrors()
            strSQL = "EXEC spCheckEmpClockInEarlyOrApp @EmpId, @AttDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            params(1) = New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd"))
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckEmpClockInEarlyOrApp :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function
    ''' <summary>
    ''' Existence test through spCheckEmpEarlyOrApp, with the same date-only key and the same
    ''' False-on-error behaviour as the other Check methods.
    ''' </summary>
    Public Function CheckEmpEarlyOrApp(ByVal vEmpId As Integer, vAttDate As Date) As Boolean
        Dim connection As New SqlConnection
        Dim strSQL As String

        Try

            ClearErrors()
            strSQL = "EXEC spCheckEmpEarlyOrApp @EmpId, @AttDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            params(1) = New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd"))
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckEmpEarlyOrApp :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function
    ''' <summary>
    ''' Existence test through spCheckEmpClockOutLateOrAPP. Its error log prefix includes a space
    ''' before the message, unlike the other Check methods.
    ''' </summary>
    Public Function CheckEmpClockOutLateOrAPP(ByVal vEmpId As Integer, vAttDate As Date) As Boolean

        Dim connection As New SqlConnection
        Dim strSQL As String
        Try

            ClearErrors()
            strSQL = "EXEC spCheckEmpClockOutLateOrAPP @EmpId, @AttDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            params(1) = New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd"))
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckEmpClockOutLateOrAPP : " & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function

    ''' <summary>
    ''' Existence test through spCheckPresentWOShiftorApp for one employee and date. It is decided
    ''' only by whether a row comes back, never by the row's values.
    ''' </summary>
    Public Function CheckPresentWOShiftorApp(ByVal vempId As Integer, vAttDate As Date) As Boolean
        Dim connection As New SqlConnection
        Dim strSQL As String
        Try

            ClearErrors()
            strSQL = "EXEC spCheckPresentWOShiftorApp @EmpId, @AttDate"
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vempId.ToString())
            params(1) = New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd"))
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckPresentWOShiftorApp :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Loads the default notification recipients for an employee, mapping Emp_Id, Designation_Id
    ''' and Email into untyped (String) columns. The employee id is sent as a typed BigInt to a
    ''' stored procedure rather than as text. An empty table means no recipients, and Nothing means
    ''' a failure.
    ''' </summary>
    Public Function GetDefaultNotiAppRuleEmpIds(ByVal vEmpId As Integer) As DataTable
        Dim connection As SqlConnection = Nothing
        Dim dtAppRuleUser As New DataTable
        Try

            ClearErrors()
            dtAppRuleUser.Columns.Add("EmpId")
            dtAppRuleUser.Columns.Add("DesId")
            dtAppRuleUser.Columns.Add("Email")
            Dim strSPName As String = "spGetDefaultNotiAppRuleEmpIds"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@EmpId", SqlDbType.BigInt)
            params(0).Value = vEmpId

            connection = objSql.OpenDatabaseConnection
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.StoredProcedure, strSPName, params)
            While dr.Read()
                dtAppRuleUser.Rows.Add(dr("Emp_Id"), dr("Designation_Id"), dr("Email"))
            End While
            dr.Close()

            Return dtAppRuleUser

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetDefaultNotiAppRuleEmpIds :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function


    ''' <summary>
    ''' Reads a designation id with ExecuteScalar. If the procedure returns no row, Convert.ToInt32
    ''' of Nothing gives 0 with no error flag. If it returns NULL, the conversion throws, so 0 is
    ''' returned with vErrorFlag set. Callers can only tell these cases apart through the flag.
    ''' </summary>
    Public Function GetEmpDesigId(ByVal vEmpId As Integer) As Integer
        Dim DesignationId As Integer
        Try

            ClearErrors()
            Dim strSPName As String = "GetEmpDesigId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@EmpId", SqlDbType.BigInt)
            params(0).Value = vEmpId

            DesignationId = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.StoredProcedure, strSPName, params))

            Return DesignationId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpDesigId :" & ex.Message
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Loads the calculation log entries for one leave record into a table whose FromDate and
    ''' ToDate columns are typed DateTime. An empty result gives an empty table, and a failure gives
    ''' Nothing.
    ''' </summary>
    Public Function GetLeaveCalcLog(ByVal vLeaveId As Integer) As DataTable
        Dim connection As SqlConnection = Nothing
        Dim dtLeave As New DataTable
        Try

            ClearErrors()
            dtLeave.Columns.Add("LeaveId")
            dtLeave.Columns.Add("CalcStatus")
            dtLeave.Columns.Add("OldValue")
            dtLeave.Columns.Add("NewValue")
            dtLeave.Columns.Add("FromDate").DataType = GetType(DateTime)
            dtLeave.Columns.Add("ToDate").DataType = GetType(DateTime)
            Dim strsql As String = "EXEC spGetLeaveCalcLog @LeaveId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@LeaveId", vLeaveId.ToString())

            connection = objSql.OpenDatabaseConnection
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strsql, params)
            While dr.Read()
                ' The dates are formatted as yyyy-MM-dd strings and then converted back by the
                ' DateTime columns, which strips the time of day: 09:30 on the source row becomes
                ' midnight here. A NULL date makes Convert.ToDateTime throw and the whole method
                ' returns Nothing.
                dtLeave.Rows.Add(dr("Leave_Id"), dr("Calc_Status"), dr("Old_Value"), dr("New_Value"), Convert.ToDateTime(dr("FromDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(dr("ToDate")).ToString("yyyy-MM-dd"))
            End While
            dr.Close()

            Return dtLeave

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetLeaveCalcLog :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when spCheckLateEarlyActionExits finds any row matching the register row,
    ''' request target and both flags. The flags are passed through unchanged as strings, so their
    ''' meaning is set entirely by the procedure. False also covers a failed call.
    ''' </summary>
    Public Function CheckLateEarlyActionExits(ByVal vAttRegId As Integer, ByVal vRequestFor As Integer, ByVal vAttFlag As Integer, ByVal vAppAttFlag As Integer) As Boolean
        Dim connection As New SqlConnection
        Dim strSQL As String
        Try

            ClearErrors()
            strSQL = "EXEC spCheckLateEarlyActionExits @AttRegId, @RequestFor, @AttFlag, @AppAttFlag"
            Dim params(3) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            params(1) = New SqlParameter("@RequestFor", vRequestFor.ToString())
            params(2) = New SqlParameter("@AttFlag", vAttFlag.ToString())
            params(3) = New SqlParameter("@AppAttFlag", vAppAttFlag.ToString())
            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, params)
            If dr.HasRows Then
                dr.Close()
                Return True
            Else
                dr.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckLateEarlyActionExits :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function

    ''' <summary>
    ''' Deletes late or early actions keyed only by the register row id, unlike DeleteLEAction,
    ''' which also narrows by request target and LEId.
    ''' </summary>
    Public Function DeleteLEActionByAttRegId(ByVal vAttRegId As Integer) As Boolean
        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spDeleteLEActionByAttRegId @AttRegId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_DeleteLEActionByAttRegId :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes notifications keyed only by the register row id, the broader counterpart of
    ''' DeleteLeNotifi, which also needs a notification id.
    ''' </summary>
    Public Function DeleteLENotiByAttRegId(ByVal vAttRegId As Integer) As Boolean
        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spDeleteLENotiByAttRegId @AttRegId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_DeleteLENotiByAttRegId :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs spUpdateAttRegLENormal for one register row and reports only whether the call completed
    ''' without an exception.
    ''' </summary>
    Public Function UpdateAttRegLENormal(ByVal vAttRegId As Integer) As Boolean
        Try

            ClearErrors()
            Dim strsql As String
            strsql = "EXEC spUpdateAttRegLENormal @AttRegId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@AttRegId", vAttRegId.ToString())
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, strsql, params)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpdateAttRegLENormal :" & ex.Message
            Return False
        End Try
    End Function

#Region "Added for Optmixation SP (spRptAttendanceRegDataEmpXML)"

    ''' <summary>
    ''' This Function returns the Break Rules with their Paid and UnPaid values
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUnPaidBreak() As DataTable
        ' Columns are typed up front so that Rows.Add converts each reader value to Integer or
        ' Double. A value that cannot be converted makes the method return Nothing. Reader names
        ' FromEmpHourWork and ToEmpHourWork map to FromEmpHours and ToEmpHours.
        Dim connection As New SqlConnection
        Dim dtUnPaidBreak As New DataTable
        Try

            ClearErrors()

            With dtUnPaidBreak
                .Columns.Add("Id").DataType = GetType(Integer)
                .Columns.Add("AgeId").DataType = GetType(Integer)
                .Columns.Add("FromAge").DataType = GetType(Integer)
                .Columns.Add("ToAge").DataType = GetType(Integer)
                .Columns.Add("FromEmpHours").DataType = GetType(Double)
                .Columns.Add("ToEmpHours").DataType = GetType(Double)
                .Columns.Add("Paid").DataType = GetType(Double)
                .Columns.Add("UnPaid").DataType = GetType(Double)
            End With

            Dim strSQL As String = "EXEC spGetBreakRulesWithAgeGroup"

            connection = objSql.OpenDatabaseConnection()
            ' The procedure takes no arguments, so no parameter array is passed.
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.Text, strSQL, Nothing)
            While dr.Read()
                dtUnPaidBreak.Rows.Add(dr("Id"), dr("AgeId"), dr("FromAge"), dr("ToAge"), dr("FromEmpHourWork"), dr("ToEmpHourWork"), dr("Paid"), dr("UnPaid"))
            End While
            dr.Close()

            Return dtUnPaidBreak
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_GetUnPaidBreakMinutes:- " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function

    ''' <summary>
    ''' Get the Employee Date of Birth for Age Calculations
    ''' </summary>
    ''' <param name="vEmpId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEmpDOB(ByVal vEmpId As Integer) As Date
        ' This fallback is returned when the query throws, including when the procedure yields
        ' NULL, because Convert.ToDateTime rejects DBNull. If no row comes back at all,
        ' ExecuteScalar gives Nothing and Convert.ToDateTime returns Date.MinValue instead, with
        ' no error flag set.
        Dim dDOB As New Date(1900, 1, 1)
        Try
            ClearErrors()
            Dim strsql As String = "EXEC spGetEmpDOB @EmpId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@EmpId", vEmpId.ToString())
            dDOB = Convert.ToDateTime(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, strsql, params))
            Return dDOB

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmpDOB :" & ex.Message
            Return dDOB
        End Try
    End Function

    ''' <summary>
    ''' Get the ShiftId assigned to Branch
    ''' </summary>
    ''' <param name="vBranchId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBranchShiftId(ByVal vBranchId As Integer) As Integer
        ' Starts at 0 so a failed call returns 0 alongside vErrorFlag. An empty result also gives
        ' 0, through Convert.ToInt32(Nothing), but without setting the flag.
        Dim iShiftId As Integer = 0
        Try
            ClearErrors()
            Dim strSPName As String = "spGetBranchShiftId"
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@BranchId", SqlDbType.BigInt)
            params(0).Value = vBranchId

            iShiftId = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString(), CommandType.StoredProcedure, strSPName, params))
            Return iShiftId

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetBranchShiftId :" & ex.Message
            Return iShiftId
        End Try
    End Function
    ''' <summary>
    ''' Loads register rows for a date range and a set of employees given as an XML string,
    ''' converting each status code to its letter through GetAttendaceStatusID. Unlike the date-only
    ''' methods, the bounds keep their time to the second. A failure anywhere in the loop discards
    ''' the rows already read and returns Nothing.
    ''' </summary>
    Public Function AttendanceRegisterDataEmpXML(ByVal pFromDate As Date, ByVal pToDate As Date, ByVal vEmpXML As String) As DataTable
        Dim dtPresentData As New DataTable
        Dim connection As New SqlConnection
        Try

            ClearErrors()

            With dtPresentData
                .Columns.Add("EmpId").DataType = GetType(Integer)
                .Columns.Add("AttRegId")
                .Columns.Add("Attendance_Date").DataType = GetType(Date)
                .Columns.Add("AttStatus")
                .Columns.Add("Branch_Id")
                .Columns.Add("Late_Early_Status")
            End With


            Dim strSPName As String = "spRptAttendanceRegDataEmpXML"
            Dim params(2) As SqlParameter
            params(0) = New SqlParameter("@FromDate", SqlDbType.DateTime)
            params(0).Value = pFromDate.ToString("yyyy-MM-dd HH:mm:ss")
            params(1) = New SqlParameter("@ToDate", SqlDbType.DateTime)
            params(1).Value = pToDate.ToString("yyyy-MM-dd HH:mm:ss")
            ' The employee list goes in as an Xml-typed parameter, so vEmpXML must be well-formed
            ' or the call fails and the method returns Nothing. Its element layout is whatever
            ' spRptAttendanceRegDataEmpXML reads.
            params(2) = New SqlParameter("@EmpIDs", SqlDbType.Xml)
            params(2).Value = vEmpXML

            connection = objSql.OpenDatabaseConnection()
            Dim dr As SqlDataReader = objSql.ExecuteReader(connection, CommandType.StoredProcedure, strSPName, params)
            While dr.Read()
                Dim strLateEarlyStatus As String = String.Empty
                ' A NULL late or early status is stored as an empty string so callers can compare
                ' it as text. Other untyped columns such as Branch_Id and AttRegId can still hold
                ' DBNull.
                If (TypeOf dr("Late_Early_Status") Is DBNull) Then
                    strLateEarlyStatus = ""
                Else
                    strLateEarlyStatus = dr("Late_Early_Status").ToString()
                End If
                ' Employee_ID and AttStatus go through Convert.ToInt32, which throws on NULL and
                ' ends the whole read. Attendance_Date is written as yyyy/MM/dd text and converted
                ' back by the Date column, so its time of day becomes midnight.
                dtPresentData.Rows.Add(Convert.ToInt32(dr("Employee_ID")), dr("id"), Convert.ToDateTime(dr("Attendance_Date")).ToString("yyyy/MM/dd"), GetAttendaceStatusID(Convert.ToInt32(dr("AttStatus"))), dr("Branch_Id"), strLateEarlyStatus)
            End While
            dr.Close()
            Return dtPresentData
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_AttendanceRegisterDataEmpXML :- " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(connection)
        End Try
    End Function
    ''' <summary>
    ''' Maps a numeric attendance status to its letter code without touching the database or the
    ''' error fields: 1 gives P, 2 gives A, 3 gives WO, 4 gives H and 5 gives L. Any other value,
    ''' such as 0 or 7, also gives A, so an unknown code cannot be told apart from 2.
    ''' </summary>
    Public Function GetAttendaceStatusID(ByVal vStatusId As Integer) As String
        Dim vStatus As String = Nothing
        Select Case vStatusId
            Case 1
                vStatus = "P"
            Case 2
                vStatus = "A"
            Case 5
                vStatus = "L"
            Case 3
                vStatus = "WO"
            Case 4
                vStatus = "H"
            Case Else
                vStatus = "A"
        End Select
        Return vStatus
    End Function

#End Region

End Class

' Reads and writes attendance hour totals (daily time records, per-register shift and variable
' hours, weekly employee totals, branch and contracted hours) by building an EXEC statement for a
' stored procedure out of quoted argument text and running it through objSql. Reader methods open
' a connection from objSql.OpenDatabaseConnection, copy each row into a DataTable shaped locally,
' and close the connection in Finally; write methods hand objSql.connString() to ExecuteNonQuery
' and return True or False. No method lets an exception escape: each calls ClearErrors first, then
' on failure sets vErrorFlag and vErrorLog and returns Nothing, False, 0 or an empty string, so
' callers must check the flag after every call. Option Strict Off allows the implicit Object,
' String and Integer conversions used by the scalar methods.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports TimeManager.Shifts

Partial Public Class FENROTODataHelper

#Region "GetEmpTR"

#Region "For Normal Process"

    ''' <summary>
    ''' Returns the time records for one employee, attendance register id and processing date, one
    ''' row per record the procedure yields, with InTime and OutTime kept to the second and AttDate
    ''' kept as a day.
    ''' </summary>
    Public Function GetTRByAIdEIdPDate(ByVal vAttRegId As Integer, ByVal vEmpId As Integer, ByVal vProcDate As Date) As DataTable
        Dim dtTRecord As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()
            ClearErrors()
            With dtTRecord
                ' Callers read these columns by the names given here, which differ from the
                ' procedure's field names (Employee_id becomes EmployeeId, Date becomes AttDate).
                .Columns.Add("EmployeeId").DataType = GetType(Integer)
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("AttDate").DataType = GetType(Date)
                .Columns.Add("InTime").DataType = GetType(Date)
                .Columns.Add("OutTime").DataType = GetType(Date)
            End With

            Dim sqlstr As String
            Dim reader As SqlDataReader

            ' The procedure receives the employee id first and the register id second, the reverse
            ' of this method's parameter order; the date is sent as yyyy-MM-dd text, so any time
            ' part of vProcDate is dropped.
            sqlstr = "EXEC spGetTRByAIdEIdPDate '" & vEmpId & "','" & vAttRegId & "','" & vProcDate.ToString("yyyy-MM-dd") & "'"
            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)

            While reader.Read
                ' Each date is formatted to text and then converted back by the Date-typed column,
                ' so Date loses its time while InTime and OutTime keep seconds; a NULL in any of
                ' the three date fields makes Convert.ToDateTime throw, and the whole call then
                ' returns Nothing instead of a partial table.
                dtTRecord.Rows.Add(reader("Employee_id"), reader("AttReg_Id"), reader("Branch_ID"), Convert.ToDateTime(reader("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(reader("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToDateTime(reader("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))
            End While
            reader.Close()
            ' Returning from inside Try still runs Finally, so the connection is closed after the
            ' table is filled; the DataTable holds copied values and does not depend on the
            ' connection.
            Return dtTRecord
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTRByAIdEIdPDate DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

#End Region

#Region "CheckAttIdBIdAvail"

    ''' <summary>
    ''' Looks up the stored total and break hours for one attendance register and branch; it takes
    ''' the same key pair that InsertAttTotalHours and UpdateAttTotalHours write, and returns an
    ''' empty table when the procedure yields no row, or Nothing on error.
    ''' </summary>
    Public Function CheckAttIdBIdAvail(ByVal vAttRegId As Integer, ByVal vBranchId As Integer) As DataTable
        Dim sqlConn As New SqlConnection
        Dim dtAttId As New DataTable
        Try
            ClearErrors()

            With dtAttId
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                ' The ActualHours column is filled from the procedure's TotalHours field.
                .Columns.Add("ActualHours").DataType = GetType(Double)
                .Columns.Add("BreakHours").DataType = GetType(Double)
            End With

            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spCheckAttIdBIdAvail '" & vAttRegId & "','" & vBranchId & "'"

            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read()
                dtAttId.Rows.Add(reader("AttReg_Id"), reader("Branch_Id"), reader("TotalHours"), reader("BreakHours"))
            End While
            reader.Close()
            objSql.CloseDatabaseConncetion(sqlConn)
            Return dtAttId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "CheckAttIdBIdAvail DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

    ''' <summary>
    ''' Writes a new total and break hour pair for a register and branch. Doubles are turned into
    ''' text by string concatenation under the current thread culture, so 7.5 is sent as '7.5' or
    ''' '7,5' depending on that culture.
    ''' </summary>
    Public Function InsertAttTotalHours(ByVal vAttRegId As Integer, ByVal vBranchId As Integer, ByVal vTotalHours As Double, ByVal vBreakHours As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spInsertAttTotalHours '" & vAttRegId & "','" & vBranchId & "','" & vTotalHours & "','" & vBreakHours & "'"

            ' Unlike the reader methods, this passes a connection string, so opening and closing
            ' the connection is left to objSql.ExecuteNonQuery.
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "InsertAttTotalHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the same arguments, in the same order and format, as InsertAttTotalHours, but calls
    ''' the update procedure for an existing register and branch.
    ''' </summary>
    Public Function UpdateAttTotalHours(ByVal vAttRegId As Integer, ByVal vBranchId As Integer, ByVal vTotalHours As Double, ByVal vBreakHours As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spUpdateAttTotalHours '" & vAttRegId & "','" & vBranchId & "','" & vTotalHours & "','" & vBreakHours & "'"

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateAttTotalHours :" & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Get DayOfWeek"

    ''' <summary>
    ''' Returns the FirstDayOfWeek setting; if the procedure yields several rows the last one wins,
    ''' and with no rows the result is an empty string, the same value returned on error, so only
    ''' vErrorFlag tells the two apart.
    ''' </summary>
    Public Function GetDayOfWeek() As String
        Dim sqlConn As New SqlConnection
        Dim vDOW As String = String.Empty
        Try
            ClearErrors()
            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spGetDayOfWeek"

            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                vDOW = reader("FirstDayOfWeek")
            End While
            reader.Close()
            Return vDOW
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetDayOfWeek DB" & ex.Message
            Return String.Empty
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

#Region "GetBranchcontactshour"
    ''' <summary>
    ''' Returns the branch's contracted hours as an Integer, with 0 for a NULL value, for no row and
    ''' for a failure.
    ''' </summary>
    Public Function GetBranchContractHour(ByVal vBranchId As Integer) As Integer
        Dim vNoOfHours As String = String.Empty
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spGetMaxContractHours '" & vBranchId & "'"

            ' IIf evaluates both of its branches before choosing one, and its Object result is
            ' stored as a String; a NULL value becomes an empty string, and a missing row
            ' (Nothing) is also treated as empty by the check below.
            vNoOfHours = IIf(IsDBNull(objSql.ExecuteScalar(objSql.connString, CommandType.Text, sqlstr)), "", objSql.ExecuteScalar(objSql.connString, CommandType.Text, sqlstr))
            ' In Visual Basic an empty string and Nothing both compare equal to "", so both cases
            ' return 0.
            If vNoOfHours = "" Then
                Return 0
            Else
                ' The String is converted implicitly to Integer with banker's rounding, so "40"
                ' returns 40 and "37.5" returns 38; non-numeric text throws and is caught,
                ' returning 0.
                Return vNoOfHours
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetBranchContractHour :" & ex.Message
            Return 0
        End Try
    End Function
#End Region

#Region "GetTotalHoursFromShift"

    ''' <summary>
    ''' Returns the shift-based hour figures for an employee over a date range, one row per record
    ''' from spGetShTotalHours, or Nothing on error.
    ''' </summary>
    Public Function GetShTotalHours(ByVal vFromDate As Date, ByVal vToDate As Date, ByVal EmpId As Integer) As DataTable
        Dim dtHours As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()
            With dtHours
                ' The column names ActulaHours and BreakHour are shared with the variable-hours
                ' tables below, so code reading those two columns can treat either kind of table
                ' the same way; every column here is typed Integer.
                .Columns.Add("ActulaHours").DataType = GetType(Integer)
                .Columns.Add("EarlyDeHours").DataType = GetType(Integer)
                .Columns.Add("LateDeHours").DataType = GetType(Integer)
                .Columns.Add("DeductedHour").DataType = GetType(Integer)
                .Columns.Add("BreakHour").DataType = GetType(Integer)
                .Columns.Add("IsDefault").DataType = GetType(Integer)
            End With
            Dim sqlstr As String
            Dim reader As SqlDataReader

            ' Both range ends are sent as yyyy-MM-dd text, so only the calendar days count; the
            ' employee id comes last.
            sqlstr = "EXEC spGetShTotalHours '" & vFromDate.ToString("yyyy-MM-dd") & "','" & vToDate.ToString("yyyy-MM-dd") & "','" & EmpId & "'"

            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                dtHours.Rows.Add(reader("ActualHours"), reader("Early_DeHours"), reader("Late_DeHours"), reader("DeductedHour"), reader("BreakHours"), reader("IsDefault"))
            End While
            reader.Close()
            Return dtHours
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShTotalHours :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try

    End Function

#End Region

#Region "GetTotalHoursFromVariable"

    ''' <summary>
    ''' Variable-hours counterpart of GetShTotalHours: same date range and employee arguments, but
    ''' only total and break hours are returned, with the procedure's TotalHours stored as
    ''' ActulaHours.
    ''' </summary>
    Public Function GetVariTotalHours(ByVal vFromDate As Date, ByVal vToDate As Date, ByVal EmpId As Integer) As DataTable
        Dim dtHours As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()
            With dtHours
                .Columns.Add("ActulaHours").DataType = GetType(Integer)
                .Columns.Add("BreakHour").DataType = GetType(Integer)
            End With
            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spGetVariTotalHours '" & vFromDate.ToString("yyyy-MM-dd") & "','" & vToDate.ToString("yyyy-MM-dd") & "','" & EmpId & "'"
            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                dtHours.Rows.Add(reader("TotalHours"), reader("BreakHours"))
            End While
            reader.Close()
            Return dtHours
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariTotalHours :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

#Region "EmpWeekTH"

#Region "CheckEmpWeekTH"

    ''' <summary>
    ''' Returns the weekly totals row(s) for an employee and a week end date; an empty table means
    ''' no weekly record was found, and Nothing means the call failed.
    ''' </summary>
    Public Function CheckEmpWeekTH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime) As DataTable
        Dim sqlConn As New SqlConnection
        Dim dtEmpWeekTH As New DataTable
        Try
            ClearErrors()
            With dtEmpWeekTH
                .Columns.Add("EmpId").DataType = GetType(Integer)
                .Columns.Add("EndDate").DataType = GetType(Date)
                .Columns.Add("TotalHours").DataType = GetType(Double)
                .Columns.Add("TotalEarnHours").DataType = GetType(Double)
                .Columns.Add("ConEarnHours").DataType = GetType(Double)
            End With

            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spCheckEmpWeekTH '" & vEmpId & "','" & vEndDate.ToString("yyyy-MM-dd") & "'"
            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                ' WeekEnd is reduced to a day before it is stored, and TotalHour and ConEarnHour
                ' are renamed to TotalHours and ConEarnHours.
                dtEmpWeekTH.Rows.Add(reader("Emp_Id"), Convert.ToDateTime(reader("WeekEnd")).ToString("yyyy-MM-dd"), reader("TotalHour"), reader("TotalEarnHours"), reader("ConEarnHour"))
            End While
            reader.Close()
            Return dtEmpWeekTH
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "CheckEmpWeekTH DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region


#Region "InsertEmpWeekTH"

    ''' <summary>
    ''' Creates the weekly record with only the total hours value; the earned hours have their own
    ''' insert below, keyed by the same employee and week end day.
    ''' </summary>
    Public Function InsertEmpWeekTH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalHours As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spInsertEmpWeekTH '" & vEmpId & "','" & vEndDate.ToString("yyyy-MM-dd") & "','" & vTotalHours & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "InsertEmpWeekTH DB:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes earned hours for the employee and week end day, with the Double rendered as text
    ''' under the current culture.
    ''' </summary>
    Public Function InsertEmpWeekEarnTH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalEarnHours As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spInsertEmpWeekEarnTH '" & vEmpId & "','" & vEndDate.ToString("yyyy-MM-dd") & "','" & vTotalEarnHours & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "InsertEmpWeekEarnTH DB:" & ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "UpdateEmpWeekTH"

    ''' <summary>
    ''' Each update method in this group changes one of the three weekly values CheckEmpWeekTH reads
    ''' (TotalHours, TotalEarnHours, ConEarnHours) for the employee and week end day.
    ''' </summary>
    Public Function UpdateEmpWeekTH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalHours As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spUpdateEmpWeekTH '" & vEmpId & "','" & vEndDate.ToString("yyyy-MM-dd") & "','" & vTotalHours & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateEmpWeekTH DB:" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates only the earned hours figure; the same key and the same date format are used as in
    ''' the other weekly methods.
    ''' </summary>
    Public Function UpdateEmpWeekEarnTH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalEarnHour As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spUpdateEmpWeekEarnTH '" & vEmpId & "','" & vEndDate.ToString("yyyy-MM-dd") & "','" & vTotalEarnHour & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateEmpWeekEarnTH DB:" & ex.Message
            Return False
        End Try
    End Function


#End Region


    ''' <summary>
    ''' Updates only the contracted earned hours figure that CheckEmpWeekTH returns as ConEarnHours.
    ''' </summary>
    Public Function UpdateEmpWeekConEarnTH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalConEarnHour As Double) As Boolean
        Try
            ClearErrors()
            Dim sqlstr As String

            sqlstr = "EXEC spUpdateEmpWeekConEarnTH '" & vEmpId & "','" & vEndDate.ToString("yyyy-MM-dd") & "','" & vTotalConEarnHour & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sqlstr)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateEmpWeekConEarnTH DB:" & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "GetVariTHAttRegID"

    ''' <summary>
    ''' Same table shape as GetVariTotalHours, but keyed by a single attendance register id instead
    ''' of an employee and a date range.
    ''' </summary>
    Public Function GetVariTHAttRegID(ByVal vAttRegID As Integer) As DataTable
        Dim dtHours As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()
            With dtHours
                .Columns.Add("ActulaHours").DataType = GetType(Integer)
                .Columns.Add("BreakHour").DataType = GetType(Integer)
            End With
            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spGetVariTHAttRegID '" & vAttRegID & "'"
            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                dtHours.Rows.Add(reader("TotalHours"), reader("BreakHours"))
            End While
            reader.Close()
            Return dtHours
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariTHAttRegID :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

#Region "GetShiftTHAttRegID"

    ''' <summary>
    ''' Same table shape and field mapping as GetShTotalHours, but keyed by a single attendance
    ''' register id.
    ''' </summary>
    Public Function GetShiftTHAttRegID(ByVal vAttRegID As Integer) As DataTable
        Dim dtHours As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()
            With dtHours
                .Columns.Add("ActulaHours").DataType = GetType(Integer)
                .Columns.Add("EarlyDeHours").DataType = GetType(Integer)
                .Columns.Add("LateDeHours").DataType = GetType(Integer)
                .Columns.Add("DeductedHour").DataType = GetType(Integer)
                .Columns.Add("BreakHour").DataType = GetType(Integer)
                .Columns.Add("IsDefault").DataType = GetType(Integer)
            End With
            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spGetShiftTHAttRegID '" & vAttRegID & "'"

            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                dtHours.Rows.Add(reader("ActualHours"), reader("Early_DeHours"), reader("Late_DeHours"), reader("DeductedHour"), reader("BreakHours"), reader("IsDefault"))
            End While
            reader.Close()
            Return dtHours
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShiftTHAttRegID db:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try

    End Function

#End Region

#Region "Added for Aux Emp"

#Region "Get Unique Branch ID based on time stamp"


    ''' <summary>
    ''' Returns each distinct branch id the employee has records for on the calendar day of
    ''' LastProcessTimeStamp, in the order first seen.
    ''' </summary>
    Public Function GetUniqueBrIDTS(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As DateTime) As DataTable
        Dim dtUBrID As New DataTable
        Dim sqlConn As SqlConnection = Nothing
        Try
            ClearErrors()
            With dtUBrID
                .Columns.Add("BranchId").DataType = GetType(Integer)
            End With
            ' The upper bound is the same timestamp, so the range covers only one day: a timestamp
            ' at 14:30 is sent as that day 00:00:00 to 23:59:59.
            Dim VTimeStampMax As DateTime = LastProcessTimeStamp
            Dim sqlstr As String
            Dim reader As SqlDataReader
            ' The employee id is sent unquoted as a number, while both timestamps are sent as
            ' quoted text.
            sqlstr = "EXEC  spGetUniqueBrIdTS " & EmpID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd 00:00:00") & "', '" & _
                      VTimeStampMax.ToString("yyyy-MM-dd 23:59:59") & "';"
            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read

                'If existing record ignore
                Dim dMRow() As System.Data.DataRow = dtUBrID.Select("BranchId='" & reader("Branch_Id") & "'")
                ' Select filters the rows already added by branch id, so a branch is added only
                ' the first time it appears; for reader rows with branch ids 3, 5, 3 the table
                ' ends with 3 and 5.
                If dMRow.Length = 0 Then

                    'Add New 
                    dtUBrID.Rows.Add(reader("Branch_Id"))
                End If

            End While
            reader.Close()
            Return dtUBrID
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetUniqueBrIDTS DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

#Region "GetEmpAuxBranchDetails"

    ''' <summary>
    ''' Returns every branch assignment period stored for the employee, as employee, branch, from
    ''' and to days, or Nothing on error.
    ''' </summary>
    Public Function GetEmpAuxBranchDetails(ByVal vEmpId As Integer) As DataTable
        Dim dtEmpABTh As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()
            With dtEmpABTh
                .Columns.Add("EmpId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("FromDate").DataType = GetType(Date)
                .Columns.Add("ToDate").DataType = GetType(Date)
            End With

            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spGetEmpMultiBranchAllDetails '" & vEmpId & "'"
            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)
            While reader.Read
                ' FromDate and ToDate are reduced to whole days; a NULL in either makes
                ' Convert.ToDateTime throw, so the whole call returns Nothing.
                dtEmpABTh.Rows.Add(reader("Emp_Id"), reader("Branch_Id"), Convert.ToDateTime(reader("FromDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(reader("ToDate")).ToString("yyyy-MM-dd"))
            End While
            reader.Close()
            Return dtEmpABTh
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpAuxBranchDetails DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

#Region "GetContractedHoursByType"

    ''' <summary>
    ''' Returns the employee's contracted hours by type as an Integer, with 0 for a NULL value or no
    ''' row.
    ''' </summary>
    Public Function GetContractedHoursByType(ByVal vEmpId As Integer) As Integer
        Dim vNoOfHours As Integer = 0
        Try
            ClearErrors()

            Dim sqlstr As String

            sqlstr = "EXEC spGetContractedHoursByType '" & vEmpId & "'"
            ' IIf returns Object, and the value is converted implicitly to Integer, so a
            ' fractional value is rounded to the nearest even number: 37.5 gives 38 and 36.5 gives
            ' 36.
            vNoOfHours = IIf(IsDBNull(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, sqlstr)), 0, objSql.ExecuteScalar(objSql.connString(), CommandType.Text, sqlstr))
            If vNoOfHours = 0 Then
                Return 0
            Else
                Return vNoOfHours
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetContractedHoursByType DB: " & ex.Message
            ' Nothing converts to 0 for an Integer return, so a failure also returns 0 and only
            ' vErrorFlag separates it from zero contracted hours.
            Return Nothing
        End Try
    End Function

#End Region


#End Region

#Region "Added For JOC"

    ''' <summary>
    ''' Returns the contracted hour rows the procedure finds for an employee and processing day,
    ''' each with its FromDate and ToDate as whole days.
    ''' </summary>
    Public Function GetConHourByEmpIdPDate(ByVal vEmpId As Integer, ByVal vPDate As Date) As DataTable
        Dim dtConHour As New DataTable
        Dim sqlConn As New SqlConnection
        Try
            ClearErrors()

            With dtConHour
                .Columns.Add("ConHour").DataType = GetType(Double)
                .Columns.Add("FromDate").DataType = GetType(Date)
                .Columns.Add("ToDate").DataType = GetType(Date)
            End With

            Dim sqlstr As String
            Dim reader As SqlDataReader

            sqlstr = "EXEC spGetConHourByEmpIdPDate '" & vEmpId & "','" & vPDate.ToString("yyyy-MM-dd") & "'"

            sqlConn = objSql.OpenDatabaseConnection()
            reader = objSql.ExecuteReader(sqlConn, CommandType.Text, sqlstr)

            While reader.Read()
                ' Hours is converted explicitly to Double, so fractional contracted hours such as
                ' 37.5 are kept here, while the Integer-returning contract hour methods above
                ' round them.
                dtConHour.Rows.Add(Convert.ToDouble(reader("Hours")), Convert.ToDateTime(reader("FromDate")).ToString("yyyy-MM-dd"), Convert.ToDateTime(reader("ToDate")).ToString("yyyy-MM-dd"))
            End While
            reader.Close()
            Return dtConHour
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetConHourByEmpIdPDate :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(sqlConn)
        End Try
    End Function

#End Region

End Class

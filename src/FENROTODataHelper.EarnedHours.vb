' Reads and writes employee earned-hour records, shift and break attendance rows, deduction rules
' and break rules by running stored procedures through the shared objSql helper. Read methods open
' a connection with objSql.OpenDatabaseConnection, copy each reader row into a DataTable whose
' column types are declared first, close the reader, and release the connection in Finally. Write
' methods pass objSql.connString() to ExecuteNonQuery or ExecuteScalar and return a Boolean or the
' scalar. Every method calls ClearErrors first. On any exception it sets vErrorFlag and vErrorLog
' and returns Nothing, False, 0 or a sentinel instead of throwing, so callers must check those
' fields.
Imports System.Data.SqlClient
Imports Core.DataBaseUtils

Partial Public Class FENROTODataHelper

#Region "Fields"
#End Region

    ''' <summary>
    ''' Returns the earned-hour rows for one employee on one day, mapping Emp_Id and ConEarnHours
    ''' into EmpId and EmpConEH. Its keys match InsertEarnHourEIdADate and UpdateEarnHourEIdADate,
    ''' so an empty result versus existing rows can decide which writer to call.
    ''' </summary>
    Public Function CheckEarnHourByEIdADate(vEmpId As Integer, vAttRegDate As DateTime) As DataTable
        ' The placeholder connection means Finally always has an object to hand to
        ' CloseDatabaseConncetion, even if OpenDatabaseConnection throws before the real
        ' connection is assigned.
        Dim ObjConneciton As New SqlConnection
        Dim ResultTable As DataTable = New DataTable

        Try
            ClearErrors()
            With ResultTable
                ' Typed columns make DataTable convert each added value. A value that cannot be
                ' converted throws inside Try, and the whole call returns Nothing.
                .Columns.Add("EmpId").DataType = GetType(Integer)
                .Columns.Add("AttDate").DataType = GetType(DateTime)
                .Columns.Add("EarnedHour").DataType = GetType(Double)
                .Columns.Add("EmpConEH").DataType = GetType(Double)
            End With

            Dim vSql As String
            ' EXEC in text mode binds arguments by position in this string, not by the order of
            ' the SqlParameter array. The first placeholder here is always the procedure's first
            ' argument.
            vSql = "EXEC spCheckEarnHourByEIdADate @EmpId, @AttDate"
            ' The date goes to the server as a yyyy-MM-dd string, so its time of day is dropped. A
            ' value at 17:45 and one at 08:00 on the same day select the same rows.
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@AttDate", vAttRegDate.ToString("yyyy-MM-dd"))}
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)

            While (oReader.Read())
                ' Reader columns are read by name, so a procedure result missing any of these four
                ' names throws and the method returns Nothing. A DBNull value is stored as DBNull
                ' in the typed column.
                ResultTable.Rows.Add(oReader("Emp_Id"), oReader("AttDate"), oReader("EarnedHour"), oReader("ConEarnHours"))
            End While
            oReader.Close()
            ' A successful call with no matching rows returns an empty table with the four
            ' columns. Nothing is returned only from the catch, so callers can tell "no record"
            ' from "failed".
            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            ' The log prefix differs from the method name. Search logs by this exact text.
            vErrorLog = "CheckEarnHourByEIdAId :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Sets the earned hours for one employee and date through spUpdateEHByEIdADate. Returns True
    ''' once ExecuteNonQuery completes without throwing, whatever the number of rows it affected.
    ''' </summary>
    Public Function UpdateEHByEIdADate(vEmpId As Integer, vProcDate As DateTime, vEarnHour As Double) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spUpdateEHByEIdADate @EmpId, @ProcDate, @EarnHour"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@ProcDate", vProcDate.ToString("yyyy-MM-dd")), New SqlParameter("@EarnHour", vEarnHour)}

            ' Write calls pass the connection string rather than an opened connection, so no
            ' reader stays open and there is nothing to close here.
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateEarnHourByEIdADate :" & ex.Message
            Return False
        End Try
    End Function

    Public Function UpdateConEHByEIDADate(vEmpId As Integer, vProcDate As DateTime, vConEH As Double) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spUpdateConEHEIdADate @EmpId, @ProcDate, @ConEH"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@ProcDate", vProcDate.ToString("yyyy-MM-dd")), New SqlParameter("@ConEH", vConEH)}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateConEHByEIDADate :" & ex.Message
            Return False
        End Try
    End Function

    Public Function GetLastCalcuTS(vEmpId As Integer, vAttDate As DateTime) As DateTime
        Dim ObjConneciton As New SqlConnection
        ' This sentinel is the result for "no timestamp". Compare against it rather than against
        ' Nothing, because a DateTime return can never be Nothing.
        Dim vLastCalCuTS As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
        Dim oReader As SqlDataReader
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spGetLastCalcuTS @EmpId, @AttDate"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd"))}
            ObjConneciton = objSql.OpenDatabaseConnection

            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)


            If oReader.HasRows Then
                While (oReader.Read())
                    ' If several rows come back, the last one wins. The value is round-tripped
                    ' through a yyyy-MM-dd HH:mm:ss string, so fractional seconds are lost;
                    ' 10:15:30.750 comes back as 10:15:30.
                    vLastCalCuTS = Convert.ToDateTime(oReader("CalculateUpTo")).ToString("yyyy-MM-dd HH:mm:ss")
                End While
            Else
                vLastCalCuTS = New DateTime(1900, 1, 1, 0, 0, 0)
            End If
            oReader.Close()
            Return vLastCalCuTS
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetLastCalcuTS DB " & "" & ex.Message
            ' On failure this returns whatever was assigned so far: the sentinel, or the last row
            ' read before the exception.
            Return vLastCalCuTS
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Fetches shift transaction rows for an employee, attendance register and processing date,
    ''' limited by vLastETS. Pass the timestamp from GetLastCalcuTS to read only what the procedure
    ''' treats as newer than the last calculation.
    ''' </summary>
    Public Function GetShTRByAttIdEmpId(vAttRegId As Integer, vEmpId As Integer, vProcDate As DateTime, vLastETS As DateTime) As DataTable
        Dim ResultTable As New DataTable
        Dim ObjConneciton As New SqlConnection
        Try
            ClearErrors()
            With ResultTable
                .Columns.Add("ShTrId").DataType = GetType(Integer)
                .Columns.Add("EmployeeId").DataType = GetType(Integer)
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("ShiftId").DataType = GetType(Integer)
                .Columns.Add("AttDate").DataType = GetType(DateTime)
                .Columns.Add("InTime").DataType = GetType(DateTime)
                .Columns.Add("OutTime").DataType = GetType(DateTime)
            End With

            Dim vSql As String
            ' The method signature takes the register id first, but the EXEC text sends @EmpId
            ' first. Keep this string and any procedure change aligned by position.
            vSql = "EXEC spGetShTRByAttIdEmpId @EmpId, @AttRegId, @ProcDate, @LastETS"
            ' @LastETS keeps whole seconds only, matching the precision that GetLastCalcuTS
            ' returns, so a stored timestamp passed back unchanged compares at the same
            ' resolution.
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@AttRegId", vAttRegId), New SqlParameter("@ProcDate", vProcDate.ToString("yyyy-MM-dd")), New SqlParameter("@LastETS", vLastETS.ToString("yyyy-MM-dd HH:mm:ss"))}
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)

            While (oReader.Read())
                ' Each date value is formatted to a string and then converted back by the DateTime
                ' column. AttDate ends up at midnight, and InTime and OutTime lose fractional
                ' seconds. A DBNull in Date, InTime or OutTime makes Convert.ToDateTime throw, so
                ' one open row without an OutTime turns the whole result into Nothing.
                ResultTable.Rows.Add(oReader("Id"), oReader("EmployeeId"), oReader("AttRegId"), oReader("Branch_ID"),
                                     oReader("ShiftId"), Convert.ToDateTime(oReader("Date")).ToString("yyyy-MM-dd"),
                                   Convert.ToDateTime(oReader("InTime")).ToString("yyyy-MM-dd HH:mm:ss"),
                                   Convert.ToDateTime(oReader("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))
            End While
            oReader.Close()

            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShTRByAttIdEmpId DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    Public Function GetShTRByAIDEIdPDate(vAttRegId As Integer, vEmpId As Integer, vProcDate As DateTime) As DataTable
        Dim ResultTable As New DataTable
        Dim ObjConneciton As New SqlConnection
        Try
            ClearErrors()
            With ResultTable
                .Columns.Add("ShTrId").DataType = GetType(Integer)
                .Columns.Add("EmployeeId").DataType = GetType(Integer)
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("ShiftId").DataType = GetType(Integer)
                .Columns.Add("AttDate").DataType = GetType(DateTime)
                .Columns.Add("InTime").DataType = GetType(DateTime)
                .Columns.Add("OutTime").DataType = GetType(DateTime)
            End With

            Dim vSql As String
            vSql = "EXEC spGetShTRByAIDEIdPDate @EmpId, @AttRegId, @ProcDate"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@AttRegId", vAttRegId), New SqlParameter("@ProcDate", vProcDate.ToString("yyyy-MM-dd"))}
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)

            While (oReader.Read())
                ResultTable.Rows.Add(oReader("Id"), oReader("EmployeeId"), oReader("AttRegId"), oReader("Branch_ID"),
                                     oReader("ShiftId"), Convert.ToDateTime(oReader("Date")).ToString("yyyy-MM-dd"),
                                     Convert.ToDateTime(oReader("InTime")).ToString("yyyy-MM-dd HH:mm:ss"),
                                     Convert.ToDateTime(oReader("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))
            End While
            oReader.Close()

            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShTRByAIDEIdPDate DB: " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Lists the break out and break in times recorded under one shift transaction id, usually a
    ''' ShTrId taken from the shift transaction tables above.
    ''' </summary>
    Public Function GetBrTRByShTr(vShTrId As Integer) As DataTable
        Dim ResultTable As DataTable = New DataTable
        Dim ObjConneciton As New SqlConnection
        Try
            ClearErrors()

            With ResultTable
                .Columns.Add("BreakId").DataType = GetType(Integer)
                .Columns.Add("BOutTime").DataType = GetType(DateTime)
                .Columns.Add("BInTime").DataType = GetType(DateTime)
            End With

            Dim vSql As String
            vSql = "EXEC spGetBrTRByShTr @ShTrId"
            Dim vParams As SqlParameter() = {New SqlParameter("@ShTrId", vShTrId)}
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)

            While (oReader.Read())
                ' Break times are truncated to whole minutes before storage. A break out at
                ' 12:30:45 becomes 12:30:00, so durations computed from this table are
                ' minute-grained. A DBNull time throws, and the method returns Nothing.
                ResultTable.Rows.Add(oReader("Break_id"), Convert.ToDateTime(oReader("BreakOut")).ToString("yyyy/MM/dd HH:mm"), Convert.ToDateTime(oReader("BreakIn")).ToString("yyyy/MM/dd HH:mm"))
            End While
            oReader.Close()
            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetBreakTimeRecord db:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Creates the earned-hour record for an employee and date with a status code and the
    ''' calculated-up-to timestamp. Use UpdateEarnHourEIdADate instead when CheckEarnHourByEIdADate
    ''' already returns a row.
    ''' </summary>
    Public Function InsertEarnHourEIdADate(ByVal EmpId As Integer, vAttDate As DateTime, vEarnHour As Double, vStatusCode As Integer, vLastCalcTS As DateTime) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spInsertEarnHourEIdADate @EmpId, @AttDate, @EarnHour, @StatusCode, @LastCalcTS"
            ' The timestamp is sent at second precision in the same format GetLastCalcuTS reads
            ' back. A later call therefore starts exactly where this one recorded.
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", EmpId), New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd")), New SqlParameter("@EarnHour", vEarnHour), New SqlParameter("@StatusCode", vStatusCode), New SqlParameter("@LastCalcTS", vLastCalcTS.ToString("yyyy-MM-dd HH:mm:ss"))}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "InsertEarnHourEIdADate :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the same arguments, in the same positional order, as InsertEarnHourEIdADate, but runs
    ''' the update procedure on an existing record.
    ''' </summary>
    Public Function UpdateEarnHourEIdADate(ByVal EmpId As Integer, vAttDate As DateTime, vEarnHour As Double, vStatusCode As Integer, vLastCalcTS As DateTime) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spUpdateEarnHourEIdADate @EmpId, @AttDate, @EarnHour, @StatusCode, @LastCalcTS"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", EmpId), New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd")), New SqlParameter("@EarnHour", vEarnHour), New SqlParameter("@StatusCode", vStatusCode), New SqlParameter("@LastCalcTS", vLastCalcTS.ToString("yyyy-MM-dd HH:mm:ss"))}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateEarnHourEIdADate :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the ConEH figure for an employee and date. It shares its log prefix with
    ''' UpdateEarnHourEIdADate, so the log text alone does not show which of the two failed.
    ''' </summary>
    Public Function UpdateConEHEIdADate(ByVal EmpId As Integer, vAttDate As DateTime, vConEH As Double) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spUpdateConEHEIdADate @EmpId, @AttDate, @ConEH"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", EmpId), New SqlParameter("@AttDate", vAttDate.ToString("yyyy-MM-dd")), New SqlParameter("@ConEH", vConEH)}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateEarnHourEIdADate :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the deduction rule id attached to a shift. The id can be passed to
    ''' GetShiftDeductionRule, and 0 covers both "no id" and failure; only vErrorFlag separates
    ''' them.
    ''' </summary>
    Public Function GetShDeductionRuleId(vShiftId As Integer) As Integer
        Dim vDeductionId As Integer = 0
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spGetShDeductionId @ShiftId"
            Dim vParams As SqlParameter() = {New SqlParameter("@ShiftId", vShiftId)}

            ' The scalar Object is converted implicitly to Integer. A Nothing result becomes 0,
            ' and a value that cannot convert to Integer throws into the catch, which also returns
            ' 0.
            vDeductionId = objSql.ExecuteScalar(objSql.connString(), CommandType.Text, vSql, vParams)
            Return vDeductionId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShDeductionRuleId DB:" & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Loads the deduction rule rows returned by spGetDefaultDeRule. Each row is a band from UpFrom
    ''' to UpTo with a rule type and deduction minutes, in the same shape as GetShiftDeductionRule.
    ''' </summary>
    Public Function GetDefaultDeRule() As DataTable
        Dim ResultTable As DataTable = New DataTable
        Dim ObjConneciton As New SqlConnection
        Try
            ClearErrors()

            With ResultTable
                .Columns.Add("DeductionId").DataType = GetType(Integer)
                .Columns.Add("UpFrom").DataType = GetType(Integer)
                .Columns.Add("UpTo").DataType = GetType(Integer)
                ' With no DataType set, this column defaults to String, so Rule_Type values are
                ' stored as text whatever type the procedure returns.
                .Columns.Add("RuleType")
                .Columns.Add("DeductionMins").DataType = GetType(Integer)
            End With

            Dim vSql As String
            vSql = "EXEC spGetDefaultDeRule"
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, Nothing)

            While (oReader.Read())
                ResultTable.Rows.Add(oReader("Deduction_Id"), oReader("UpFrom"), oReader("UpTo"), oReader("Rule_Type"), oReader("Deduction_In_Min"))
            End While
            oReader.Close()
            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetDefaultDeRule DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Loads the deduction bands for one rule id, typically the value from GetShDeductionRuleId.
    ''' The columns match GetDefaultDeRule, so callers can switch between the two tables without
    ''' remapping.
    ''' </summary>
    Public Function GetShiftDeductionRule(vDeductionId As Integer) As DataTable
        Dim ResultTable As DataTable = New DataTable
        Dim ObjConneciton As New SqlConnection
        Try
            ClearErrors()

            With ResultTable
                .Columns.Add("DeductionId").DataType = GetType(Integer)
                .Columns.Add("UpFrom").DataType = GetType(Integer)
                .Columns.Add("UpTo").DataType = GetType(Integer)
                .Columns.Add("RuleType")
                .Columns.Add("DeductionMins").DataType = GetType(Integer)
            End With

            Dim vSql As String
            vSql = "EXEC spGetShiftDeductionRule @DeductionId"
            Dim vParams As SqlParameter() = {New SqlParameter("@DeductionId", vDeductionId)}
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)

            While (oReader.Read())
                ResultTable.Rows.Add(oReader("Deduction_Id"), oReader("UpFrom"), oReader("UpTo"), oReader("Rule_Type"), oReader("Deduction_In_Min"))
            End While
            oReader.Close()
            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShiftDeductionRule DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Loads every break rule, each one a range of hours worked from FromEmpHour to ToEmpHour with
    ''' paid and unpaid amounts.
    ''' </summary>
    Public Function PopulateBreakRules() As DataTable
        Dim ObjConneciton As New SqlConnection
        Dim ResultTable As DataTable = New DataTable
        Try
            ClearErrors()
            With ResultTable
                ' BreakId has no DataType and is therefore a String column. Compare it as text,
                ' not as an Integer.
                .Columns.Add("BreakId")
                .Columns.Add("FromEmpHour").DataType = GetType(Integer)
                .Columns.Add("ToEmpHour").DataType = GetType(Integer)
                .Columns.Add("Paid").DataType = GetType(Integer)
                .Columns.Add("UnPaid").DataType = GetType(Integer)
            End With

            Dim vSql As String
            vSql = "EXEC spGetBreakRules"
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, Nothing)

            While (oReader.Read())
                ' CInt rounds any fractional value to the nearest integer, with halves going to
                ' the even number: 2.5 becomes 2 and 3.5 becomes 4. A DBNull in these four columns
                ' throws, and the method returns Nothing.
                ResultTable.Rows.Add(oReader("id"), CInt(oReader("FromEmpHourWork")), CInt(oReader("ToEmpHourWork")), CInt(oReader("Paid")), CInt(oReader("UnPaid")))
            End While
            oReader.Close()
            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "db_PopulateBreakRules" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored hour totals for an attendance register and branch. Its keys match
    ''' InsertShAttToalHours and UpdateShAttTotalHours, so an empty table versus existing rows can
    ''' select the writer.
    ''' </summary>
    Public Function CheckShAttBIdAvail(vAttRegId As Integer, vBranchId As Integer) As DataTable
        Dim ObjConneciton As New SqlConnection
        Dim ResultTable As DataTable = New DataTable
        Try
            ClearErrors()
            With ResultTable
                .Columns.Add("AttRegId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
                .Columns.Add("ActualHours").DataType = GetType(Double)
                .Columns.Add("EarlyDeHours").DataType = GetType(Double)
                .Columns.Add("LateDeHours").DataType = GetType(Double)
                .Columns.Add("DeductedHour").DataType = GetType(Double)
                .Columns.Add("BreakHours").DataType = GetType(Double)
            End With

            Dim vSql As String
            vSql = "EXEC spCheckShAttBIdAvail @AttRegId, @BranchId"
            Dim vParams As SqlParameter() = {New SqlParameter("@AttRegId", vAttRegId), New SqlParameter("@BranchId", vBranchId)}
            ObjConneciton = objSql.OpenDatabaseConnection

            Dim oReader As SqlDataReader
            oReader = objSql.ExecuteReader(ObjConneciton, CommandType.Text, vSql, vParams)

            While (oReader.Read())
                ResultTable.Rows.Add(oReader("AttReg_Id"), oReader("Branch_Id"), oReader("ActualHours"), oReader("Early_DeHours"), oReader("Late_DeHours"), oReader("DeductedHour"), oReader("BreakHours"))
            End While
            oReader.Close()
            objSql.CloseDatabaseConncetion(ObjConneciton)
            Return ResultTable
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "CheckShAttBIdAvail DB:" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(ObjConneciton)
        End Try
    End Function

    ''' <summary>
    ''' Creates the total-hours row for an attendance register and branch, including the deduction
    ''' and break figures and the IsDefault integer flag.
    ''' </summary>
    Public Function InsertShAttToalHours(vAttRegId As Integer, vBranchId As Integer, vTotalHours As Double, vLateDeMin As Double, vEarlyDeMin As Double, vDeductedHour As Double, vBreakHour As Double, IsDefault As Integer) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spInsertShAttToalHours @AttRegId, @BranchId, @TotalHours, @LateDeMin, @EarlyDeMin, @DeductedHour, @BreakHour, @IsDefault"
            ' Arguments reach the procedure in the EXEC order: late before early. Swapping
            ' vLateDeMin and vEarlyDeMin at the call site silently swaps the stored columns.
            Dim vParams As SqlParameter() = {New SqlParameter("@AttRegId", vAttRegId), New SqlParameter("@BranchId", vBranchId), New SqlParameter("@TotalHours", vTotalHours), New SqlParameter("@LateDeMin", vLateDeMin), New SqlParameter("@EarlyDeMin", vEarlyDeMin), New SqlParameter("@DeductedHour", vDeductedHour), New SqlParameter("@BreakHour", vBreakHour), New SqlParameter("@IsDefault", IsDefault)}
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "InsertShAttToalHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors InsertShAttToalHours with identical arguments and order, but updates the existing
    ''' row for the register and branch.
    ''' </summary>
    Public Function UpdateShAttTotalHours(vAttRegId As Integer, vBranchId As Integer, vTotalHours As Double, vLateDeMin As Double, vEarlyDeMin As Double, vDeductedHour As Double, vBreakHour As Double, IsDefault As Integer) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spUpdateShAttTotalHours @AttRegId, @BranchId, @TotalHours, @LateDeMin, @EarlyDeMin, @DeductedHour, @BreakHour, @IsDefault"
            Dim vParams As SqlParameter() = {New SqlParameter("@AttRegId", vAttRegId), New SqlParameter("@BranchId", vBranchId), New SqlParameter("@TotalHours", vTotalHours), New SqlParameter("@LateDeMin", vLateDeMin), New SqlParameter("@EarlyDeMin", vEarlyDeMin), New SqlParameter("@DeductedHour", vDeductedHour), New SqlParameter("@BreakHour", vBreakHour), New SqlParameter("@IsDefault", IsDefault)}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateShAttTotalHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records allocated and spent hours for an employee through spStoreEmployeeEarnLeave. On
    ''' failure vErrorLog holds only the exception message, with no method prefix.
    ''' </summary>
    Public Function StoreEmployeeEarnLeave(vEmpId As Integer, vAllocateHours As Double, vSpentHours As Double) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spStoreEmployeeEarnLeave @EmpId, @AllocateHours, @SpentHours"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@AllocateHours", vAllocateHours), New SqlParameter("@SpentHours", vSpentHours)}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores actual earned hours, spent hours and the ConEH value for an employee. It takes no
    ''' date, unlike the per-day earned-hour writers above.
    ''' </summary>
    Public Function InsertConEarnHour(vEmpId As Integer, ActualEH As Double, vSpentHours As Double, vConEH As Double) As Boolean
        Try
            ClearErrors()

            Dim vSql As String
            vSql = "EXEC spInsertConEarnHour @EmpId, @ActualEH, @SpentHours, @ConEH"
            Dim vParams As SqlParameter() = {New SqlParameter("@EmpId", vEmpId), New SqlParameter("@ActualEH", ActualEH), New SqlParameter("@SpentHours", vSpentHours), New SqlParameter("@ConEH", vConEH)}

            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, vSql, vParams)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "InsertConEarnHour DB:" & ex.Message
            Return False
        End Try
    End Function

End Class

' Wraps a set of stored procedures behind one calling pattern: each method calls ClearErrors,
' builds an EXEC statement as text with its arguments quoted and dates formatted as strings, and
' runs it through objSql. Results are summed, returned as a scalar, or copied row by row into a
' DataTable whose columns are built in the method. No exception leaves these methods: the Catch
' sets vErrorFlag and vErrorLog and returns 0, False, Nothing or a partial value, so a caller must
' read vErrorFlag after each call. Reader-based methods open their own connection and close it in
' Finally, while the non-query and scalar methods hand objSql the connString instead. The queue
' methods share one table: StoreShiftAnalysisQueue writes a branch, range and status,
' GetShiftAnalysisQueueId looks an id up by those same four values, and UpdateShiftAnalysisQueue
' changes a row by that id.
Imports System.Data.SqlClient

Partial Public Class FENROTODataHelper

	''' <summary>
	''' Sums EarnedHour over every row the procedure returns for the employee and range, with DBNull
	''' counted as 0; for example, rows of 7.5, DBNull and 8 give 15.5.
	''' </summary>
	Public Function GetEmpTotalEHDateWise(ByVal vStartDate As Date, ByVal vEndDate As Date, ByVal vEmpId As Integer) As Double
		Dim EmpTotalEH As Double = 0
		Dim con As New SqlConnection
		Try
			ClearErrors()
			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			' Both dates are sent as yyyy-MM-dd, so any time of day in the arguments is dropped
			' before the procedure sees them.
			vSqlQry = "EXEC spGetEmpTotalEHDateWise '" & vEmpId & "','" & vStartDate.ToString("yyyy-MM-dd") & "','" & vEndDate.ToString("yyyy-MM-dd") & "'"
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				EmpTotalEH += IIf(IsDBNull(sdr("EarnedHour")) = True, 0, sdr("EarnedHour"))
			End While
			sdr.Close()
			Return EmpTotalEH
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetEmpTotalEHDateWise DB: " & ex.Message
			' On failure this returns whatever had been summed before the exception, not 0, so
			' only vErrorFlag tells a partial total from a full one.
			Return EmpTotalEH
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	''' <summary>
	''' The employee id comes first here, unlike GetEmpTotalEHDateWise where it comes last; callers
	''' must match each order.
	''' </summary>
	Public Function GetEmpTotalDailyConEH(ByVal vEmpId As Integer, ByVal vStartDate As Date, ByVal vEndDate As Date) As Double
		Dim EmpTotalEH As Double = 0
		Dim con As New SqlConnection
		Try
			ClearErrors()
			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			vSqlQry = "EXEC spGetEmpTotalDailyConEH '" & vEmpId & "','" & vStartDate.ToString("yyyy-MM-dd") & "','" & vEndDate.ToString("yyyy-MM-dd") & "'"
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			' Sentinel date assigned from text, so the first row always differs from it and is
			' counted.
			Dim vPrevAttDate As DateTime = "1900-01-01"
			' Only the first row of each run of equal AttDate values is added, because a duplicate
			' is caught only by comparing it with the row just before it; rows Mon 2.1234, Mon
			' 2.1234, Tue 1.5 give 2.123 + 1.5 = 3.623, but a Mon row coming after Tue would be
			' added again.
			While sdr.Read()
				If vPrevAttDate.Date <> Convert.ToDateTime(sdr("AttDate")).Date Then
					' Each day's value is rounded to 3 places before it is added, so the total is
					' a sum of rounded values.
					EmpTotalEH += Math.Round(IIf(IsDBNull(sdr("ConEarnHours")) = True, 0, sdr("ConEarnHours")), 3)
					vPrevAttDate = Convert.ToDateTime(sdr("AttDate")).Date
				End If
			End While
			sdr.Close()
			Return EmpTotalEH
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetEmpTotalDailyConEH DB:" & ex.Message
			Return EmpTotalEH
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	''' <summary>
	''' Writes one row of values through the procedure; True means only that no exception was
	''' raised, not that a row was inserted.
	''' </summary>
	Public Function InsertEmpConEH(ByVal vEmpId As Integer, ByVal vAttDate As Date, ByVal EarnedHour As Double, ByVal StatusCode As Integer, ByVal CalculateUpTo As Date, ByVal ConEarnHours As Double) As Boolean
		Try
			ClearErrors()
			Dim vSqlQry As String
			vSqlQry = "EXEC spInsertEmpConEH '" & vEmpId & "','" & vAttDate.ToString("yyyy-MM-dd") & "','" & EarnedHour & "','" & StatusCode & "','" & CalculateUpTo.ToString("yyyy-MM-dd") & "','" & ConEarnHours & "'"
			' No connection is opened here, so unlike the reader methods this has no Finally
			' block.
			objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return True
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "InsertEmpConEH DB:" & ex.Message
			Return False
		End Try
	End Function
	''' <summary>
	''' Weekly counterpart of InsertEmpConEH, keyed by employee and the WeekEnd date sent as
	''' yyyy-MM-dd.
	''' </summary>
	Public Function InsertEmpWeekConEH(ByVal EmpId As Integer, ByVal WeekEnd As Date, ByVal TotalHour As Double, ByVal TotalEarnHours As Double, ByVal ConEarnHour As Double) As Boolean
		Try
			ClearErrors()
			Dim vSqlQry As String
			vSqlQry = "EXEC spInsertEmpWeekConEH '" & EmpId & "','" & WeekEnd.ToString("yyyy-MM-dd") & "','" & TotalHour & "','" & TotalEarnHours & "','" & ConEarnHour & "'"
			objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return True
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "InsertEmpWeekConEH DB: " & ex.Message
			Return False
		End Try
	End Function

	Public Function GetConHoursById(ByVal vConId As Integer) As Integer
		Try
			ClearErrors()
			Dim vSqlQry As String
			vSqlQry = "EXEC spGetConHoursById '" & vConId & "'"
			' ExecuteScalar's result is converted implicitly to Integer; a result of Nothing
			' becomes 0.
			Dim dr As Integer = objSql.ExecuteScalar(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return dr
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetConHoursById DB:" & ex.Message
			' Nothing in an Integer function returns 0, so a failure and a real 0 look the same to
			' the caller without vErrorFlag.
			Return Nothing
		End Try
	End Function

	Public Function GetBranchDOO(ByVal vBranchId As Integer) As Integer
		Dim dr As Integer = 0
		Try
			ClearErrors()
			Dim vSqlQry As String
			vSqlQry = "EXEC spGetBranchDOO '" & vBranchId & "'"
			' Same conversion as GetConHoursById: Nothing becomes 0, and on error 0 is returned as
			' well.
			dr = objSql.ExecuteScalar(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return dr
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetBranchDOO DB: " & ex.Message
			Return Nothing
		End Try
	End Function

	Public Function GetEmpDOJ(ByVal vEmpId As Integer) As DataTable
		Dim dt As New DataTable
		Dim con As New SqlConnection
		Try
			ClearErrors()
			With dt
				' The column is typed DateTime, so the yyyy-MM-dd string added below is parsed
				' back into a DateTime at midnight.
				.Columns.Add("DOJ").DataType = GetType(DateTime)
			End With
			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			' The procedure name ends in DOJDOL, but only the DOJ column is read from its rows.
			vSqlQry = "EXEC spGetEmpDOJDOL '" & vEmpId & "'"
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				dt.Rows.Add(Convert.ToDateTime(sdr("DOJ")).ToString("yyyy-MM-dd"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetEmpDOJ DB: " & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	Public Function GetLastProcNShiftAnaTS(ByVal vBranchId As Integer) As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			With dt
				.Columns.Add("LastProcessTS").DataType = GetType(DateTime)
				.Columns.Add("LastShiftTS").DataType = GetType(DateTime)
			End With
			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			vSqlQry = "EXEC spGetLastProcNShiftAnaTS '" & vBranchId & "'"
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				' Values are added as read, so a DBNull timestamp stays DBNull in the DateTime
				' column.
				dt.Rows.Add(sdr("LastProcessedTimeStamp"), sdr("LastShiftAnalysis_TS"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetLastProcNShiftAnaTS DB: " & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	Public Function StoreShiftAnalysisQueue(ByVal vBranchId As Integer, ByVal vStartDate As Date, ByVal vEndDate As Date, ByVal vStatus As Integer) As Boolean
		Try
			ClearErrors()
			Dim vSqlQry As String
			' Unlike the attendance methods, these dates keep the time to the second in 24-hour
			' form.
			vSqlQry = "EXEC spStoreShiftAnalysisQueue '" & vBranchId & "','" & vStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vStatus & "'"
			objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return True
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "StoreShiftAnalysisQueue DB:" & ex.Message
			Return False
		End Try
	End Function


	Public Function GetShiftAnalysisQueueId(ByVal BranchId As Integer, ByVal vStartDate As Date, ByVal vEndDate As Date, ByVal vStatus As Integer) As Integer
		Dim dr As Integer = 0
		Try
			ClearErrors()
			Dim vSqlQry As String
			' Formats the dates exactly as StoreShiftAnalysisQueue does, so a row written by that
			' method can be found with the same four arguments.
			vSqlQry = "EXEC spGetShiftAnalysisQueueId '" & BranchId & "','" & vStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vStatus & "'"
			' Convert.ToInt32 turns a missing row (Nothing) into 0, so 0 means no matching queue
			' entry.
			dr = Convert.ToInt32(objSql.ExecuteScalar(objSql.connString, CommandType.Text, vSqlQry, Nothing))
			Return dr
		Catch ex As Exception
			vErrorFlag = True
			' This log entry carries only the exception message, without the method-name prefix
			' the other methods add.
			vErrorLog = ex.Message
			Return dr
		End Try
	End Function


	Public Function UpdateShiftAnalysisQueue(ByVal vId As Integer, ByVal vEndDate As Date, ByVal vStatus As Integer) As Boolean
		Try
			ClearErrors()
			Dim vSqlQry As String
			' Changes only the end date and status of the queue row with this id.
			vSqlQry = "EXEC spUpdateShiftAnalysisQueue '" & vId & "','" & vEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "','" & vStatus & "'"
			objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return True
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "UpdateShiftAnalysisQueue DB:" & ex.Message
			Return False
		End Try
	End Function

	Public Function UpdateLastShiftProcess(ByVal vBranchId As Integer, ByVal vLastShiftProcTS As Date) As Boolean
		Try
			ClearErrors()
			Dim vSqlQry As String
			' Stores the timestamp to the second for the branch, the value GetLastProcNShiftAnaTS
			' reads back as LastShiftTS.
			vSqlQry = "EXEC spUpdateLastShiftProcess '" & vBranchId & "','" & vLastShiftProcTS.ToString("yyyy-MM-dd HH:mm:ss") & "'"
			objSql.ExecuteNonQuery(objSql.connString, CommandType.Text, vSqlQry, Nothing)
			Return True
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "UpdateLastShiftProcess DB :" & ex.Message
			Return False
		End Try
	End Function

	Public Function GetAttRegByBranchId(ByVal vBranchId As Integer, ByVal vCurDate As Date) As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			With dt
				.Columns.Add("EmployeeId").DataType = GetType(Integer)
				.Columns.Add("AttRegId").DataType = GetType(Integer)
				.Columns.Add("AttDate").DataType = GetType(DateTime)
				.Columns.Add("AttStatus").DataType = GetType(Integer)
				.Columns.Add("BranchId").DataType = GetType(Integer)
			End With
			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			' Only the date part of vCurDate is sent.
			vSqlQry = "EXEC spGetAttRegByBranchId '" & vBranchId & "','" & vCurDate.ToString("yyyy-MM-dd") & "'"
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				' Attendance_Date goes in as a yyyy-MM-dd string and the DateTime column parses it
				' back to midnight.
				dt.Rows.Add(sdr("Employee_ID"), sdr("id"), Convert.ToDateTime(sdr("Attendance_Date")).ToString("yyyy-MM-dd"), sdr("AttStatus"), sdr("Branch_Id"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetAttRegByBranchId DB :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	Public Function CheckShiftAnalysisQueue(ByVal vBranchId As Integer) As Boolean
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			Dim vSqlQry As String = "EXEC spCheckShiftAnalysisQueue '" & vBranchId & "'"
			con = objSql.OpenDatabaseConnection()
			Dim sdr As SqlDataReader = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			' Returns True only when the procedure yields no rows; any row gives False.
			If sdr.HasRows Then
				sdr.Close()
				Return False
			Else
				sdr.Close()
				Return True
			End If
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "CheckShiftAnalysisQueue DB :" & ex.Message
			' An error also returns False, the same as "rows found", so vErrorFlag separates the
			' two.
			Return False
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function


	Public Function GetAttendanceRegisterId(ByVal vEmpId As Integer, ByVal AttDate As Date) As DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			Dim dt As New DataTable
			' Same rows as GetAttRegByBranchId but for one employee; these columns have no
			' DataType, so each value is held as a String.
			dt.Columns.Add("EmployeeId")
			dt.Columns.Add("AttRegId")
			dt.Columns.Add("AttDate")
			dt.Columns.Add("AttStatus")
			dt.Columns.Add("BranchId")
			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			vSqlQry = "EXEC spGetAttRegByEmpId '" & vEmpId & "','" & AttDate.ToString("yyyy-MM-dd") & "'"
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				dt.Rows.Add(sdr("Employee_ID"), sdr("id"), Convert.ToDateTime(sdr("Attendance_Date")).ToString("yyyy-MM-dd"), sdr("AttStatus"), sdr("Branch_Id"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetAttendanceRegisterId :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function


	Public Function getShiftTime(ByVal ShiftID As ULong) As DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			Dim dt As New DataTable

			With dt
				.Columns.Add("InTime").DataType = GetType(DateTime)
				.Columns.Add("OutTime").DataType = GetType(DateTime)
				.Columns.Add("PlusDay").DataType = GetType(Integer)
			End With


			Dim vSqlQry As String
			Dim sdr As SqlDataReader
			' The id is passed unquoted, unlike the other procedures here.
			vSqlQry = "EXEC spgetShiftTime " & ShiftID
			con = objSql.OpenDatabaseConnection()
			sdr = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				' InTime and OutTime are cut to HH:mm text, and the DateTime columns parse that
				' text with the current date, so only their time of day matches the shift.
				dt.Rows.Add(Convert.ToDateTime(sdr("InTime")).ToString("HH:mm"), Convert.ToDateTime(sdr("OutTime")).ToString("HH:mm"), sdr("Plus_Day"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	Public Function GetMobileLog(ByVal vEmpId As Integer, ByVal vLogDate As Date) As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			dt.Columns.Add("EmpId")
			dt.Columns.Add("TimeStamp")
			dt.Columns.Add("Mode")

			' The 00:00:00 and 23:59:59 parts are literal text in the format, so the range covers
			' the whole of vLogDate whatever time it carries.
			Dim vSqlQry As [String] = "EXEC spGetMobileLog '" & vEmpId & "','" & vLogDate.ToString("yyyy-MM-dd 00:00:00") & "', '" & vLogDate.ToString("yyyy-MM-dd 23:59:59") & "';"
			con = objSql.OpenDatabaseConnection()
			Dim sdr As SqlDataReader = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				' Timestamps are stored as yyyy-MM-dd HH:mm text in an untyped column, so seconds
				' are dropped.
				dt.Rows.Add(sdr("Emp_Id"), Convert.ToDateTime(sdr("TimeStamp")).ToString("yyyy-MM-dd HH:mm"), sdr("Mode"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "GetMobileLog :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	Public Function GetBranchOperation(ByVal vBranchId As Integer) As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			With dt
				.Columns.Add("BranchId")
				.Columns.Add("StartTime").DataType = GetType(DateTime)
				.Columns.Add("EndTime").DataType = GetType(DateTime)
				.Columns.Add("24Hours")
				.Columns.Add("VisibilityHours")
			End With


			Dim vSqlQry As [String] = "EXEC spGetBranchOperation '" & vBranchId & "'"
			con = objSql.OpenDatabaseConnection()
			Dim sdr As SqlDataReader = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				' The format pins both times to 1900-01-01, so the two DateTime values differ only
				' by time of day; an InTime of 22:00 becomes 1900-01-01 22:00.
				dt.Rows.Add(sdr("BranchId"), Convert.ToDateTime(sdr("InTime")).ToString("1900-01-01 HH:mm"), Convert.ToDateTime(sdr("OutTime")).ToString("1900-01-01 HH:mm"), sdr("v24Hours"), sdr("VisibilityHours"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "DB_GetBranchOperation :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function


	''' <summary>
	''' Both columns are untyped, so leave ids and allocated days come back as strings.
	''' </summary>
	Public Function GetEmployeeLeave(ByVal vEmpId As Integer) As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			dt.Columns.Add("LeaveId")
			dt.Columns.Add("AllocatedDays")
			Dim vSqlQry As [String] = "EXEC spGetEmpLeaveDetails '" & vEmpId & "'"
			con = objSql.OpenDatabaseConnection()
			Dim sdr As SqlDataReader = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				dt.Rows.Add(sdr("Leave_Id"), sdr("Allocated_Days"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "DB_GetEmployeeLeave :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function

	Public Function GetLeaveCalulation() As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			dt.Columns.Add("LeaveId")
			dt.Columns.Add("CalcPercen")
			dt.Columns.Add("EffectiveDate").DataType = GetType(DateTime)

			' The procedure takes no arguments, so the table holds every row it returns, one per
			' leave calculation entry.
			Dim vSqlQry As [String] = "EXEC spGetLeaveCalulation"
			con = objSql.OpenDatabaseConnection()
			Dim sdr As SqlDataReader = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				' EffectiveFrom goes in as a yyyy-MM-dd string and is stored at midnight in the
				' typed column.
				dt.Rows.Add(sdr("id"), sdr("Calc_Percentage"), Convert.ToDateTime(sdr("EffectiveFrom")).ToString("yyyy-MM-dd"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "db_GetLeaveCalulation :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function


	Public Function CheckDateWiseDayCalc(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAttDate As Date) As DataTable
		Dim dt As New DataTable
		Dim con As SqlConnection = Nothing
		Try
			ClearErrors()
			dt.Columns.Add("Id")
			dt.Columns.Add("EmpId")
			dt.Columns.Add("LeaveId")
			dt.Columns.Add("AttDate").DataType = GetType(DateTime)
			dt.Columns.Add("DayValue")

			' Filters on employee, leave id and one date; an empty table means no matching row,
			' while Nothing means an error.
			Dim vSqlQry As [String] = "EXEC spCheckDateWiseDayCalc '" & vEmpId & "','" & vLeaveId & "','" & vAttDate.ToString("yyyy-MM-dd") & "'"
			con = objSql.OpenDatabaseConnection()
			Dim sdr As SqlDataReader = objSql.ExecuteReader(con, CommandType.Text, vSqlQry, Nothing)
			While sdr.Read()
				dt.Rows.Add(sdr("Id"), sdr("Emp_Id"), sdr("Leave_Id"), Convert.ToDateTime(sdr("AttDate")).ToString("yyyy-MM-dd"), sdr("DayValue"))
			End While
			sdr.Close()
			Return dt
		Catch ex As Exception
			vErrorFlag = True
			vErrorLog = "DB_CheckDateWiseDayCalc :" & ex.Message
			Return Nothing
		Finally
			objSql.CloseDatabaseConncetion(con)
		End Try
	End Function


End Class

' Wraps the stored procedures of a time-and-attendance process. Each public method builds an EXEC
' statement as text, runs it through the Core.ClsSQLHelper created for one account, and returns a
' DataTable, a Boolean, a Date or an Integer id. Methods that read rows copy each one into a
' DataTable they build themselves, and that table's column names often differ from the database's.
' Every method calls ClearErrors first and, on an exception, sets ErrorFlag and ErrorLog and
' returns a fallback value instead of throwing: Nothing, False, 0 or a default date. That error
' state is shared by the whole instance and describes only the most recent call, so callers must
' read it before making the next one.
Imports System.Data.SqlClient
Partial Public Class FENROTODataHelper

#Region "Global Variables "
    ''' <summary>
    ''' Created in the constructor for the account id. Every query method goes through it, either
    ''' with its connection string or with a connection it opens and later closes.
    ''' </summary>
    Private objSql As Core.ClsSQLHelper
    ''' <summary>
    ''' Backing field for ErrorFlag. It starts False, is set True in every catch block, and is reset
    ''' by ClearErrors at the start of each query method.
    ''' </summary>
    Dim vErrorFlag As Boolean = False
    ''' <summary>
    ''' Backing field for ErrorLog. Most catches prefix the message with a method tag, but
    ''' SaveTimeRecord, GetTMId, SaveBreakTM, UpdateTM and GetBreakTMId store the bare exception
    ''' message.
    ''' </summary>
    Dim vErrorLog As String
    Private objLeave As Leaves.Leave
    Private objJR As JobRole.JobRoles
    Private objerr As New ErrorHandler.ErrorHandlerClass()
#End Region

#Region "Constructor"
    Public Sub New(ByVal AccountId As Integer)
        'Constructor 
        objSql = New Core.ClsSQLHelper(AccountId)
        ' objLeave and objJR are built for the same account id as objSql, so one instance works
        ' against a single account's data. Create a new instance to work with another account.
        objLeave = New Leaves.Leave(AccountId)
        objJR = New JobRole.JobRoles(AccountId)
    End Sub
#End Region

#Region "Error properties & methods"
    ''' <summary>
    ''' A True value always refers to the call just made, because each query method clears the flag
    ''' on entry. An older failure is lost once another method runs.
    ''' </summary>
    Public Property ErrorFlag() As Boolean
        'Flag for error/exception occured in any function
        Get
            Return vErrorFlag
        End Get
        Set(ByVal value As Boolean)
            vErrorFlag = value
        End Set
    End Property

    Public Property ErrorLog() As String
        'Description of any error/exception occured in any function
        Get
            Return vErrorLog
        End Get
        Set(ByVal value As String)
            vErrorLog = value
        End Set
    End Property

    ''' <summary>
    ''' Every query method calls this first, so callers never need to call it before a query. It
    ''' sets the log to an empty string rather than Nothing.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
#End Region

#Region " Function prototypes for this component "

    Public Function SetProcessStartDate(ByVal vBranchId As Integer) As Date
        'Get last process end date 
        'This will help in setting start date for given branch
        Dim vLastProcessDate As Date = "1900/01/01"
        Try
            ClearErrors()
            Dim vQry As String = "EXEC spSetProcessStartDate '" & CStr(vBranchId) & "'"
            ' The branch id is sent to the procedure as a quoted string. The scalar result is
            ' converted implicitly to Date. If that conversion fails, for example on a database
            ' null, the catch returns the initial default date with ErrorFlag set, so a caller
            ' can't tell that default from a real date without checking the flag.
            vLastProcessDate = objSql.ExecuteScalar(objSql.connString(), CommandType.Text, vQry, Nothing)
            Return vLastProcessDate
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_SetProcessStartDate :" & ex.Message
            Return vLastProcessDate
        End Try
    End Function

    Public Function GetSysParams() As DataTable
        'Get system preferences , at system level
        Dim cn As SqlClient.SqlConnection = Nothing
        ' cn is set to Nothing before the Try, so the Finally block can hand it to
        ' CloseDatabaseConncetion whether or not opening the connection succeeded. The same
        ' pattern is used by every reader method below.
        Try
            ClearErrors()
            Dim sSQL As String
            Dim dr As SqlClient.SqlDataReader
            Dim dt As New DataTable
            ' These columns are added without a type, so they hold strings. The reader's values
            ' are converted to text when the row is added.
            With dt
                .Columns.Add("InSlot")
                .Columns.Add("OutSlot")
                .Columns.Add("InSlotMinsRounding")
                .Columns.Add("OutSlotMinsRounding")
            End With
            sSQL = "EXEC  spGetSystemParams ;"
            cn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            Do While dr.Read
                ' The database columns InSlotMins_Rounding and OutSlotMins_Rounding appear here
                ' without the underscore, so callers must use the DataTable names. Values are
                ' added by position, so this argument order must match the column order defined
                ' above.
                dt.Rows.Add(dr("InSlot"), dr("OutSlot"), dr("InSlotMins_Rounding"), dr("OutSlotMins_Rounding"))
            Loop
            dr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetSysParams :" & ex.Message
            ' Nothing, not an empty table, signals failure. An empty table means the procedure ran
            ' and returned no rows.
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function GetEmployeeShifts(ByVal vEmpId As String, ByVal LastProcessTimeStamp As DateTime, ByVal LastDownloadedTimeStamp As DateTime) As DataTable
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            Dim sSQL As String
            Dim dr As SqlClient.SqlDataReader
            Dim dt As New DataTable
            With dt
                .Columns.Add("id")
                .Columns.Add("StartDate").DataType = GetType(Date)
                .Columns.Add("EndDate").DataType = GetType(Date)
                .Columns.Add("InTime")
                .Columns.Add("OutTime")
                .Columns.Add("PlusDay")
                .Columns.Add("ShiftName")
            End With
            ' The employee id is bound as the @EmpId parameter, while both timestamps are inlined
            ' as date-only strings. Their time of day therefore never reaches the procedure.
            sSQL = "EXEC  spGetAllocatedShiftsForProcess @EmpId, '" & LastProcessTimeStamp.ToString("yyyy-MM-dd") & "','" & LastDownloadedTimeStamp.ToString("yyyy-MM-dd") & "';"
            cn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cn, CommandType.Text, sSQL, New SqlParameter() {New SqlParameter("@EmpId", vEmpId)})
            Do While dr.Read
                ' Start and end dates are formatted as date-only strings and parsed back into the
                ' Date columns, so any time of day is dropped: a start of 14:30 on a given day is
                ' stored as midnight of that day. Shift_id lands in id and Name lands in
                ' ShiftName.
                dt.Rows.Add(dr("Shift_id"), Convert.ToDateTime(dr("StartDate")).ToString("yyyy/MM/dd"), Convert.ToDateTime(dr("EndDate")).ToString("yyyy/MM/dd"), dr("InTime"), dr("OutTime"), dr("PlusDay"), dr("Name"))
            Loop
            dr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetEmployeeShifts :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function GetEmployeeTimeLog(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As DateTime) As DataTable
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            Dim sSQL As String
            Dim dr As SqlClient.SqlDataReader
            Dim dt As New DataTable
            With dt
                .Columns.Add("TimeStamp").DataType = GetType(Date)
                .TableName = "tblTimeLog"
            End With
            ' The employee id is appended unquoted as a number, and only the date part of
            ' LastProcessTimeStamp is sent. The reader therefore sees the whole day, whatever time
            ' the timestamp carried.
            sSQL = "EXEC  spGetEmployeeAttendanceLog " & EmpID & ", '" & LastProcessTimeStamp.ToString("yyyy-MM-dd") & "';"
            cn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            Do While dr.Read
                ' The timestamp is formatted with the invariant culture as a fixed-width,
                ' year-first string, so comparing it as text against the cutoff literal orders the
                ' values the way a date comparison would. Timestamps after the cutoff are kept to
                ' the minute, and earlier ones keep their seconds. For example, 08:15:42 after the
                ' cutoff becomes 08:15:00, but before the cutoff it stays 08:15:42.
                If Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) > "2013/02/06 00:00:00" Then
                    ' These Add calls format with the current culture, and the Date column parses
                    ' the string back. The table therefore holds Date values, not text.
                    dt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm"))
                Else
                    dt.Rows.Add(Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy/MM/dd HH:mm:ss"))
                End If
            Loop
            dr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmployeeTimeLog :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function FindValidLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        'Check approved leave for specific day 
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim objDR As System.Data.SqlClient.SqlDataReader
        Try
            ClearErrors()
            Dim sSQL As String
            sSQL = "EXEC  spGetActiveLeave '" & pd.ToString("yyyy-MM-dd") & "','" & vEmpId & "';"
            cn = objSql.OpenDatabaseConnection
            objDR = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)

            ' Only the presence of rows matters here, and their content is never read.
            ' GetValidLeave runs the same procedure with the same arguments and returns the rows
            ' instead.
            If objDR.HasRows Then
                objDR.Close()
                Return True
            Else
                objDR.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "FindValidLeave :" & ex.Message
            ' A failure returns False, the same answer as "no leave on this day", so callers must
            ' check ErrorFlag to tell the two apart.
            Return False
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function GetValidLeave(ByVal vPd As Date, ByVal vEmpId As Integer) As DataTable
        'Check approved leave for specific day 
        Dim dt As New DataTable
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim objDR As System.Data.SqlClient.SqlDataReader
        Try
            ClearErrors()
            Dim sSQL As String
            With dt
                .Columns.Add("EmpId").DataType = GetType(Integer)
                .Columns.Add("LeaveId").DataType = GetType(Integer)
            End With
            sSQL = "EXEC  spGetActiveLeave '" & vPd.ToString("yyyy-MM-dd") & "','" & vEmpId & "';"
            cn = objSql.OpenDatabaseConnection
            objDR = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            While objDR.Read
                ' Each row returned for the day becomes one row here, so an employee with several
                ' matching leaves gets several rows. Employee_id and Leave_id are stored in the
                ' Integer columns EmpId and LeaveId.
                dt.Rows.Add(objDR("Employee_id"), objDR("Leave_id"))
            End While
            objDR.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetValidLeave Db: " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function FindValidEarnLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        'Check approved leave for specific day 
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim objDR As System.Data.SqlClient.SqlDataReader
        Try
            ClearErrors()
            Dim sSQL As String
            ' This has the same shape as FindValidLeave but calls spGetActiveEarnLeave. True means
            ' at least one row came back, and an exception also yields False, with ErrorFlag set.
            sSQL = "EXEC spGetActiveEarnLeave '" & pd.ToString("yyyy-MM-dd") & "','" & vEmpId & "';"
            cn = objSql.OpenDatabaseConnection
            objDR = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            If objDR.HasRows Then
                objDR.Close()
                Return True
            Else
                objDR.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "FindValidEarnLeave :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function GetDefaultShift(ByVal vEmpId As Integer) As DataTable
        'Get default shift for specific employee 
        Dim dt As New DataTable
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim objDR As System.Data.SqlClient.SqlDataReader
        Try
            ClearErrors()
            Dim sSQL As String
            With dt
                .Columns.Add("id").DataType = GetType(Integer)
                .Columns.Add("InTime")
                .Columns.Add("OutTime")
                .Columns.Add("PlusDay")
            End With
            ' Only the employee id is passed, and every row the procedure returns is copied, so
            ' the table can hold more than one shift.
            sSQL = "EXEC spGetDefaultShiftListByPattern '" & CStr(vEmpId) & "'"
            cn = objSql.OpenDatabaseConnection
            objDR = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            Do While objDR.Read
                ' id is typed Integer, while InTime, OutTime and PlusDay stay untyped strings.
                ' Unlike GetEmployeeShifts, no shift name or date range is returned.
                dt.Rows.Add(objDR("id"), objDR("InTime"), objDR("OutTime"), objDR("PlusDay"))
            Loop
            objDR.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_GetDefaultShift :" & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function CheckHoliday(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        'Find whether given date is a holiday or not 
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim objDR As System.Data.SqlClient.SqlDataReader
        Try
            ClearErrors()
            Dim sSQL As String
            ' Arguments are sent date first, then employee id. CheckValidShift sends its two
            ' arguments in the opposite order.
            sSQL = "EXEC spCheckHoliday '" & pd.ToString("yyyy-MM-dd") & "','" & vEmpId & "';"
            cn = objSql.OpenDatabaseConnection
            objDR = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            If objDR.HasRows Then
                objDR.Close()
                Return True
            Else
                objDR.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckHoliday :" & ex.Message
            ' As with the other existence checks, an error and "not a holiday" both return False,
            ' and only ErrorFlag distinguishes them.
            Return False
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function CheckValidShift(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        Dim cn As System.Data.SqlClient.SqlConnection = Nothing
        Dim objDR As System.Data.SqlClient.SqlDataReader
        Try
            ClearErrors()
            Dim sSQL As String
            ' Here the employee id comes first and the date second. True only means the procedure
            ' returned at least one row.
            sSQL = "EXEC spCheckValidShift '" & CStr(vEmpId) & "','" & pd.ToString("yyyy-MM-dd") & "'"
            cn = objSql.OpenDatabaseConnection
            objDR = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            If objDR.HasRows Then
                objDR.Close()
                Return True
            Else
                objDR.Close()
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_CheckValidShift :" & ex.Message
            Return False
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function SaveTimeRecord(ByVal EmpID As Integer, ByVal RegAttId As Integer, ByVal Shift_id As Integer, ByVal RecDate As Date, ByVal InTime As Date, ByVal OutTime As Date, ByVal Defaulter As Integer, ByVal Approved As Integer, ByVal vBranchId As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()
            ' RecDate is cut down to its date, while InTime and OutTime keep their seconds. Every
            ' value, numbers included, is sent as a quoted string, and the conversion is left to
            ' the server.
            sSQL = "EXEC spAddTimeRecord '" & EmpID & "', '" & RegAttId & "', '" & Shift_id & "', '" & RecDate.Date.ToString("yyyy-MM-dd") & "', '" & InTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '" & Defaulter & "','" & Approved & "' ,'" & vBranchId & "';"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sSQL, Nothing)
            ' True only means no exception was raised. The number of affected rows is not checked.
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return False
        End Try
    End Function

    Public Function GetTMId(ByVal EmpID As Integer, ByVal Shift_id As Integer, ByVal RecDate As Date) As Integer
        Dim RecId As Integer = 0
        Try
            ClearErrors()
            Dim sSQL As String
            sSQL = "EXEC spGetTMId '" & EmpID & "', '" & Shift_id & "','" & RecDate.Date.ToString("yyyy-MM-dd") & "'"
            ' CInt turns a Nothing result into 0, so "no record" and a failure both return 0, and
            ' ErrorFlag separates them. The lookup uses the employee, the shift and the date-only
            ' RecDate, the same three values that SaveTimeRecord writes.
            RecId = CInt(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, sSQL, Nothing))
            Return RecId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return RecId
        End Try
    End Function

    Public Function SaveBreakTM(ByVal vTMId As Integer, ByVal id As Integer, ByVal BreakOut As Date, ByVal BreakIn As Date, ByVal Defaulter As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()
            ' Only the hour and minute of BreakOut and BreakIn are sent, so their date and seconds
            ' are dropped. UpDateBTM, by contrast, sends the date along with the hour and minute.
            sSQL = "EXEC spAddBreakTimeRecord '" & vTMId & "', '" & id & "', '" & BreakOut.ToString("HH:mm") & "', '" & BreakIn.ToString("HH:mm") & "', '" & Defaulter & "' ;"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return False
        End Try
    End Function

    Public Function getProcessedRecords(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As DateTime) As DataTable
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            Dim sSQL As String
            Dim dr As SqlClient.SqlDataReader
            Dim dt As New DataTable
            ' This method and the two that follow build the same eleven-column layout. Code that
            ' reads their results can treat all three alike.
            With dt
                .Columns.Add("id")
                .Columns.Add("Shift_id")
                .Columns.Add("Date").DataType = GetType(Date)
                .Columns.Add("InTime").DataType = GetType(Date)
                .Columns.Add("OutTime").DataType = GetType(Date)
                .Columns.Add("Defaulter")
                .Columns.Add("Approved")
                .Columns.Add("Remark")
                .Columns.Add("ValidEntry").DataType = GetType(Integer)
                .Columns.Add("ChangeStatusId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
            End With
            ' Only EmpID and the date part of LastProcessTimeStamp reach
            ' spgetProcessedRecordsForProcess.
            sSQL = "EXEC spgetProcessedRecordsForProcess '" & CStr(EmpID) & "','" & LastProcessTimeStamp.ToString("yyyy-MM-dd") & "'"
            cn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            Do While dr.Read
                ' Date is formatted as a date-only string, and InTime and OutTime keep their
                ' seconds. Valid_Entry, ChangeStatus_Id and Branch_ID map to ValidEntry,
                ' ChangeStatusId and BranchId. id, Shift_id, Defaulter, Approved and Remark are
                ' untyped, so they come back as strings.
                dt.Rows.Add(dr("id"), dr("Shift_id"), Convert.ToDateTime(dr("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(dr("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToDateTime(dr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"), dr("Defaulter"), dr("Approved"), dr("Remark"), dr("Valid_Entry"), dr("ChangeStatus_Id"), dr("Branch_ID"))
            Loop
            dr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "getProcessedRecords : " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function GetProcessedRecordsByBranch(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As DateTime, ByVal vAttRegId As Integer) As DataTable
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            Dim sSQL As String
            Dim dr As SqlClient.SqlDataReader
            Dim dt As New DataTable
            With dt
                .Columns.Add("id")
                .Columns.Add("Shift_id")
                .Columns.Add("Date").DataType = GetType(Date)
                .Columns.Add("InTime").DataType = GetType(Date)
                .Columns.Add("OutTime").DataType = GetType(Date)
                .Columns.Add("Defaulter")
                .Columns.Add("Approved")
                .Columns.Add("Remark")
                .Columns.Add("ValidEntry").DataType = GetType(Integer)
                .Columns.Add("ChangeStatusId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
            End With
            ' The third value sent is vAttRegId, and the procedure called is
            ' spGetProcessedRecordsNew. The row mapping is identical to getProcessedRecords.
            sSQL = "EXEC spGetProcessedRecordsNew '" & CStr(EmpID) & "','" & LastProcessTimeStamp.ToString("yyyy-MM-dd") & "','" & CStr(vAttRegId) & "'"
            cn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            Do While dr.Read
                dt.Rows.Add(dr("id"), dr("Shift_id"), Convert.ToDateTime(dr("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(dr("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToDateTime(dr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"), dr("Defaulter"), dr("Approved"), dr("Remark"), dr("Valid_Entry"), dr("ChangeStatus_Id"), dr("Branch_ID"))
            Loop
            dr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetProcessedRecordsByBranch : " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function GetProcessedRecordsByABranch(ByVal EmpID As Integer, ByVal LastProcessTimeStamp As DateTime, ByVal vBranchId As Integer) As DataTable
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            ClearErrors()
            Dim sSQL As String
            Dim dr As SqlClient.SqlDataReader
            Dim dt As New DataTable
            With dt
                .Columns.Add("id")
                .Columns.Add("Shift_id")
                .Columns.Add("Date").DataType = GetType(Date)
                .Columns.Add("InTime").DataType = GetType(Date)
                .Columns.Add("OutTime").DataType = GetType(Date)
                .Columns.Add("Defaulter")
                .Columns.Add("Approved")
                .Columns.Add("Remark")
                .Columns.Add("ValidEntry").DataType = GetType(Integer)
                .Columns.Add("ChangeStatusId").DataType = GetType(Integer)
                .Columns.Add("BranchId").DataType = GetType(Integer)
            End With
            ' This variant sends vBranchId as the third value, to spGetProcessedRecordsByBranch.
            ' Columns and conversions match the two methods above.
            sSQL = "EXEC spGetProcessedRecordsByBranch '" & CStr(EmpID) & "','" & LastProcessTimeStamp.ToString("yyyy-MM-dd") & "','" & CStr(vBranchId) & "'"
            cn = objSql.OpenDatabaseConnection
            dr = objSql.ExecuteReader(cn, CommandType.Text, sSQL, Nothing)
            Do While dr.Read
                dt.Rows.Add(dr("id"), dr("Shift_id"), Convert.ToDateTime(dr("Date")).ToString("yyyy-MM-dd"), Convert.ToDateTime(dr("InTime")).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToDateTime(dr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"), dr("Defaulter"), dr("Approved"), dr("Remark"), dr("Valid_Entry"), dr("ChangeStatus_Id"), dr("Branch_ID"))
            Loop
            dr.Close()
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetProcessedRecordsByBranch : " & ex.Message
            Return Nothing
        Finally
            objSql.CloseDatabaseConncetion(cn)
        End Try
    End Function

    Public Function UpdateTM(ByVal TRID As ULong, ByVal InTime As Date, ByVal OutTime As Date, ByVal Defaulter As Integer, ByVal Approved As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()
            ' The record id TRID goes last, after the times and flags, and InTime and OutTime are
            ' sent to the second. True again only means the statement raised no exception.
            sSQL = "EXEC spUpdateTM '" & InTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & Defaulter & "','" & Approved & "','" & TRID & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return False
        End Try
    End Function

    Public Function GetBreakTMId(ByVal TRID As Integer, ByVal id As Integer) As Integer
        Dim RecId As Integer = 0
        Try
            ClearErrors()
            Dim sSQL As String
            sSQL = "EXEC spGetBreakTMId '" & TRID & "' , '" & id & "'"
            ' As with GetTMId, 0 stands for both "not found" and a failed lookup. TRID and id
            ' together select the break record.
            RecId = CInt(objSql.ExecuteScalar(objSql.connString(), CommandType.Text, sSQL, Nothing))
            Return RecId
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            Return RecId
        End Try
    End Function

    Public Function UpDateBTM(ByVal vTMId As Integer, ByVal id As Integer, ByVal BreakOut As Date, ByVal BreakIn As Date, ByVal Defaulter As Integer) As Boolean
        Dim sSQL As String
        Try
            ClearErrors()
            ' Break times carry the date, hour and minute, with seconds dropped. Failures are
            ' logged with a DB_UpDateBTM prefix, unlike SaveBreakTM, which stores the bare
            ' message.
            sSQL = "EXEC spUpDateBTM '" & vTMId & "', '" & id & "','" & BreakOut.ToString("yyyy-MM-dd HH:mm") & "', '" & BreakIn.ToString("yyyy-MM-dd HH:mm") & "','" & Defaulter & "'"
            objSql.ExecuteNonQuery(objSql.connString(), CommandType.Text, sSQL, Nothing)
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DB_UpDateBTM :" & ex.Message
            Return False
        End Try
    End Function

#End Region


End Class

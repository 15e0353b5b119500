Imports System.Data.SqlClient
Imports System.Math
Imports TimeManager.TMLog
Imports TimeManager.Biometric
Imports TimeManager.ShiftManager
Imports TimeManager.Leaves
Imports TimeManager.Employees
Imports TimeManager.ScheduleManager
Imports TimeManager.Rooster
Imports TimeManager.Transfers
Imports TimeManager.Branch
Imports TimeManager.Organization
Imports TimeManager.Holidays
Imports TimeManager.WorkOff
Imports TimeManager.OnDuty
Imports TimeManager.Audit
Imports TimeManager.LeaveManager
Imports TimeManager.Permission
Imports TimeManager.RuleImplement
Imports TimeManager.Notifications
Imports TimeManager.Overtime
Imports TimeManager.Payroll
Imports TimeManager.JobRole

Partial Public Class cls24HoursSimpleProcess

    '#Region "Declarations"
    'Common Variable


    'End Region


    'Get Time Log for the Employees to Process 
    Private Function GetTimeLogForAxBranchFPHW(ByVal LastProTS As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        ' Nothing from the data layer means the log could not be loaded. The data layer's
        ' ErrorFlag separates a database failure, which is logged, from a plain miss, which
        ' returns False without a log entry. An empty table still returns True.
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Time Log 
            tblTimeLog = Me.objFenrotoDataHalper.GetTimeLogForAxBranchFPHW(LastProTS, vBranchId, vDUID)

            'Check whether the Time Log was retrieved 
            If (tblTimeLog Is Nothing) Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetTimeLogForAxBranchFPHW " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetTimeLogForAxBranchFPHW:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetTimeLogForAxBranchFPHW, but it loads through the FP query of the data
    ''' layer into the shared tblTimeLog.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFP(ByVal LastProTS As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Time Log 
            tblTimeLog = Me.objFenrotoDataHalper.GetTimeLogForAxBranchFP(LastProTS, vBranchId, vDUID)

            'Check whether the Time Log was retrieved 
            If (tblTimeLog Is Nothing) Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetTimeLogForAxBranchFP " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetTimeLogForAxBranchFP:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetTimeLogForAxBranchFPHW, but it loads through the FPPWD query of the data
    ''' layer into the shared tblTimeLog.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFPPWD(ByVal LastProTS As Date, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Time Log 
            tblTimeLog = Me.objFenrotoDataHalper.GetTimeLogForAxBranchFPPWD(LastProTS, vBranchId, vDUID)

            'Check whether the Time Log was retrieved 
            If (tblTimeLog Is Nothing) Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetTimeLogForAxBranchFPPWD " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function : GetTimeLogForAxBranchFPPWD:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False both when no start date exists and on a database error. Only the error case
    ''' sets vErrorFlag.
    ''' </summary>
    Private Function SetProcessStartDate(ByVal vBranchId As Integer) As Boolean
        Dim vTS As Date
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'set the Start Date from which the Process start 
            vTS = Me.objFenrotoDataHalper.SetProcessStartDate(vBranchId)

            'Check whether a valid Start Date was returned 
            If (vTS = "1900/01/01") Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : SetProcessStartDate " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Me.CurrentProcessDate = vTS.Date
            End If
            Return True
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : SetProcessStartDate:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function
    Private Function GetBranchCreatedTS(ByVal vBranchId As Integer) As Boolean
        Dim vTS As DateTime
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'set the Start Date from which the Process start 
            vTS = Me.objFenrotoDataHalper.GetBranchCretaedTS(vBranchId)
            'Check whether a valid Created Date was returned 
            If (vTS = "1900/01/01") Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchCreatedTS " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                ' This writes the same CurrentProcessDate as SetProcessStartDate, so whichever of
                ' the two runs last decides the date processing starts from.
                Me.CurrentProcessDate = vTS.Date
            End If
            Return True
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetBranchCreatedTS:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The table stays Nothing only on failure. An employee with no auxiliary branches gives an
    ''' empty table and returns True.
    ''' </summary>
    Public Function GetEmpAuxBranchDetails(ByVal vEmpId As Integer) As Boolean
        Dim vTS As DateTime
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the current Time Stamp 
            vTS = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
            'Get the Auxiliary Branch details 
            Me.tblEmpMultiBranch = Me.objFenrotoDataHalper.GetEmpAuxBranchDetails(vEmpId)
            'Check whether the Branch details were retrieved 
            If (tblEmpMultiBranch Is Nothing) Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("Variable Class : Function : GetEmpAuxBranchDetails " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("Variable Class : Function : GetEmpAuxBranchDetails:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function

    '' ''Find the Available Shift for the givendate and set to the public variable
    Private Function FindShifts(ByVal pd As Date) As Boolean
        ' Unlike the data-access wrappers, this does not call ClearErrors, so an earlier error
        ' flag stays set on the success path.
        Dim strFilterCondition As String
        Dim drShift() As DataRow
        Dim PresentDay As String
        Try
            'Get the Day Name from the date
            PresentDay = pd.DayOfWeek.ToString()

            'Genereta the Filter Condition 
            strFilterCondition = "StartDate <= #" & pd.ToString("yyyy-MM-dd") & "# AND EndDate >= #" & pd.ToString("yyyy-MM-dd") & "#"
            If strFilterCondition Is Nothing Then
                strFilterCondition = ""
            End If
            'Find the Days Shift 
            drShift = Me.tblShifts.Select(strFilterCondition)
            'Check whether Shift exists for the given day 
            If (drShift.Count > 0) Then
                'Assign the Available shift details
                rowAvailableShifts = Me.tblShifts.Select(strFilterCondition)

                Return True
            Else
                ' rowAvailableShifts is left unchanged when nothing matches.
                Return False
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : FindShifts :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try

    End Function

    '' ''Find The Time Stamps exists in the given shift and Set to the public variable
    Private Function FindTimeStamps(ByVal pd As Date) As Boolean
        ' Fills ActiveTimeStamps with the punches in tblTimeLog that belong to pd and returns True
        ' only when at least one is found. It reads rowAvailableShifts as FindShifts last left it,
        ' so FindShifts must run for the same date first.
        Dim vTS As DateTime
        Dim ShiftStartTime As Date
        Dim ShiftEndTime As Date
        Dim ShiftDayPlus As Integer
        Dim ShiftEndDateTimeStamp As Date
        Dim ShiftStartDateTimeStamp As Date

        Try
            'Clear the Active Timestamps
            Me.ActiveTimeStamps.Clear()

            'Check Shift available or not for the given date 
            If Not Me.rowAvailableShifts Is Nothing Then
                'Note : Check the Timings Scope is Date or Time
                'Get the Shift From and End Time
                For Each dr As DataRow In Me.rowAvailableShifts
                    ShiftStartTime = dr.Item("InTime")
                    ShiftEndTime = dr.Item("OutTime")

                    ' When several shift rows cover the day, each pass overwrites these values, so
                    ' the last row returned by Select decides the shift window.
                    ShiftDayPlus = dr.Item("PlusDay")
                Next


                'Generate the At In Date Time from the roater Date & In Time 
                ShiftStartDateTimeStamp = pd
                ShiftStartDateTimeStamp = ShiftStartDateTimeStamp.AddHours(ShiftStartTime.Hour)
                ShiftStartDateTimeStamp = ShiftStartDateTimeStamp.AddMinutes(ShiftStartTime.Minute)

                ' Example: InTime 08:00, OutTime 08:00 and PlusDay 1 give a window from 08:00 on
                ' pd to 08:00 on the next day. With PlusDay 0 the same times give a window of zero
                ' length. Seconds in InTime and OutTime are dropped.
                If ShiftDayPlus = 1 Then
                    ShiftEndDateTimeStamp = pd.AddDays(1)
                Else
                    ShiftEndDateTimeStamp = pd
                End If

                'Generate the At Out Date Time from the roater Date & Out Time 
                ShiftEndDateTimeStamp = ShiftEndDateTimeStamp.AddHours(ShiftEndTime.Hour)
                ShiftEndDateTimeStamp = ShiftEndDateTimeStamp.AddMinutes(ShiftEndTime.Minute)

                For Each Timestampsrow In tblTimeLog.Rows
                    vTS = Timestampsrow.item("TimeStamp")
                    'Note : Check the Timings Scope is Date or Time
                    If ((vTS >= CDate(ShiftStartDateTimeStamp.ToString("yyyy-MM-dd HH:mm:ss"))) And (vTS <= CDate(ShiftEndDateTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")))) Then
                        Me.ActiveTimeStamps.Add(vTS)
                    End If
                Next


            Else
                'Note : Check the Timings Scope is Date or Time
                For Each Timestampsrow In tblTimeLog.Rows
                    vTS = Timestampsrow.item("TimeStamp")
                    'Note : Check the Timings Scope is Date or Time
                    If (vTS.Date = pd.Date) Then
                        Me.ActiveTimeStamps.Add(vTS)
                    End If
                Next
            End If
            'Check number of Time Stamps Exists in the Given shift count is greater than zero
            If (Me.ActiveTimeStamps.Count > 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : FindTimeStamps :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function

    '' ''Check the given date exists in holiday calendar for the employee
    Private Function CheckHoliday(ByVal pd As Date) As Boolean
        ' False means either "not a holiday" or a database error. Callers must check vErrorFlag to
        ' tell them apart, which is why ClearErrors runs first.
        Dim IsHoliday As Boolean
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Holiday Flag for the Passed Date 
            IsHoliday = Me.objFenrotoDataHalper.CheckHoliday(pd, EmpID)
            'Check Holiday Flag is true or not 
            If IsHoliday = False Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : CheckHoliday " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : CheckHoliday :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function

    Private Function CheckValidShift(ByVal pd As Date) As Boolean
        Dim IsValidShift As Boolean
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Valid Shift Flag for the Passed Date 
            IsValidShift = Me.objFenrotoDataHalper.CheckValidShift(pd, EmpID)
            'Check Valid Shift Flag is true or not 
            If IsValidShift = False Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    'Throw the Data Access Layer Exception to the business logic layer
                    Throw New Exception(Me.objFenrotoDataHalper.ErrorLog)
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("Variable Class : Function : CheckValidShift :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function

    '' ''Check the given weekday matches his weekday holiday 
    Private Function CheckWeekdayHoliday(ByVal vFromDate As Date, ByVal vBranchId As Integer) As Boolean
        ' Returns True when the day of vFromDate is a weekly off for the branch. An empty string
        ' from the data layer means either no weekly offs or a database error, and only the error
        ' case sets vErrorFlag.
        Dim nthdayname As String
        Dim strQuery As String = String.Empty
        Dim vDayOfWeek As String
        Dim vDayIndex As Integer
        Dim vholidayds As String
        Dim vVal As String
        Dim NewVal() As String
        Try
            nthdayname = getnthdays(vFromDate)
            ' The day name is the English DayOfWeek name, whatever the current culture, as
            ' GetDayIndex compares English names.
            vDayOfWeek = vFromDate.DayOfWeek.ToString()
            vDayIndex = GetDayIndex(vDayOfWeek)

            'Get the Weekday Holidays for the Branch 
            vholidayds = Me.objFenrotoDataHalper.CheckWeekdayHoliday(vBranchId)

            'Check Weekday Holidays exist or not 
            If vholidayds <> "" Then
                ' ReDim gives one slot per character. Any character that is not a
                ' digit throws and ends up in the catch block.
                ReDim NewVal(vholidayds.Length - 1)
                ' Each character is one weekly-off day in GetDayIndex numbering. Example: "17"
                ' means Sunday (1) and Saturday (7).
                For i As Integer = 0 To vholidayds.Length - 1
                    NewVal(i) = vholidayds.Substring((i), 1)
                Next

                For Each vVal In NewVal
                    Dim vVal1 As Integer = Convert.ToInt32(vVal)
                    If vVal1 = vDayIndex Then
                        Return True
                    End If
                Next

                Return False
            Else

                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("Variable Class : Function : CheckWeekdayHoliday " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("Variable Class : Function : CheckWeekdayHoliday :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function
    'To Calculate the Day Index from the DateTime DayOfWeek

    Private Function GetDayIndex(ByVal vDayName) As Integer
        ' One-based, with Sunday = 1 through Saturday = 7, as used in the branch weekly-off
        ' string. An unknown name returns the default 0.
        Select Case vDayName
            Case "Sunday"
                Return 1
            Case "Monday"
                Return 2
            Case "Tuesday"
                Return 3
            Case "Wednesday"
                Return 4
            Case "Thursday"
                Return 5
            Case "Friday"
                Return 6
            Case "Saturday"
                Return 7
        End Select

    End Function

    ''' <summary>
    ''' Zero-based, with Sunday = 0 through Saturday = 6, the same numbering as DayOfWeek.
    ''' </summary>
    Private Function GetReDayIndex(ByVal vDayName As String) As Integer
        Select Case vDayName
            Case "Sunday"
                Return 0
            Case "Monday"
                Return 1
            Case "Tuesday"
                Return 2
            Case "Wednesday"
                Return 3
            Case "Thursday"
                Return 4
            Case "Friday"
                Return 5
            Case "Saturday"
                Return 6
        End Select
    End Function

    ''' <summary>
    ''' Returns the week of the month from the day number alone. Example: day 15 gives "Third" and
    ''' day 29 gives "Fifth". The weekday of the first of the month plays no part.
    ''' </summary>
    Private Function getnthdays(ByVal vdate As Date) As String
        Try
            Select Case vdate.Day
                Case 1, 2, 3, 4, 5, 6, 7
                    Return "First"
                Case 8, 9, 10, 11, 12, 13, 14
                    Return "Second"
                Case 15, 16, 17, 18, 19, 20, 21
                    Return "Third"
                Case 22, 23, 24, 25, 26, 27, 28
                    Return "Fourth"
                Case 29, 30, 31
                    Return "Fifth"
            End Select
        Catch ex As Exception
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : getnthdays :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
        End Try
    End Function

    '' ''Find Valid Leave For the Employee in the given Date
    Private Function FindValidLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        ' Same contract as CheckHoliday: False with vErrorFlag set means the lookup failed, not
        ' that there is no leave.
        Dim IsLeave As Boolean
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Leave available for the given date 
            IsLeave = Me.objFenrotoDataHalper.FindValidLeave(pd, vEmpId)
            'Check Leave exists or not 
            If IsLeave = False Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : FindValidLeave " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : FindValidLeave :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try

    End Function

    '' ''Find Valid Earn Leave For the Employee in the given Date
    Private Function FindValidEarnLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean
        ' Same contract as FindValidLeave, but for earned leave.
        Dim IsLeave As Boolean
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Leave available for the given date 
            IsLeave = Me.objFenrotoDataHalper.FindValidEarnLeave(pd, vEmpId)
            'Check Leave exists or not 
            If IsLeave = False Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : FindValidEarnLeave " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : FindValidEarnLeave :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try

    End Function

    '' ''Get the Attendace Status ID from the Status String
    Private Function GetAttendaceStatusID(ByVal vStatus As String) As Integer
        ' The holiday display flag is read from the database on every call. Only
        ' "PresentOnHoliday" depends on it.
        Dim vShowHolidays As Integer
        Dim vStatusID As Integer
        vShowHolidays = Me.objFenrotoDataHalper.GetHolidayShowFlag()
        vStatusID = Nothing

        Select Case vStatus
            Case "Present"
                Return 1
            Case "Absent"
                Return 2
            Case "OnLeave"
                Return 5
            Case "OnWorkOff"
                Return 3
            Case "HalfLeave"
                Return 1
            Case "OnHoliday"
                Return 4
            ' HalfLeave, Defaulter and PresentOnWorkOff all map to the same code as Present.
            Case "Defaulter"
                Return 1
            Case "AbsentHoliday"
                Return 2
            Case "PresentOnHoliday"
                If vShowHolidays = 1 Then
                    Return 6
                Else
                    Return 1
                End If
            Case "PresentOnWorkOff"
                Return 1
            ' Any status not listed, including Nothing, maps to the Absent code 2.
            Case Else
                Return 2
        End Select
    End Function

    Private Function GetEmpTransferDetails(ByVal vEmpId As Integer, ByVal vBranchId As Integer, ByVal vFromDate As Date, ByVal vToDate As Date) As Boolean
        Dim tblTransfer As New DataTable
        Try
            'Clear Error Flag and LOg
            ClearErrors()
            'Get the Transfer Details Details for the given date 
            tblTransfer = Me.objFenrotoDataHalper.GetEmpTransferDetails(vEmpId, vBranchId, vFromDate.ToString("yyyy-MM-dd"), vToDate.ToString("yyyy-MM-dd"))
            If tblTransfer Is Nothing Then
                'Get the Error Flag from Data Access Layer to Identify Database Exception occured or not
                If Me.objFenrotoDataHalper.ErrorFlag Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = Me.objFenrotoDataHalper.ErrorLog
                    Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetEmpTransferDetails " & "DB:-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(Me.vAccountId))
                End If
                Return False
            Else
                If tblTransfer.Rows.Count > 0 Then
                    ' Only the second column of the first row is used, with the time part dropped.
                    ' When no rows come back, TRDate keeps whatever value it had before.
                    TRDate = Convert.ToDateTime(tblTransfer.Rows(0).Item(1).ToString()).ToString("yyyy-MM-dd")
                End If
                Return True
            End If
        Catch ex As Exception
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            Me.objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetEmpTransferDetails:-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(Me.vAccountId))
            Return False
        End Try
    End Function

End Class

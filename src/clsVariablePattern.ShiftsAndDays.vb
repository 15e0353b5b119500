' Loads punch records and dates into shared instance state, then answers per-day questions about
' an employee's attendance. Those questions are which shift rows cover a date, which punches fall
' inside those shifts' windows, and whether the date is a holiday, weekly off day, valid shift day
' or leave day. Most methods call ClearErrors, query objFenrotoDataHalper, and on a sentinel
' result copy the helper's error into vErrorFlag and vErrorLog, so False alone cannot tell a
' failure from a plain no. FindTimeStamps reads tblTimeLog and, when set, rowAvailableShifts, so a
' loader and FindShifts should run first for the same date.
Partial Public Class clsVariablePattern

#Region "Functions in use"

    ''' <summary>
    ''' Loads the punches for EmpID on the calendar day of LastProTS. Only the yyyy-MM-dd part is
    ''' passed, so the time of day in LastProTS has no effect. Returns True whenever a table comes
    ''' back, even one with no rows.
    ''' </summary>
    Private Function GetEmpTimeLogForTraFPHW(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim LastProStartDate As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogByDateTraFPHW(EmpID, LastProTS.ToString("yyyy-MM-dd"), vBranchId)
            ' Nothing is the helper's failure or no-data result. Only when its ErrorFlag is set is
            ' the error copied and logged; otherwise False is returned with no error recorded
            ' here.
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTraFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmpTimeLogForTraFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads punches for vBranchId and vDUID keyed on the full LastProTS timestamp. It writes the
    ''' same tblTimeLog as the other loaders, so whichever loader ran last decides what
    ''' FindTimeStamps sees.
    ''' </summary>
    Private Function GetTimeLogForAxBranch(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranch(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranch DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranch:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetTimeLogForAxBranch but through the helper's FPPWD query; its result replaces
    ''' tblTimeLog.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFPPWD(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchFPPWD(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetTimeLogForAxBranch but through the helper's FP query; its result replaces
    ''' tblTimeLog.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFP(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchFP(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFP DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFP:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetTimeLogForAxBranch but through the helper's FPHW query; its result replaces
    ''' tblTimeLog.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFPHW(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchFPHW(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Asks the helper for the branch's start date and stores its date part in CurrentProcessDate.
    ''' The helper's 1900/01/01 value means no date, and in that case CurrentProcessDate keeps its
    ''' previous value.
    ''' </summary>
    Private Function SetProcessStartDate(ByVal vBranchId As Integer) As Boolean
        Try

            ClearErrors()
            Dim startdate As DateTime
            startdate = objFenrotoDataHalper.SetProcessStartDate(vBranchId)
            ' The string literal is converted to a date for the comparison. A returned 1900-01-01
            ' at midnight therefore matches, while a later time on that same day would not.
            If startdate = "1900/01/01" Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : SetProcessStartDate DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)

                End If
                Return False
            End If
            ' The Date property drops the time, e.g. a start at 07:30 becomes that same day at
            ' 00:00.
            CurrentProcessDate = startdate.Date()
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : SetProcessStartDate:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets DOJDate from the first cell of the first returned row, with the time dropped. If the
    ''' helper returns Nothing without an error flag, True is returned and DOJDate keeps its
    ''' previous value.
    ''' </summary>
    Private Function GetEmpDOJ(ByVal vEmpId As Integer) As Boolean
        Try
            ClearErrors()
            Dim tblDOJ As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
            If tblDOJ Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    ' Throwing reuses the Catch below, which records the error with a GetEmpDOJ
                    ' prefix. Unlike the other methods here, it does not log through objerr.
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            Else
                ' An empty table makes Rows(0) throw, and a cell that is not a date makes
                ' Convert.ToDateTime throw; both end in the Catch and return False.
                DOJDate = Convert.ToDateTime(tblDOJ.Rows(0).Item(0).ToString()).Date()
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpDOJ :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the branch's creation timestamp from the helper and, like SetProcessStartDate, writes
    ''' its date part to CurrentProcessDate. Whichever of the two runs last therefore sets that
    ''' field.
    ''' </summary>
    Private Function GetBranchCreatedTS(ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim startdate As DateTime
            startdate = objFenrotoDataHalper.GetBranchCretaedTS(vBranchId)
            If startdate = "1900/01/01" Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetBranchCreatedTS DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            CurrentProcessDate = startdate.Date()
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetBranchCreatedTS:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts the rows of tblShifts whose StartDate to EndDate range contains pd, both ends
    ''' inclusive, into rowAvailableShifts. On no match it returns False and leaves
    ''' rowAvailableShifts as it was.
    ''' </summary>
    Private Function FindShifts(ByVal pd As DateTime) As Boolean
        Try
            Dim coditionDay As String
            coditionDay = pd.DayOfWeek.ToString()
            ' DataTable.Select takes dates as #...# literals. Only pd's date part is written into
            ' the filter, so the time of day in pd plays no part in choosing shifts.
            Dim Filter = "StartDate <= #" & pd.ToString("yyyy-MM-dd") & "# AND EndDate >= #" & pd.ToString("yyyy-MM-dd") & "#"
            Dim drows = tblShifts.Select(Filter)
            If drows.Count > 0 Then
                rowAvailableShifts = tblShifts.Select(Filter)
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : FindShifts :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills ActiveTimeStamps with the punches that fall in any shift row's window for pd.
    ''' </summary>
    Private Function FindTimeStamps(ByVal pd As DateTime) As Boolean
        Dim ShInTime, ShOutTime As DateTime
        Dim ShPlusDay As Integer
        Dim ts As DateTime
        Try
            ' The list is cleared first, so it holds only punches for this pd. A punch inside two
            ' overlapping shift windows is added once for each window.
            ActiveTimeStamps.Clear()
            'Take InTime,OutTime and PULSDAy into Different variables

            If rowAvailableShifts Is Nothing = False Then
                For Each Shiftrow As DataRow In rowAvailableShifts

                    ' Only the Hour and Minute of InTime and OutTime are used. The window is built
                    ' by adding them to pd, so pd is expected at midnight and any time part in it
                    ' shifts both ends.
                    ShInTime = Shiftrow.Item("InTime")
                    ShOutTime = Shiftrow.Item("OutTime")
                    ShPlusDay = Shiftrow.Item("PlusDay")
                    Dim InTimeRange, OutTimeRange As DateTime

                    InTimeRange = pd
                    ' For account 232 the window is widened by InSlot minutes before the shift
                    ' start and OutSlot minutes after its end. For example, a 22:00 to 06:00 shift
                    ' with PlusDay 1, InSlot 15 and OutSlot 30 gives pd 21:45 to the next day
                    ' 06:30.
                    If vAccountId = 232 Then
                        ' System parameters are read again for every shift row. If several rows
                        ' come back, the last row's slots win; with none, both stay 0 and the
                        ' window is not widened.
                        Dim tblSysParams As DataTable = objFenrotoDataHalper.GetSysParams()
                        Dim vInSlot As Integer = 0, vOutSlot As Integer = 0
                        For Each drSysParam As DataRow In tblSysParams.Rows
                            vInSlot = Convert.ToInt32(drSysParam("InSlot"))
                            vOutSlot = Convert.ToInt32(drSysParam("OutSlot"))
                        Next

                        InTimeRange = InTimeRange.AddHours(ShInTime.Hour)
                        InTimeRange = InTimeRange.AddMinutes(ShInTime.Minute)


                        InTimeRange = InTimeRange.AddMinutes(-vInSlot)
                        ' PlusDay 1 moves the end to the following day for shifts that cross
                        ' midnight; any other value keeps the end on pd.
                        If ShPlusDay = 1 Then
                            OutTimeRange = pd.AddDays(1)
                        Else
                            OutTimeRange = pd
                        End If
                        OutTimeRange = OutTimeRange.AddHours(ShOutTime.Hour)
                        OutTimeRange = OutTimeRange.AddMinutes(ShOutTime.Minute)
                        OutTimeRange = OutTimeRange.AddMinutes(vOutSlot)

                    Else
                        ' Without slots the window is just the shift times, e.g. 09:00 to 18:00 on
                        ' pd.
                        InTimeRange = InTimeRange.AddHours(ShInTime.Hour)
                        InTimeRange = InTimeRange.AddMinutes(ShInTime.Minute)
                        If ShPlusDay = 1 Then
                            OutTimeRange = pd.AddDays(1)
                        Else
                            OutTimeRange = pd
                        End If
                        OutTimeRange = OutTimeRange.AddHours(ShOutTime.Hour)
                        OutTimeRange = OutTimeRange.AddMinutes(ShOutTime.Minute)
                    End If
                    'take inTime, OutTime and PulsDay into InTime Range,OutTime Range
                    'String format to For comparison
                    For Each vRow In tblTimeLog.Rows
                        ts = vRow.item("TimeStamp")
                        'Consider Timestamps for Current Shift in List  "ActiveTimeStamps"
                        If ts >= InTimeRange.ToString("yyyy-MM-dd HH:mm:ss") And ts <= OutTimeRange.ToString("yyyy-MM-dd HH:mm:ss") Then
                            ActiveTimeStamps.Add(ts)
                        End If
                    Next
                Next
            Else
                ' With no shift rows selected, every punch on pd's calendar day is taken, whatever
                ' its time.
                For Each vRow In tblTimeLog.Rows
                    ts = vRow.item("TimeStamp")
                    'Consider Timestamps for Current Shift in List  "ActiveTimeStamps"
                    If ts.Date = pd.Date Then
                        ActiveTimeStamps.Add(ts)
                    End If
                Next
            End If
            ' True means at least one punch was found. An error also returns False, but sets
            ' vErrorFlag.
            If ActiveTimeStamps.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : FindTimeStamps :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the helper's holiday answer for pd and EmpID. False means either not a holiday or a
    ''' failed lookup, which vErrorFlag tells apart.
    ''' </summary>
    Private Function CheckHoliday(ByVal pd As DateTime) As Boolean

        Try
            ClearErrors()
            Dim en As Boolean = objFenrotoDataHalper.CheckHoliday(pd, EmpID)
            If en = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : CheckHoliday DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : CheckHoliday :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the helper's answer on whether EmpID has a valid shift on pd.
    ''' </summary>
    Private Function CheckValidShift(ByVal pd As DateTime) As Boolean

        Try
            ClearErrors()
            Dim vAvl As Boolean = objFenrotoDataHalper.CheckValidShift(pd, EmpID)
            If vAvl = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    ' A helper failure is rethrown so the Catch records and logs it, and then
                    ' False is returned.
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Return vAvl
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : CheckValidShift :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Decides whether vFromDate's weekday is one of the branch's weekly off days. The helper
    ''' returns a string of one-digit codes in GetDayIndex numbering; for a Sunday the index is 1,
    ''' so "17" returns True while "26" does not.
    ''' </summary>
    Private Function CheckWeekdayHoliday(ByVal vFromDate As DateTime, ByVal vBranchId As Integer) As Boolean

        Dim vheading As String = String.Empty
        Try
            Dim vnth As String = getnthdays(vFromDate)
            ' The day name is the English DayOfWeek name, whatever the current culture, as
            ' GetDayIndex compares English names.
            Dim vdYofWk As String = vFromDate.DayOfWeek.ToString()
            Dim vCurrent As Integer = GetDayIndex(vdYofWk)
            Dim vHolData As String = objFenrotoDataHalper.CheckWeekdayHoliday(vBranchId)
            ' An empty code string means either no off days or a failed lookup. Both return False,
            ' and a failure is also logged.
            If vHolData = String.Empty Then
                If objFenrotoDataHalper.ErrorFlag Then

                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : CheckWeekdayHoliday DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return False
                End If
            End If

            ' Splits the string into single characters, so each day code must be exactly one
            ' digit.
            Dim aryDayCodes(vHolData.Length - 1) As String
            For t As Integer = 0 To vHolData.Length - 1
                aryDayCodes(t) = vHolData.Substring(t, 1)
            Next
            For Each vdaycode As String In aryDayCodes
                ' A character that is not a digit makes Convert.ToInt32 throw, which the Catch
                ' turns into False with the error recorded.
                Dim vholCode As Integer = Convert.ToInt32(vdaycode)
                If vholCode = vCurrent Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : CheckWeekdayHoliday :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps English day names to 1 for Sunday through 7 for Saturday, the numbering the weekday off
    ''' codes use. Any other name falls through and returns 0, the Integer default.
    ''' </summary>
    Private Function GetDayIndex(ByVal vDayName) As Integer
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
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Maps day names to 0 for Sunday through 6 for Saturday, the same numbers as .NET's DayOfWeek.
    ''' An unknown name also returns 0, so it cannot be told apart from Sunday.
    ''' </summary>
    Private Function GetReDayIndex(ByVal vDayName As String) As Integer
        Select Case vDayName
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
            Case "Sunday"
                Return 0
            Case Else
        End Select
    End Function
    ''' <summary>
    ''' Names the week of the month in seven-day blocks by day number. For example, day 15 falls in
    ''' 15 To 21 and gives "Third", and days 29 to 31 give "Fifth".
    ''' </summary>
    Private Function getnthdays(ByVal vdate As DateTime) As String
        Try
            Select Case vdate.Day
                Case 1 To 7
                    Return "First"
                Case 8 To 14
                    Return "Second"
                Case 15 To 21
                    Return "Third"
                Case 22 To 28
                    Return "Fourth"
                Case 29 To 31
                    Return "Fifth"
                Case Else
            End Select
        Catch ex As Exception
            objerr.GetErrorMessage("Variable Class : Function : getnthdays :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)

        End Try
    End Function

    ''' <summary>
    ''' Returns the helper's answer on whether vEmpId has a valid leave on pd. False means either no
    ''' leave or a failed lookup, which vErrorFlag tells apart.
    ''' </summary>
    Private Function FindValidLeave(ByVal pd As DateTime, ByVal vEmpId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vLeave As Boolean = objFenrotoDataHalper.FindValidLeave(pd, vEmpId)
            If vLeave = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : FindValidLeave DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : FindValidLeave :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as FindValidLeave, but through the helper's earned-leave check.
    ''' </summary>
    Private Function FindValidEarnLeave(ByVal pd As DateTime, ByVal vEmpId As Integer) As Boolean
        Try
            ClearErrors()
            Dim vLeave As Boolean = objFenrotoDataHalper.FindValidEarnLeave(pd, vEmpId)
            If vLeave = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : FindValidEarnLeave DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : FindValidEarnLeave :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
#End Region

End Class

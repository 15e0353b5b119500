' Loads the time-log rows, process start date and holiday settings that attendance processing
' works from, and turns them into per-day shift and timestamp data. Each loader calls
' objFenrotoDataHalper, stores the result in a shared field (tblTimeLog or CurrentProcessDate) and
' returns a Boolean; when the helper reports a fault, the loader copies its ErrorFlag and ErrorLog
' into vErrorFlag and vErrorLog and logs through objerr. FindShifts has to run before
' FindTimeStamps because it fills rowAvailableShifts. One of the time-log loaders must also have
' filled tblTimeLog, since FindTimeStamps reads every row of it. The holiday checks and day
' helpers answer per-date questions: a dated holiday per employee, a weekly holiday per branch
' given as a string of day digits, and day-of-week and week-of-month mappings.
Imports ErrorHandler
Imports ErrorHandler.ErrorHandlerClass
Imports TimeManager.AttendanceProcess.FENROTODataHelper
Imports TimeManager.AttendanceProcess.DbHelper
Imports TimeManager.Email.EmailNotification
Imports TimeManager.Shifts

Partial Public Class clsVisiblilityProcess

#Region "Objects/variables"

#End Region

    ''' <summary>
    ''' Loads the shared tblTimeLog with the current employee's (EmpID) log rows for the branch,
    ''' starting from LastProTS. A Nothing result always gives False, but it counts as a database
    ''' error only when objFenrotoDataHalper.ErrorFlag is set. An exception also gives False,
    ''' because that is the Boolean default, and sets vErrorFlag. Every other time-log loader below
    ''' keeps this same contract.
    ''' </summary>
    Private Function GetEmpTimeLogForLastTR(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ' Clearing first makes vErrorFlag reflect only this call, so a caller can tell "no
            ' rows" (False, flag clear) from "failed" (False, flag set).
            ClearErrors()
            ' The assignment happens even when the helper returns Nothing, so a False return
            ' leaves no earlier table behind for FindTimeStamps to reuse.
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogForLastTR(EmpID, LastProTS, vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmpTimeLogForLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTimeLogForLastTR :" & ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess Class : Function : GetEmpTimeLogForLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetEmpTimeLogForLastTR, using the helper's per-employee FPPWD query for
    ''' EmpID, LastProTS and the branch.
    ''' </summary>
    Private Function GetEmpTimeLogForLastTRFPPWD(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogForLastTRFPPWD(EmpID, LastProTS, vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess : Function : GetEmpTimeLogForLastTRFPPWD DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpTimeLogForLastTRFPPWD :" & ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess Class : Function : GetEmpTimeLogForLastTRFPPWD:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetEmpTimeLogForLastTR, using the helper's per-employee FP query.
    ''' </summary>
    Private Function GetEmpTimeLogForLastTRFP(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtRejectTimeStamp As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogForLastTRFP(EmpID, LastProTS, vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess Class : Function : GetEmpTimeLogForLastTRFP DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess Class : Function : GetEmpTimeLogForLastTRFP:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetEmpTimeLogForLastTR, using the helper's per-employee FPHW query.
    ''' </summary>
    Private Function GetEmpTimeLogForLastTRFPHW(ByVal LastProTS As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtRejectTimeStamp As DateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            tblTimeLog = objFenrotoDataHalper.GetEmpTimeLogForLastTRFPHW(EmpID, LastProTS, vBranchId)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisibilityProcess Class : Function : GetEmpTimeLogForLastTRFPHW DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisibilityProcess Class : Function : GetEmpTimeLogForLastTRFPHW:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

    ''' <summary>
    ''' Branch-wide loader: the helper is given LastProTS, the branch and vDUID but no EmpID, so the
    ''' rows can cover more than one employee. EmpID appears only in the logged error text.
    ''' </summary>
    Private Function GetTimeLogForAxBranch(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranch(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTimeLogForAxBranch DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTimeLogForAxBranch:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Branch-wide LastTr variant with the same arguments and contract as GetTimeLogForAxBranch.
    ''' </summary>
    Private Function GetTimeLogForAxBranchLastTR(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchLastTr(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTimeLogForAxBranchLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTimeLogForAxBranchLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Branch-wide FPPWD LastTr variant with the same arguments and contract as
    ''' GetTimeLogForAxBranch.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFPPWDLastTR(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchFPPWDLastTr(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTimeLogForAxBranchFPPWDLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTimeLogForAxBranchFPPWDLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Branch-wide FP variant with the same arguments and contract as GetTimeLogForAxBranch.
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
        End Try
    End Function
    ''' <summary>
    ''' Branch-wide FP LastTR variant with the same arguments and contract as GetTimeLogForAxBranch.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFPLastTR(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchFPLastTR(LastProTS, vBranchId, vDUID)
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
        End Try
    End Function
    ''' <summary>
    ''' Branch-wide FPHW LastTR variant with the same arguments and contract as
    ''' GetTimeLogForAxBranch.
    ''' </summary>
    Private Function GetTimeLogForAxBranchFPHWLastTR(ByVal LastProTS As DateTime, ByVal vBranchId As Integer, ByVal vDUID As Integer) As Boolean
        Try
            ClearErrors()
            tblTimeLog = objFenrotoDataHalper.GetTimeLogForAxBranchFPHWLastTR(LastProTS, vBranchId, vDUID)
            If tblTimeLog Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFPHWLastTR DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetTimeLogForAxBranchFPHWLastTR:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

    ''' <summary>
    ''' Sets CurrentProcessDate from the helper's start date for the branch. The helper signals "no
    ''' value" with the 1900/01/01 date, and then the function returns False without touching
    ''' CurrentProcessDate; the helper's ErrorFlag decides whether that outcome is also logged as an
    ''' error.
    ''' </summary>
    Private Function SetProcessStartDate(ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtTemp As DateTime = objFenrotoDataHalper.SetProcessStartDate(vBranchId)
            If dtTemp = CDate("1900/01/01") Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : SetProcessStartDate DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Only the date part is kept, so a returned 08:30 timestamp becomes midnight of the
            ' same day, and processing starts from whole days.
            CurrentProcessDate = dtTemp.Date
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : SetProcessStartDate:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same 1900/01/01 "no value" rule as SetProcessStartDate and writes the same
    ''' CurrentProcessDate field, so whichever of the two runs last decides the date used.
    ''' </summary>
    Private Function GetBranchCreatedTS(ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtTemp As DateTime = objFenrotoDataHalper.GetBranchCretaedTS(vBranchId)
            If dtTemp = CDate("1900/01/01") Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetBranchCreatedTS DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            CurrentProcessDate = dtTemp.Date
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetBranchCreatedTS:-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

#Region "TimeAttendance"

    ''' <summary>
    ''' Chooses the shift rows from tblShifts whose StartDate–EndDate range contains pd. It returns
    ''' True and fills rowAvailableShifts when at least one row matches, and returns False
    ''' otherwise, including when an exception occurs.
    ''' </summary>
    Private Function FindShifts(ByVal pd As DateTime) As Boolean
        Try
            Dim p1 As String = pd.DayOfWeek.ToString()
            ' The filter uses DataTable.Select date literals in #yyyy-MM-dd# form, so the time of
            ' pd is dropped and both ends are inclusive. For example, a shift ending on pd's own
            ' day still matches. The string passed to If is never Nothing, so the filter is always
            ' this range expression.
            Dim f1 As String = If("StartDate <= " & "#" & pd.ToString("yyyy-MM-dd") & "# AND " & "EndDate >= " & "#" & pd.ToString("yyyy-MM-dd") & "#", "")
            Dim dataRows1 As DataRow() = tblShifts.Select(f1)

            If dataRows1.Count > 0 Then
                ' When nothing matches, rowAvailableShifts is not reset and still holds the rows
                ' from the previous successful call.
                rowAvailableShifts = tblShifts.Select(f1)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : FindShifts :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds ActiveTimeStamps from every TimeStamp in tblTimeLog for day pd, and returns True
    ''' only if at least one timestamp was collected. It needs tblTimeLog to be loaded; if
    ''' tblTimeLog is Nothing or a TimeStamp cannot convert with CDate, the exception is caught,
    ''' vErrorFlag is set and the result is False.
    ''' </summary>
    Private Function FindTimeStamps(ByVal pd As DateTime) As Boolean
        Dim intime, outtime As DateTime
        Dim plusDay As Integer
        Try
            ' Clearing first makes the list hold only this call's timestamps, never ones left from
            ' an earlier day.
            ActiveTimeStamps.Clear()
            If Not rowAvailableShifts Is Nothing Then
                ' Each row overwrites intime, outtime and plusDay, so when several shifts matched,
                ' only the last row's times remain.
                For Each row In rowAvailableShifts
                    intime = CDate(row("InTime"))
                    outtime = CDate(row("OutTime"))
                    ' A PlusDay of 1 marks a shift whose out time falls on the following day.
                    plusDay = CInt(row("PlusDay"))
                Next
                ' The shift window is pd plus the in time's hours and minutes. For example, InTime
                ' 22:00, OutTime 06:00 and PlusDay 1 give a start of pd 22:00 and an end of pd+1
                ' 06:00. With PlusDay 0 and 09:00–17:00, both ends fall on pd.
                Dim sdate As DateTime = pd
                sdate = sdate.AddHours(intime.Hour)
                sdate = sdate.AddMinutes(intime.Minute)
                Dim edate As DateTime

                If plusDay = 1 Then
                    edate = pd.AddDays(1)
                Else
                    edate = pd
                End If

                edate = edate.AddHours(outtime.Hour)
                edate = edate.AddMinutes(outtime.Minute)

                ' Every row is added as it stands; the loop compares no timestamp with the window.
                For Each item In tblTimeLog.Rows

                    Dim t As DateTime = CDate(item.item("TimeStamp"))
                    ActiveTimeStamps.Add(t)

                Next

            Else

                ' Without shift rows, the same full copy of tblTimeLog timestamps is taken.
                For Each item In tblTimeLog.Rows

                    Dim t As DateTime = CDate(item.item("TimeStamp"))
                    ActiveTimeStamps.Add(t)

                Next

            End If

            If ActiveTimeStamps.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : FindTimeStamps :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

#End Region

#Region "COMMON HELPER FOR BOTH TA"

    ''' <summary>
    ''' Asks the helper whether pd is a holiday for EmpID. It returns True only on a positive
    ''' answer. A False result can mean "not a holiday" or "lookup failed", and vErrorFlag, cleared
    ''' at the start of each call, tells the two apart.
    ''' </summary>
    Private Function CheckHoliday(ByVal pd As DateTime) As Boolean
        Try
            ClearErrors()
            Dim dateFlag As Boolean = objFenrotoDataHalper.CheckHoliday(pd, EmpID)
            If dateFlag = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : CheckHoliday DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : CheckHoliday :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether vFromDate falls on one of the branch's weekly holidays. The helper returns
    ''' these as a string of single digits that use GetDayIndex numbering, Sunday 1 to Saturday 7;
    ''' for example, "17" marks Sunday and Saturday, so a Saturday gives True and a Monday gives
    ''' False.
    ''' </summary>
    Private Function CheckWeekdayHoliday(vFromDate As DateTime, vBranchId As Integer) As Boolean
        Dim strWeekHoliDays As String = String.Empty
        Dim vDayName As String
        Dim vDayNumber As String
        Try
            vDayNumber = getnthdays(vFromDate)

            ' The day name is the English DayOfWeek name, whatever the current culture, as
            ' GetDayIndex compares English names.
            vDayName = vFromDate.DayOfWeek.ToString()
            ' DayIndex is 1–7 here, because DayOfWeek.ToString always yields one of the seven
            ' names GetDayIndex matches.
            Dim DayIndex As Integer = GetDayIndex(vDayName)

            strWeekHoliDays = objFenrotoDataHalper.CheckWeekdayHoliday(vBranchId)
            ' An empty string means either that the branch has no weekly holiday or that the
            ' lookup failed. Both return False, and only the failure sets vErrorFlag.
            If strWeekHoliDays = String.Empty Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : CheckWeekdayHoliday DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Return False
                End If
            Else
                ' A VB array bound is its upper index, so this array has Length + 1 slots and its
                ' last slot stays Nothing.
                Dim vbranchWeekName(strWeekHoliDays.Length) As String
                For i As Integer = 0 To strWeekHoliDays.Length - 1
                    vbranchWeekName(i) = strWeekHoliDays.Substring(i, 1)
                Next


                For Each i In vbranchWeekName
                    ' Each slot holds one character. A digit converts to its value, the Nothing
                    ' slot converts to 0 (which matches no DayIndex), and a non-digit raises
                    ' FormatException, which the Catch turns into False with vErrorFlag set.
                    Dim ndayid As Integer = Convert.ToInt32(i)

                    If ndayid = DayIndex Then
                        Return True
                    End If
                Next

                Return False

            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : CheckWeekdayHoliday :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Function

    ''' <summary>
    ''' Numbers the English day names Sunday 1 through Saturday 7, which equals the .NET DayOfWeek
    ''' value plus one. Any other input matches no case and returns the Integer default 0.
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

        End Select

    End Function

    ''' <summary>
    ''' Numbers the English day names Sunday 0 through Saturday 6, the same values as the .NET
    ''' DayOfWeek enum. Any other name falls through to the Integer default 0, the same value that
    ''' Sunday gets.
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

        End Select
    End Function

    ''' <summary>
    ''' Names the week of the month that vdate's day falls in, counted in blocks of seven days from
    ''' the 1st. For example, day 15 gives "Third".
    ''' </summary>
    Private Function getnthdays(ByVal vdate As Date) As String
        Dim nthday As String
        Try
            Select Case vdate.Day
                Case 1, 2, 3, 4, 5, 6, 7
                    nthday = "First"
                Case 8, 9, 10, 11, 12, 13, 14
                    nthday = "Second"
                Case 15, 16, 17, 18, 19, 20, 21
                    nthday = "Third"
                Case 22, 23, 24, 25, 26, 27, 28
                    nthday = "Fourth"
                ' Days 29–31 form a short fifth block, so in a 28-day month no date ever gets
                ' "Fifth".
                Case 29, 30, 31
                    nthday = "Fifth"
            End Select

        Catch ex As Exception
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : getnthdays :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
        ' Date.Day is always between 1 and 31, so one of the cases always assigns nthday before it
        ' is returned.
        Return nthday
    End Function

#End Region


End Class

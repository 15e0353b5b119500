' Computes and stores per-attendance worked hours for a shift, and holds the helpers that lookup
' shift names, deduction rules and week boundaries, and that raise late/early attendance
' notifications. Most methods report failure the same way: they set the shared vErrorFlag and
' vErrorLog fields and return False, Nothing or an empty string rather than throwing to the
' caller. StoreEmpTotalHours walks the employee hour rows, applies break rules chosen by MBFlag,
' IsDefault and vAccountId, and adds each row into the shared TotalBasicHours before inserting or
' updating the stored totals. getNotify builds a message from an attendance flag, skips work when
' an action is already recorded, and otherwise chains notification creation, id lookup, optional
' email and action storage.
Imports System.Data.SqlClient
Imports System.Math

Imports Basic_Details_ESS.AttendanceProcess
Imports TimeManager.LeaveProcess
Imports KZMonthlyShift = NmblManager.Monthlyshift
Imports Employee = TimeManager.EmployeeProcess.clsEmployee
Imports KzCompanyHoliday = TimeManager.Leave.clsCompanyHoliday
Imports KZBranch = TimeManager.JobRole.Branch
Imports System.Data
Imports TimeManager.UserPreference

Partial Public Class clsShiftTotalHoursProcess

    ''' <summary>
    ''' The result depends only on vTotalHM: it is multiplied by 5.6, divided by 60, then by 52,
    ''' rounding to three decimals at each step. For example, 600 gives 3360, then 56, then 1.077.
    ''' </summary>
    Private Function CalcEarnHour(ByVal vTotalHM As Integer, ByVal vELPersentage As Double) As Double
        Dim vTotalLeaveMin As Double = Round(vTotalHM * 5.6, 3)
        Dim vTotalLeaveHour As Double = Round(vTotalLeaveMin / 60, 3)
        Dim vTotalEarnHours As Double = Round(vTotalLeaveHour / 52, 3)
        Return vTotalEarnHours
    End Function

    ''' <summary>
    ''' Only the Hours and Minutes parts of the span are used, so whole days and seconds are
    ''' dropped; 08:15 to 17:45 gives 570, and a 26h30m span gives 150. Passing the span through a
    ''' 1900-01-01 date wraps negative spans into the day: 10:00 to 09:00 lands on 23:00 of the
    ''' previous day and returns 1380.
    ''' </summary>
    Private Function CalulateHours(ByVal InTime As Date, ByVal OutTime As Date) As Integer
        Dim vDate As Date = New Date(1900, 1, 1, 0, 0, 0)

        Dim i As TimeSpan = OutTime.Subtract(InTime)
        vDate = vDate.AddHours(i.Hours)
        vDate = vDate.AddMinutes(i.Minutes)

        Dim vTimeSpan As TimeSpan = New TimeSpan(vDate.Ticks)
        Dim vTotalMinutes As Integer = 0
        Dim vHours As Integer = vTimeSpan.Hours

        If vHours > 0 Then
            vTotalMinutes = 60 * vHours
        End If

        vTotalMinutes = vTotalMinutes + vTimeSpan.Minutes

        Return vTotalMinutes
    End Function

    ''' <summary>
    ''' On success this returns the Name of the last row, or an empty string when the table has no
    ''' rows. A Nothing table is turned into an exception that is caught locally, so the caller also
    ''' gets an empty string and must check vErrorFlag to tell an error apart from a shift that has
    ''' no rows.
    ''' </summary>
    Private Function GetShiftName(ByVal vShiftId As Integer) As String
        Dim vtblShift As Data.DataTable
        Try
            ClearErrors()
            vtblShift = ObjShift.GetShiftInfo(vShiftId)
            If vtblShift Is Nothing Then
                Throw New Exception(ObjShift.ErrorLog)
            Else

                Dim vShiftName As String = String.Empty
                For Each pRow As Data.DataRow In vtblShift.Rows
                    vShiftName = pRow.Item("Name")
                Next

                Return vShiftName
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShiftName :" & ex.Message()
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A rule id of 0 means either that the helper failed, shown by its ErrorFlag, or that the
    ''' shift has no rule of its own, in which case the default rule table is used. Nothing is
    ''' returned for a failure, and also for a missing table when the helper reports no error, in
    ''' which case vErrorFlag is left as ClearErrors set it.
    ''' </summary>
    Private Function GetDeductionRuleDetails(ByVal vShiftId As Integer) As Data.DataTable
        Dim tblDeductionRule As Data.DataTable
        Try
            ClearErrors()
            Dim vDeductionRuleId As Integer = objFenrotoDataHalper.GetShDeductionRuleId(vShiftId)

            If vDeductionRuleId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    Return Nothing
                Else
                    tblDeductionRule = objFenrotoDataHalper.GetDefaultDeRule()
                    If tblDeductionRule Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return Nothing
                    End If
                End If
            Else
                tblDeductionRule = objFenrotoDataHalper.GetShiftDeductionRule(vDeductionRuleId)
                If tblDeductionRule Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return Nothing
                End If
            End If

            Return tblDeductionRule
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetDeductionRuleDetails :" & ex.Message()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' For each hour row, the method adjusts break and deducted values, adds the row to
    ''' TotalBasicHours, and then inserts or updates the stored totals keyed by AttRegId and
    ''' BranchId. It stops at the first failure and returns False, so rows already written stay
    ''' written and TotalBasicHours holds only the rows processed up to that point.
    ''' </summary>
    Private Function StoreEmpTotalHours(ByVal tblEmpHours As Data.DataTable, ByVal vEmpId As Integer) As Boolean
        Try
            Dim tblDeductionRule = objFenrotoDataHalper.GetUnPaidBreak
            ' Without an unpaid-break table nothing is stored, and the method reports
            ' failure.
            If tblDeductionRule Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If

            ' The reset makes TotalBasicHours reflect only the rows of this call, not earlier
            ' calls.
            TotalBasicHours = 0

            For Each pRow As Data.DataRow In tblEmpHours.Rows
                Dim vAttRegID As Integer = Convert.ToInt32(pRow.Item("AttRegId"))
                Dim vBranchID As Integer = Convert.ToInt32(pRow.Item("BranchId"))
                Dim vTotalHours As Double = Convert.ToDouble(pRow.Item("TotalHours"))
                Dim vLateDeMin As Double = Convert.ToDouble(pRow.Item("LateDeMin"))
                Dim vEarlyDeMin As Double = Convert.ToDouble(pRow.Item("EarlyDeMin"))
                Dim vDeductedHours As Double = Convert.ToDouble(pRow.Item("DeductionHour"))
                Dim vBreakHours As Double = Convert.ToDouble(pRow.Item("BreakHours"))
                Dim vIsDefault As Integer = Convert.ToInt32(pRow.Item("IsDefault"))
                Dim vJRID As Integer = Convert.ToInt32(pRow.Item("JrId"))
                Dim vIgnorBreak As Integer = Convert.ToInt32(pRow.Item("IgnorBreak"))
                Dim vMBFlag As Integer = Convert.ToInt32(pRow.Item("MBFlag"))
                Dim vMBreakmin As Integer = Convert.ToInt32(pRow.Item("MBreakmin"))

                ' With MBFlag 1 the break becomes the larger of BreakHours and MBreakmin. For
                ' non-default rows it is then taken off the deducted value unless IgnorBreak is 1,
                ' which zeroes the stored break instead. For example, a break of 20 with MBreakmin
                ' 30 becomes 30, and 480 deducted becomes 450.
                If vMBFlag = 1 Then

                    If vBreakHours > vMBreakmin Then
                        vBreakHours = vBreakHours
                    Else
                        vBreakHours = vMBreakmin
                    End If

                    If vIsDefault = 0 Then
                        If vIgnorBreak = 0 Then
                            vDeductedHours = vDeductedHours - vBreakHours
                        ElseIf vIgnorBreak = 1 Then
                            vBreakHours = 0
                        End If
                    End If

                ElseIf vMBFlag = 2 Then

                    ' MBFlag 2 picks the unpaid break from an age and hours band. A DOB of
                    ' 1900-01-01 only throws when the helper flags an error; otherwise that date
                    ' is used as the birth date.
                    Dim vDob As Date = objFenrotoDataHalper.GetEmpDOB(vEmpId)
                    If vDob.ToString("yyyy-MM-dd") = "1900-01-01" Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    ' check today is birthday
                    Dim vEmpAge As Integer = 0
                    ' On the birthday itself, one day is added to the span before dividing by
                    ' 365.25, so the floor reaches the new age that day. For example, 3652 days
                    ' gives 9.998 and floors to 9, while 3653 gives 10.001 and floors to 10. Age
                    ' is measured from the current clock, not from the attendance date.
                    If Now.ToString("dd-MM") = Convert.ToDateTime(vDob).ToString("dd-MM") Then
                        vEmpAge = Math.Floor((Now.Subtract(Convert.ToDateTime(vDob)).TotalDays + 1) / 365.25)
                    Else
                        vEmpAge = Math.Floor(Now.Subtract(Convert.ToDateTime(vDob)).TotalDays / 365.25)
                    End If

                    Dim vSerchCrit As String = String.Empty
                    If vIsDefault = 0 Then
                        ' Non-default rows are matched on deducted hours and default rows on total
                        ' hours. For example, age 30 with 7.5 hours gives "FromAge <= 30 and ToAge
                        ' >=30 and FromEmpHours <=7.5 and ToEmpHours >=7.5".
                        vSerchCrit = "FromAge <= " & vEmpAge & " and ToAge >=" & vEmpAge & " and FromEmpHours <=" & vDeductedHours & " and ToEmpHours >=" & vDeductedHours
                    Else
                        vSerchCrit = "FromAge <= " & vEmpAge & " and ToAge >=" & vEmpAge & " and FromEmpHours <=" & vTotalHours & " and ToEmpHours >=" & vTotalHours
                    End If
                    Dim rowes = tblDeductionRule.Select(vSerchCrit)

                    Dim vUnPaidMin As Double = 0
                    If rowes.Length > 0 Then
                        ' When several bands match, the last row's UnPaid wins; when none match,
                        ' the unpaid value stays 0.
                        For Each row As Data.DataRow In rowes
                            vUnPaidMin = Convert.ToDouble(row("UnPaid").ToString())
                        Next
                    End If

                    Dim vNewUnPaidMin As Double = 0
                    ' The break becomes the larger of the recorded break and the band's unpaid
                    ' value, so the band only ever raises it.
                    If vBreakHours > vUnPaidMin Then
                        vBreakHours = vBreakHours
                    Else
                        vBreakHours = vUnPaidMin
                    End If

                    ' For non-default rows, the listed accounts honour IgnorBreak, and every other
                    ' account always subtracts the break. For default rows, account 236 subtracts
                    ' the break from total hours, the listed accounts zero the break, and all
                    ' others leave both values unchanged.
                    If vIsDefault = 0 Then

                        If vAccountId = 250 Or vAccountId = 253 Or vAccountId = 232 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then

                            If vIgnorBreak = 0 Then
                                vDeductedHours = vDeductedHours - vBreakHours
                            ElseIf vIgnorBreak = 1 Then
                                vBreakHours = 0
                            End If
                        Else
                            vDeductedHours = vDeductedHours - vBreakHours
                        End If
                    Else
                        If vAccountId = 236 Then
                            vTotalHours = vTotalHours - vBreakHours
                        ElseIf vAccountId = 250 Or vAccountId = 253 Or vAccountId = 232 Or vAccountId = 266 Or vAccountId = 264 Or vAccountId = 267 Then
                            vBreakHours = 0
                        End If
                    End If

                Else
                    ' Any other MBFlag subtracts the recorded break from non-default rows with no
                    ' minimum applied and without consulting IgnorBreak.
                    If vIsDefault = 0 Then
                        vDeductedHours = vDeductedHours - vBreakHours

                    End If

                End If

                ' update TotalHours
                If vIsDefault = 0 Then
                    ' Non-default rows add their break-adjusted deducted hours to the running
                    ' total, and default rows add total hours, matching which value the break
                    ' rules changed.
                    TotalBasicHours += vDeductedHours
                Else
                    TotalBasicHours += vTotalHours
                End If


                ' store total hours
                Dim tblDetails = objFenrotoDataHalper.CheckShAttBIdAvail(vAttRegID, vBranchID)
                ' A Nothing table means failure. An empty table means no stored record yet, so one
                ' is inserted. Otherwise each existing record is added onto the computed values
                ' and written back with an update.
                If tblDetails Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                If tblDetails.Rows.Count = 0 Then
                    Dim vResult = objFenrotoDataHalper.InsertShAttToalHours(vAttRegID, vBranchID, vTotalHours, vLateDeMin, vEarlyDeMin, vDeductedHours, vBreakHours, vIsDefault)
                    If vResult = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                Else

                    For Each vDetailRow As Data.DataRow In tblDetails.Rows
                        Dim vRowAttRegId As Integer = Convert.ToInt32(vDetailRow.Item("AttRegId"))
                        Dim vBrId As Integer = Convert.ToInt32(vDetailRow.Item("BranchId"))
                        Dim vActHours As Double = Convert.ToDouble(vDetailRow.Item("ActualHours"))
                        Dim vEarlyDeHours As Double = Convert.ToDouble(vDetailRow.Item("EarlyDeHours"))
                        Dim vLateDeHours As Double = Convert.ToDouble(vDetailRow.Item("LateDeHours"))
                        Dim vDeHours As Double = Convert.ToDouble(vDetailRow.Item("DeductedHour"))
                        Dim vBrkHours As Double = Convert.ToDouble(vDetailRow.Item("BreakHours"))

                        ' Sums carry over between detail rows, because each row is added to values
                        ' that already include the earlier rows. For example, computed total 4
                        ' with stored rows of 3 and 2 updates to 7 and then 9.
                        vTotalHours = vTotalHours + vActHours
                        vLateDeMin = vLateDeMin + vLateDeHours
                        vEarlyDeMin = vEarlyDeMin + vEarlyDeHours
                        vDeductedHours = vDeductedHours + vDeHours
                        vBreakHours = vBreakHours + vBrkHours

                        Dim vResult = objFenrotoDataHalper.UpdateShAttTotalHours(vAttRegID, vBranchID, vTotalHours, vLateDeMin, vEarlyDeMin, vDeductedHours, vBreakHours, vIsDefault)
                        If vResult = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    Next
                End If
            Next

            Return True

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftTotalHoursProcess  -->  StoreEmpTotalHours :" & ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This returns the latest date on or before ProcDate whose DayOfWeek index (Sunday = 0) equals
    ''' vDayIndex, keeping ProcDate's time of day. For example, ProcDate on a Wednesday (3) with
    ''' vDayIndex 5 gives 3 + 7 - 5 = 5 days back, the previous Friday; the same weekday returns
    ''' ProcDate itself.
    ''' </summary>
    Private Function GetEndDateOfWeek(ByVal vDayIndex As Integer, ByVal ProcDate As Date) As Date
        Dim vIndex As Integer = ProcDate.DayOfWeek
        If vIndex < vDayIndex Then
            vIndex = vIndex + 7
        End If

        Dim vDay As Date
        Dim vDiffDay = vIndex - vDayIndex
        vDay = ProcDate.AddDays(-vDiffDay)
        Return vDay
    End Function

    ''' <summary>
    ''' The values follow DayOfWeek numbering, so the result can be passed straight to
    ''' GetEndDateOfWeek. Matching is exact and case-sensitive; any other string falls through and
    ''' returns 0, the same value as Sunday.
    ''' </summary>
    Private Function GetDayIndex(ByVal vDayName As String) As Integer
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
    ''' vAttFlag 1, 3, 7, 9 and 11 build a message and an action id one higher than the flag. Any
    ''' other flag leaves the message empty and the action id 0, though flag 5 still reaches the
    ''' action-storing step. Returns True when an action already exists or all steps succeed, and
    ''' False after logging any thrown error.
    ''' </summary>
    Public Function getNotify(vAttRegId As Integer, vEmpID As Integer, vEmpName As String,
                                      vEmpcode As String, vBranchName As String, vBranchCode As String, vAttDate As Date, URLType As String, vREmpId As Integer, vAttFlag As Integer, vBranchId As Integer, vEmail As String, vDeTime As Date) As Boolean
        Try
            Dim vURL = objCommon.GetActionURL(URLType)
            ' An empty action URL stops the method, using the common helper's error text as the
            ' message.
            If vURL = "" Then
                Throw New Exception(objCommon.ErrorLog)
            End If

            Dim vMessage As String = String.Empty
            Dim vActionId As Integer = 0
            Dim vAttFlagDesc As String = String.Empty
            If vAttFlag = 1 Then
                vActionId = 2
                If vAccountId = 232 Then
                    ' For account 232 every late/early message includes the vDeTime clock time as
                    ' HH:mm; other accounts show only the date.
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked in late at " & CDate(vDeTime).ToString("HH:mm") & " on " & vAttDate.ToString("dd-MM-yyyy")
                Else
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked in late " & vAttDate.ToString("dd-MM-yyyy")
                End If

                vAttFlagDesc = "Clocked in Late"
            End If
            If vAttFlag = 3 Then
                vActionId = 4
                If vAccountId = 232 Then
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked out Early at " & CDate(vDeTime).ToString("HH:mm") & " on " & vAttDate.ToString("dd-MM-yyyy")
                Else
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked out Early " & vAttDate.ToString("dd-MM-yyyy")
                End If

                vAttFlagDesc = "Clocked out Early"
            End If
            If vAttFlag = 7 Then
                vActionId = 8
                If vAccountId = 232 Then
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked in Early at " & CDate(vDeTime).ToString("HH:mm") & " on " & vAttDate.ToString("dd-MM-yyyy")
                Else
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked in Early " & vAttDate.ToString("dd-MM-yyyy")
                End If

                vAttFlagDesc = "Clocked in Early"
            End If
            If vAttFlag = 9 Then
                vActionId = 10
                If vAccountId = 232 Then
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked out Late at " & CDate(vDeTime).ToString("HH:mm") & " on " & vAttDate.ToString("dd-MM-yyyy")
                Else
                    vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked out Late " & vAttDate.ToString("dd-MM-yyyy")
                End If
                vAttFlagDesc = "Clocked out Late"
            End If
            If vAttFlag = 11 Then
                vActionId = 12
                vMessage = vEmpName & "(" & vEmpcode & ") From " & vBranchName & "(" & vBranchCode & ") has clocked in without Shift " & vAttDate.ToString("dd-MM-yyyy")
                vAttFlagDesc = "Clocked in without Shift"
            End If

            ' check notification
            Dim vResult = objFenrotoDataHalper.CheckLateEarlyActionExits(vAttRegId, vEmpID, vAttFlag, vActionId)
            ' False means no action is recorded yet, unless the helper flagged an error, which is
            ' thrown. A True result skips all the work below and still returns True, so repeated
            ' calls for the same registration and flag add nothing.
            If vResult = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            If vResult = False Then
                ' One timestamp is captured and its string reused in AddNotifications, GetNotiId
                ' and StoreLateEarlyAction, so the id lookup searches on exactly the values that
                ' were inserted.
                Dim vClock As Date = Now
                Dim vCurDateTime As New DateTime(vClock.Year, vClock.Month, vClock.Day, vClock.Hour, vClock.Minute, vClock.Second)
                ' The parameters start with "&", so the action URL is expected to already carry a
                ' query string.
                vURL = vURL & "&EmpId=" & vREmpId & "&Bid=" & vBranchId & "&AttDate=" & vAttDate.ToString("dd-MM-yyyy")
                Dim vRet = objNoty.AddNotifications(vURL, vMessage, vREmpId, vEmpID, 1, "RAttendance", vAttRegId, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
                If vRet = False Then
                    Throw New Exception(objNoty.ErrorLog)
                Else
                    Dim vNotyId = objNoty.GetNotiId(vURL, vMessage, vREmpId, vEmpID, 1, "RAttendance", vAttRegId, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' An id of 0 without a helper error does not stop the method, but the
                    ' action-storing block below is then skipped.
                    If vNotyId = 0 Then
                        If objNoty.ErrorFlag = True Then
                            Throw New Exception(objNoty.ErrorLog)
                        End If
                    End If

                    ' send email
                    If vAccountId = 232 Then
                        ' Mail goes out only for account 232 when an address is given. The send
                        ' result is not read, so a failed mail does not make the method return
                        ' False.
                        Dim vHTML = objCommon.GenerateAttNotiHTML(vMessage)
                        If vEmail <> "" Then
                            Dim vSend = objCommon.MailNotification(vAttFlagDesc, vEmail, vHTML)
                        End If
                    End If

                    ' Each branch stores the action under the same flag value that was passed in,
                    ' and any store failure is thrown with the helper's error text.
                    If vNotyId <> 0 Then
                        If vAttFlag = 1 Then
                            Dim vRet1 = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, vNotyId, 1, vEmpID, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                            If vRet1 = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                        If vAttFlag = 3 Then
                            Dim vRet1 = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, vNotyId, 3, vEmpID, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                            If vRet1 = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                        If vAttFlag = 5 Then
                            Dim vRet1 = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, vNotyId, 5, vEmpID, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                            If vRet1 = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                        If vAttFlag = 7 Then
                            Dim vRet1 = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, vNotyId, 7, vEmpID, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                            If vRet1 = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                        If vAttFlag = 9 Then
                            Dim vRet1 = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, vNotyId, 9, vEmpID, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                            If vRet1 = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                        If vAttFlag = 11 Then
                            Dim vRet1 = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, vNotyId, 11, vEmpID, vCurDateTime.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                            If vRet1 = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                    End If
                End If
            End If
            Return True

        Catch ex As Exception
            ' The method prefixes its name to the message so the shared log shows which step
            ' failed.
            vErrorFlag = True
            vErrorLog = "getNotify :" & ex.Message()
            Return False
        End Try
    End Function

End Class

' Recomputes one day of an employee's attendance and handles the side effects of that
' recomputation. ProcessLastProcessDate picks a ShiftProcessMode from the day's timestamps, leave,
' holidays and weekly offs, and ReprocessDate rebuilds the time record for that mode, shift by
' shift where the employee was present. The shared fields EmpID, rowAvailableShifts,
' structCurrentShift, strucTimeRecord, lstInOutTimes and tblProcessedRecords carry state between
' these calls and the TimeSorter and UpdateTimeRecord routines. DeductAllEntry clears an
' attendance register's detail rows before re-running the hour deduction, and SendNotification
' with getNotify raises approval notifications for a flagged day. Most failures are reported
' through vErrorFlag and vErrorLog and a False or default return rather than an exception.
Imports ErrorHandler
Imports System.Data
Imports System.Data.SqlClient
Imports Notifications
Imports Common
Imports System.Math
Imports System.Text

Partial Public Class cls24HoursSimpleProcess


#Region "Deduct All Entry"

    ''' <summary>
    ''' Returns True only when every step succeeds. The order is: an optional time-record update,
    ''' then deletion of the break rows and the STR rows for vAttRegId, then
    ''' DeductTotalHoursEarnHour for vDeductDate. A failed update or deduction returns False at
    ''' once, logging only when the helper's ErrorFlag is set. A failed delete throws, so the Catch
    ''' sets vErrorFlag and logs it.
    ''' </summary>
    Private Function DeductAllEntry(ByVal vEmpId As Integer, ByVal vAttRegId As Integer, ByVal vBranchId As Integer, ByVal vDeductDate As Date, ByVal vDMode As String) As Boolean
        Try
            ClearErrors()
            Dim blnResult As Boolean

            ' The comparison is exact and case-sensitive. Any other mode, including an empty
            ' string, skips the update and goes straight to the deletes.
            If vDMode = "NewPair" Then
                blnResult = objFenrotoDataHalper.UpdateTimeRecordByAttRegId(vAttRegId, 3, vBranchId)
                If blnResult = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :DeductAllEntry UpdateTimeRecordByAttRegId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, System.Convert.ToString(vAccountId))
                    End If
                    ' A False result without the helper's ErrorFlag still stops the whole
                    ' deduction, but vErrorFlag is left untouched.
                    Return False
                End If
            End If

            Dim blnDeleteResult As Boolean

            ' Each delete failure is turned into an exception carrying the helper's ErrorLog. The
            ' failure therefore lands in the Catch, which is the only path here that sets
            ' vErrorLog with the "DeductAllEntry :" prefix.
            blnDeleteResult = objFenrotoDataHalper.DeleteBreakTRByAttRegId(vAttRegId)
            If blnDeleteResult = False Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            blnDeleteResult = objFenrotoDataHalper.DeleteSTRByAttRegId(vAttRegId)
            If blnDeleteResult = False Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' The custom format puts out a fixed four-digit year, two-digit month and two-digit
            ' day joined by literal hyphens, whatever the current culture. The last argument is
            ' passed as an empty string.
            blnResult = objDeduHour.DeductTotalHoursEarnHour(vEmpId, vAttRegId, vDeductDate.ToString("yyyy-MM-dd"), "")
            If blnResult = False Then
                If objDeduHour.ErrorFlag = True Then
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : DeductTotalHoursEarnHour " & " :-EmployeeId='" & vEmpId & "'" & " Error :" & objDeduHour.ErrorLog, System.Convert.ToString(vAccountId))
                End If
                ' Unlike the delete failures, this path does not set vErrorFlag. Callers that
                ' check only the flag will not see a failed deduction.
                Return False
            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductAllEntry :" & ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : DeductAllEntry " & " :-EmployeeId='" & vEmpId & "'" & " Error :" & ex.Message, System.Convert.ToString(vAccountId))
            Return False

        End Try
    End Function

#End Region


#Region "SendNotification"


    ''' <summary>
    ''' Flags the attendance register for vEmpId on vProDate with flag 11 when
    ''' CheckPresentWOShiftorApp returns False, then sends a notification to each approver from the
    ''' approval rule. It falls back to the default rule when the employee has no rule of their own.
    ''' Any error ends in a False return with vErrorLog set; nothing is written to objerr here.
    ''' </summary>
    Private Function SendNotification(ByVal vEmpId As Integer, ByVal vProDate As Date) As Boolean
        Try
            Dim tblEmpDetails As DataTable
            tblEmpDetails = objFenrotoDataHalper.GetEmpDetails(vEmpId)
            If tblEmpDetails Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim EmpName As String = String.Empty
            Dim EmpCode As String = String.Empty
            Dim BranchName As String = String.Empty
            Dim BranchCode As String = String.Empty
            Dim lBranchId As Integer = 0

            ' When several rows come back, the values from the last row win. An empty table leaves
            ' the names empty and lBranchId at 0, and that 0 is then used for the register lookup.
            If tblEmpDetails.Rows.Count > 0 Then
                For Each dr As DataRow In tblEmpDetails.Rows
                    EmpName = Convert.ToString(dr("EmpName"))
                    EmpCode = Convert.ToString(dr("EmpCode"))
                    lBranchId = Convert.ToInt32(dr("BranchId"))
                    BranchName = Convert.ToString(dr("BranchName"))
                    BranchCode = Convert.ToString(dr("BranchCode"))
                Next
            End If
            Dim lDesignId As Integer
            lDesignId = objFenrotoDataHalper.GetEmpDesigId(vEmpId)
            ' A zero designation without an ErrorFlag is accepted. In that case the designation
            ' filter below skips every approver whose DesId is 0.
            If lDesignId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim lAttRegID As Integer
            lAttRegID = objFenrotoDataHalper.GetAttendanceRegId(vEmpId, vProDate.ToString("yyyy-MM-dd"), lBranchId)
            ' A zero register id always throws, even when the helper set no ErrorFlag. In that
            ' case the exception message is whatever ErrorLog holds.
            If lAttRegID = 0 Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim blnResult As Boolean
            blnResult = objFenrotoDataHalper.CheckPresentWOShiftorApp(vEmpId, vProDate.ToString("yyyy-MM-dd"))
            ' False with the ErrorFlag set is a failure. False without it is the case that
            ' triggers flagging and notification below.
            If blnResult = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' A True result skips the flag update and all notifications, and the method returns
            ' True.
            If blnResult = False Then
                blnResult = objFenrotoDataHalper.UpdateLateEarlyFlag(lAttRegID, 11)
                If blnResult = False Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If

                Dim dtblAppRuleEmpIds As DataTable
                dtblAppRuleEmpIds = objFenrotoDataHalper.GetNotiAprrovalEmpIds(vEmpId)
                If dtblAppRuleEmpIds Is Nothing Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If

                ' The default rule is consulted only when the employee's own rule returns no rows,
                ' not when it fails. A failure has already thrown.
                If dtblAppRuleEmpIds.Rows.Count = 0 Then
                    dtblAppRuleEmpIds = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(vEmpId)
                    If dtblAppRuleEmpIds Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If

                If dtblAppRuleEmpIds.Rows.Count > 0 Then
                    For Each dr As DataRow In dtblAppRuleEmpIds.Rows
                        Dim lEmpId As Integer = Convert.ToInt32(dr("EmpId"))
                        Dim lDesId As Integer = Convert.ToInt32(dr("DesId"))
                        ' This compares against the class field EmpID rather than the vEmpId
                        ' parameter, so an approver row is skipped when it matches that field.
                        If EmpID = lEmpId Then
                            Continue For
                        End If
                        ' An approver who shares the employee's designation id is skipped. For
                        ' example, lDesignId 4 skips every row whose DesId is 4.
                        If lDesignId = lDesId Then
                            Continue For
                        End If
                        Dim URLType As String = "ALEFlagReq"
                        ' The approver lEmpId goes into getNotify's vEmpID and the flagged
                        ' employee vEmpId goes into vREmpId, which ends up in the URL's EmpId
                        ' parameter. Flag 11 makes getNotify use status 12 and the "clocked in
                        ' without Shift" message.
                        blnResult = getNotify(lAttRegID, lEmpId, EmpName, EmpCode, BranchName, BranchCode, vProDate, URLType, vEmpId, 11, lBranchId)
                        If blnResult = False Then
                            ' A False result ends the loop with an exception only when vErrorFlag
                            ' is set. Otherwise the remaining approvers are still notified.
                            If vErrorFlag = True Then
                                Throw New Exception(vErrorLog)
                            End If
                        End If
                    Next
                End If

            End If
            Return True
        Catch ex As Exception
            ' No objerr logging happens here, so the caller must read vErrorLog to learn what
            ' failed.
            vErrorFlag = True
            vErrorLog = "SendNotification :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' function to save notification.
    ''' </summary>
    ''' <param name="vAttRegId">Attendance register id</param>
    ''' <param name="vEmpID">notification permission for employee</param>
    ''' <param name="vEmpName">Employee name</param>
    ''' <param name="vEmpcode">Employee code</param>
    ''' <param name="vBranchName">Employee branch name</param>
    ''' <param name="vBranchCode">Employee branch code</param>
    ''' <param name="vAttDate">Employee late in/early out date</param>
    ''' <param name="URLType">type of notification</param>
    ''' <param name="vREmpId">Receipt Employee Id</param>
    ''' <param name="vAttFlag">Attendance flag.</param>
    ''' <returns>
    ''' bool type true/false , true on success
    ''' </returns>
    ''' <remarks></remarks>
    Public Function getNotify(ByVal vAttRegId As Integer, ByVal vEmpID As Integer, ByVal vEmpName As String, ByVal vEmpcode As String, ByVal vBranchName As String, _
                             ByVal vBranchCode As String, ByVal vAttDate As Date, ByVal URLType As String, ByVal vREmpId As Integer, ByVal vAttFlag As Integer, ByVal vBranchId As Integer) As Boolean
        ' Builds one notification for one recipient and records it as a late/early action, unless
        ' an action for the same register, recipient, flag and status already exists. This lets
        ' repeated runs avoid duplicate notifications. An empty action URL from GetActionURL is
        ' treated as failure.
        Try
            Dim vURLName As String
            vURLName = objCommon.GetActionURL(URLType)
            If vURLName = "" Then
                Throw New Exception(objCommon.ErrorLog)
            End If


            Dim vNotiMessage As String = String.Empty
            Dim vStatus As Integer = 0

            ' Flags map to statuses as 1→2, 3→4, 7→8, 9→10 and 11→12. Any other flag, including 5,
            ' keeps status 0 and an empty message. The nested Convert.ToString calls on strings
            ' only concatenate, giving text such as "Name(Code) From Branch(BCode) has clocked in
            ' late" followed by the date in dd-MM-yyyy.
            If vAttFlag = 1 Then
                vStatus = 2
                vNotiMessage = System.Convert.ToString(System.Convert.ToString(System.Convert.ToString(vEmpName + System.Convert.ToString("(")) + vEmpcode + ") From ") + vBranchName + "(") + vBranchCode + ") has clocked in late " + vAttDate.ToString("dd-MM-yyyy")

            End If
            If vAttFlag = 3 Then
                vStatus = 4
                vNotiMessage = System.Convert.ToString(System.Convert.ToString(System.Convert.ToString(vEmpName + System.Convert.ToString("(")) + vEmpcode + ") From ") + vBranchName + "(") + vBranchCode + ") has clocked out Early " + vAttDate.ToString("dd-MM-yyyy")

            End If

            If vAttFlag = 7 Then
                vStatus = 8
                vNotiMessage = System.Convert.ToString(System.Convert.ToString(System.Convert.ToString(vEmpName + System.Convert.ToString("(")) + vEmpcode + ") From ") + vBranchName + "(") + vBranchCode + ") has clocked in Early " + vAttDate.ToString("dd-MM-yyyy")

            End If

            If vAttFlag = 9 Then
                vStatus = 10
                vNotiMessage = System.Convert.ToString(System.Convert.ToString(System.Convert.ToString(vEmpName + System.Convert.ToString("(")) + vEmpcode + ") From ") + vBranchName + "(") + vBranchCode + ") has clocked out Late " + vAttDate.ToString("dd-MM-yyyy")

            End If

            If vAttFlag = 11 Then
                vStatus = 12
                vNotiMessage = System.Convert.ToString(System.Convert.ToString(System.Convert.ToString(vEmpName + System.Convert.ToString("(")) + vEmpcode + ") From ") + vBranchName + "(") + vBranchCode + ") has clocked in without Shift " + vAttDate.ToString("dd-MM-yyyy")
            End If


            Dim blnExitsAction As Boolean
            ' The existence check uses the status derived above. A False result with the ErrorFlag
            ' set is a failure; False without it means no action exists yet.
            blnExitsAction = objFenrotoDataHalper.CheckLateEarlyActionExits(vAttRegId, vEmpID, vAttFlag, vStatus)
            If blnExitsAction = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            If blnExitsAction = False Then

                ' The current time is captured once, with its fractional seconds dropped, so
                ' AddNotifications and GetNotiId receive the identical timestamp string. GetNotiId
                ' can then find the row just added by matching every value passed to
                ' AddNotifications.
                Dim vClock As Date = Now
                Dim vNow As New Date(vClock.Year, vClock.Month, vClock.Day, vClock.Hour, vClock.Minute, vClock.Second)

                ' Query parameters are appended to the action URL. For example, vREmpId 42,
                ' vBranchId 7 and the attendance date give "&EmpId=42&Bid=7&AttDate=" followed by
                ' the dd-MM-yyyy date.
                vURLName = vURLName & "&EmpId=" & vREmpId & "&Bid=" & vBranchId & "&AttDate=" & vAttDate.ToString("dd-MM-yyyy")
                Dim blnResult As Boolean
                blnResult = objNoty.AddNotifications(vURLName, vNotiMessage, vREmpId, vEmpID, 1, "RAttendance", System.Convert.ToString(vAttRegId), vNow.ToString("yyyy-MM-dd HH:mm:ss"))
                If blnResult = False Then
                    Throw New Exception(objNoty.ErrorLog)
                End If

                Dim lNotificationId As Integer
                lNotificationId = objNoty.GetNotiId(vURLName, vNotiMessage, vREmpId, vEmpID, 1, "RAttendance", System.Convert.ToString(vAttRegId), vNow.ToString("yyyy-MM-dd HH:mm:ss"))
                ' A zero id with no ErrorFlag is not an error. No action row is stored, and the
                ' method still returns True.
                If lNotificationId = 0 Then
                    If objNoty.ErrorFlag = True Then
                        Throw New Exception(objNoty.ErrorLog)
                    End If
                End If

                If lNotificationId = 0 Then
                Else
                    ' Each of flags 1, 3, 5, 7, 9 and 11 stores an action carrying that same flag
                    ' value and a final argument of 0. Any other flag stores nothing, even though
                    ' the notification was already added.
                    If vAttFlag = 1 Then
                        blnResult = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, lNotificationId, 1, vEmpID, vNow.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                        If blnResult = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    If vAttFlag = 3 Then
                        blnResult = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, lNotificationId, 3, vEmpID, vNow.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                        If blnResult = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If

                    End If
                    If vAttFlag = 5 Then
                        blnResult = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, lNotificationId, 5, vEmpID, vNow.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                        If blnResult = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If

                    End If
                    If vAttFlag = 7 Then
                        blnResult = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, lNotificationId, 7, vEmpID, vNow.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                        If blnResult = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If

                    End If
                    If vAttFlag = 9 Then
                        blnResult = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, lNotificationId, 9, vEmpID, vNow.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                        If blnResult = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If

                    End If
                    If vAttFlag = 11 Then
                        blnResult = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, lNotificationId, 11, vEmpID, vNow.ToString("yyyy-MM-dd HH:mm:ss"), 0)
                        If blnResult = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                End If
            End If
            Return True
        Catch ex As Exception

            vErrorFlag = True
            vErrorLog = "getNotify :" & ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "GetTimeZoneTime"
    ''' <summary>
    ''' Returns the current time for the time zone row vTzId, derived from UTC plus the signed
    ''' offset text in TimezoneName, plus one hour when that zone is in daylight saving time. The
    ''' year-1900 starting value is returned when no table or no rows come back. It is also returned
    ''' when an exception is thrown before the offset is applied.
    ''' </summary>
    Private Function GetTimeZoneTime(ByVal vTzId As Integer) As Date
        Dim GetTime As New DateTime(1900, 1, 1)
        Dim tblTimeZone As DataTable
        Try
            tblTimeZone = objFenrotoDataHalper.GetTimeZoneById(vTzId)
            If tblTimeZone Is Nothing Then
                ' A Nothing table without the ErrorFlag is not treated as an error, so the
                ' year-1900 value is returned without vErrorFlag being set.
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            Else
                If tblTimeZone.Rows.Count > 0 Then
                    Dim sTimeZoneName As String = String.Empty
                    Dim sTimeZoneId As String = String.Empty
                    ' With several rows, the name and id from the last row are used.
                    For Each dr As DataRow In tblTimeZone.Rows
                        sTimeZoneName = Convert.ToString(dr("TimezoneName"))
                        sTimeZoneId = Convert.ToString(dr("TimezoneId"))
                    Next
                    Dim vOperator As String
                    Dim vTime As String
                    ' TimezoneName must be at least six characters: a sign character followed by a
                    ' five-character offset. For example, "+05:30 ..." gives operator "+" and time
                    ' "05:30". A shorter name makes Substring throw, and the Catch then returns
                    ' the year-1900 value.
                    vOperator = sTimeZoneName.Substring(0, 1)
                    vTime = sTimeZoneName.Substring(1, 5)
                    If vOperator = "+" OrElse vOperator = "-" Then
                        If vOperator = "+" Then
                            ' Set the time DataTime Instance 
                            Dim MyTime As DateTime = DateTime.UtcNow
                            'Set timezone information DateTime Instance 
                            Dim timeSpanInfo As New TimeSpan()
                            ' =====================================================================
                            ' Here to add using the Parse method.
                            '======================================================================
                            Dim SystemDateTime As DateTime = DateTime.Parse(Convert.ToString(MyTime))
                            ' Parse and convert str time value to time format 
                            timeSpanInfo = TimeSpan.Parse(vTime)

                            ' Adding hour and minute myString
                            Dim NewMyDate As DateTime = SystemDateTime.Add(timeSpanInfo)
                            ' The UTC time is first round-tripped through its string form, which
                            ' drops fractional seconds. For "+05:30", the result is UTC plus 5
                            ' hours 30 minutes.
                            GetTime = NewMyDate

                        End If
                        ' For "-03:00", the result is UTC minus 3 hours.
                        If vOperator = "-" Then
                            Dim MyTime As DateTime = DateTime.UtcNow

                            ' Set timezone information DateTime Instance 
                            Dim timeSpanInfo As New TimeSpan()
                            ' =====================================================================
                            ' Here to add using the Parse method.
                            '======================================================================
                            Dim SystemDateTime As DateTime = DateTime.Parse(Convert.ToString(MyTime))
                            ' Parse and convert str time value to time format 
                            timeSpanInfo = TimeSpan.Parse(vTime)

                            ' Subtracting hour and minute myString
                            Dim NewMyDate As DateTime = SystemDateTime.Subtract(timeSpanInfo)
                            ' A first character other than "+", "-" or ")" leaves GetTime at the
                            ' year-1900 value, which is still passed to the daylight saving check
                            ' below.
                            GetTime = NewMyDate
                        End If
                    End If
                    ' A leading ")" applies a zero offset, so GetTime is the current UTC time to
                    ' the whole second. The Substring above still runs first, so this name also
                    ' needs six characters.
                    If vOperator = ")" Then

                        Dim MyTime As DateTime = DateTime.UtcNow

                        ' Set timezone information DateTime Instance 
                        Dim timeSpanInfo As New TimeSpan()
                        ' =====================================================================
                        ' Here to add using the Parse method.
                        '======================================================================
                        Dim SystemDateTime As DateTime = DateTime.Parse(Convert.ToString(MyTime))
                        ' Parse and convert str time value to time format 
                        timeSpanInfo = TimeSpan.Parse("00:00")

                        ' Adding hour and minute myString
                        Dim NewMyDate As DateTime = SystemDateTime.Add(timeSpanInfo)
                        GetTime = NewMyDate
                    End If

                    ' An id that the system does not know makes FindSystemTimeZoneById throw. The
                    ' Catch then returns GetTime with the offset already applied but with no
                    ' daylight adjustment, and vErrorFlag is set.
                    Dim systemzoneinfo As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(sTimeZoneId)
                    ' The check runs on the offset-adjusted time. When it reports daylight saving,
                    ' exactly one hour is added, whatever the zone's actual daylight delta is.
                    Dim isDayLight As Boolean = systemzoneinfo.IsDaylightSavingTime(GetTime)
                    If isDayLight = True Then
                        GetTime = GetTime.AddHours(1)
                    End If
                End If
            End If

            Return GetTime
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetTimeZoneTime :" & ex.Message
            Return GetTime
        End Try
    End Function
#End Region

#Region "getProcessedRecords"

    ''' <summary>
    ''' Loads the already processed records for the class field EmpID from LastProTS into
    ''' tblProcessedRecords. Failures are logged and recorded in vErrorFlag but not returned, so
    ''' ReprocessDate continues whether or not the load worked.
    ''' </summary>
    Private Sub getProcessedRecords(ByVal LastProTS As Date)
        Try
            tblProcessedRecords = objFenrotoDataHalper.getProcessedRecords(EmpID, LastProTS)
            ' A Nothing result without the ErrorFlag leaves tblProcessedRecords as Nothing, with
            ' no error recorded.
            If tblProcessedRecords Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : getProcessedRecordsDatabaseSide :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, System.Convert.ToString(vAccountId))
                End If
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : getProcessedRecords" & " :-EmployeeId='" & EmpID & "'" & " Error :" & ex.Message, System.Convert.ToString(vAccountId))
        End Try
    End Sub

#End Region

#Region "ProcessLastProcessDate"

    ''' <summary>
    ''' Chooses the reprocessing mode for LastProTS and hands it to ReprocessDate. When timestamps
    ''' exist and vPWO is 1, a valid shift is required, otherwise the day is Absent despite the
    ''' punches. On a holiday with timestamps, AllowFlag 1 gives PresentOnHoliday and any other
    ''' value treats the day as ordinary TimeStamp. With no timestamps, the order earn leave, leave,
    ''' holiday, weekly off, Absent decides, and the first match wins.
    ''' </summary>
    Private Sub ProcessLastProcessDate(ByVal LastProTS As Date, ByVal vPWO As Integer)
        ' The holiday flag is read once for every call, even on paths that never use it.
        Dim AllowFlag As Integer = objFenrotoDataHalper.GetHolidayShowFlag
        If FindTimeStamps(LastProTS.Date) Then
            If vPWO = 1 Then
                ' With vPWO 1, a day with punches but no valid shift falls through to Absent
                ' below.
                If CheckValidShift(LastProTS.Date) Then

                    If CheckHoliday(LastProTS.Date) Then
                        If AllowFlag = 1 Then
                            ReprocessDate(ShiftProcessMode.PresentOnHoliday, LastProTS)
                        Else
                            ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                        End If
                    Else

                        If CheckWeekdayHoliday(LastProTS.Date, BranchId) Then
                            ReprocessDate(ShiftProcessMode.PresentOnWorkOff, LastProTS)
                        Else
                            ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                        End If
                    End If
                Else
                    ReprocessDate(ShiftProcessMode.Absent, LastProTS)
                End If
            Else

                ' Any vPWO other than 1 skips the shift check, so punches on a non-holiday workday
                ' always become TimeStamp, or PresentOnWorkOff on a weekly off.
                If CheckHoliday(LastProTS.Date) Then
                    If AllowFlag = 1 Then
                        ReprocessDate(ShiftProcessMode.PresentOnHoliday, LastProTS)
                    Else
                        ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                    End If
                Else

                    If CheckWeekdayHoliday(LastProTS.Date, BranchId) Then
                        ReprocessDate(ShiftProcessMode.PresentOnWorkOff, LastProTS)
                    Else
                        ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                    End If
                End If
            End If
        Else
            ' Earn leave is checked before ordinary leave, and both lead to the same Leave mode.
            ' The holiday and weekly-off checks run only when neither leave applies.
            If FindValidEarnLeave(LastProTS.Date, EmpID) Then
                ReprocessDate(ShiftProcessMode.Leave, LastProTS)
            ElseIf FindValidLeave(LastProTS.Date, EmpID) Then
                ReprocessDate(ShiftProcessMode.Leave, LastProTS)
            ElseIf CheckHoliday(LastProTS.Date) Then
                ReprocessDate(ShiftProcessMode.Holiday, LastProTS)
            ElseIf CheckWeekdayHoliday(LastProTS.Date, BranchId) Then
                ReprocessDate(ShiftProcessMode.WorkOff, LastProTS)
            Else
                ReprocessDate(ShiftProcessMode.Absent, LastProTS)
            End If
        End If
    End Sub

#End Region

#Region "ReprocessDate"

    ''' <summary>
    ''' Rebuilds the time record for LastProTS according to Mode. The three present modes
    ''' (TimeStamp, PresentOnHoliday and PresentOnWorkOff) run TimeSorter and UpdateTimeRecord once
    ''' for each row in rowAvailableShifts. An empty rowAvailableShifts therefore updates nothing
    ''' for those modes. The non-present modes reset strucTimeRecord to only its date and write one
    ''' record with no in/out times. Defaulter does nothing.
    ''' </summary>
    Private Sub ReprocessDate(ByVal Mode As ShiftProcessMode, ByVal LastProTS As Date)
        Try
            If Mode = ShiftProcessMode.TimeStamp Then
                ' tblProcessedRecords is refreshed before the shift loop so that TimeSorter and
                ' UpdateTimeRecord see the current processed rows for this date.
                getProcessedRecords(LastProTS)
                For Each dr As DataRow In rowAvailableShifts
                    ' structCurrentShift is reset for each shift row so that nothing, IsProcessed
                    ' included, carries over from the previous shift.
                    structCurrentShift = Nothing
                    With structCurrentShift
                        .id = dr("ShiftId")
                        .InTime = dr("InTime")
                        .OutTime = dr("OutTime")
                        .PlusDay = dr("PlusDay")
                        .IsProcessed = False
                    End With
                    ' Only the hour and minute of InTime are used, and seconds are ignored. For
                    ' example, InTime 22:00 gives 22:00 on LastProTS's date.
                    Dim dtmShiftInTime As Date = LastProTS.Date
                    dtmShiftInTime = dtmShiftInTime.AddHours(structCurrentShift.InTime.Hour)
                    dtmShiftInTime = dtmShiftInTime.AddMinutes(structCurrentShift.InTime.Minute)


                    Dim dtmShiftOutTime As Date
                    ' PlusDay 1 moves the out time to the next day. For example, a 22:00 to 06:00
                    ' shift with PlusDay 1 spans 22:00 on the date to 06:00 the day after. Without
                    ' PlusDay, the out time would fall before the in time.
                    If structCurrentShift.PlusDay = 1 Then
                        dtmShiftOutTime = LastProTS.Date.AddDays(1)
                    Else
                        dtmShiftOutTime = LastProTS.Date
                    End If
                    dtmShiftOutTime = dtmShiftOutTime.AddHours(structCurrentShift.OutTime.Hour)
                    dtmShiftOutTime = dtmShiftOutTime.AddMinutes(structCurrentShift.OutTime.Minute)

                    ' The old list is emptied and then replaced by a new one, so each shift's
                    ' TimeSorter starts with no in/out times from the previous shift.
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)

                    ' TimeSorter must run before UpdateTimeRecord, because the update writes
                    ' whatever lstInOutTimes and the shift times hold at that point.
                    TimeSorter(dtmShiftInTime, dtmShiftOutTime, LastProTS)
                    UpdateTimeRecord("Present", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.Leave Then
                ' Leave refreshes tblProcessedRecords, but Holiday, WorkOff and Absent do not.
                ' Those branches use whatever that field already holds.
                getProcessedRecords(LastProTS)
                ''================Sets Time record structure 
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnLeave", LastProTS)
            ElseIf Mode = ShiftProcessMode.Holiday Then
                ' Holiday, WorkOff and Absent share one pattern: clear the record, set the date,
                ' empty the in/out list, then write one status record.
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnHoliday", LastProTS)
            ElseIf Mode = ShiftProcessMode.WorkOff Then
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnWorkOff", LastProTS)
            ElseIf Mode = ShiftProcessMode.Absent Then
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("Absent", LastProTS)
            ElseIf Mode = ShiftProcessMode.PresentOnHoliday Then
                ' This runs the same per-shift rebuild as TimeStamp, except that each shift's
                ' record is written with the "PresentOnHoliday" status.
                getProcessedRecords(LastProTS)
                For Each dr As DataRow In rowAvailableShifts
                    structCurrentShift = Nothing
                    With structCurrentShift
                        .id = dr("ShiftId")
                        .InTime = dr("InTime")
                        .OutTime = dr("OutTime")
                        .PlusDay = dr("PlusDay")
                        .IsProcessed = False
                    End With
                    Dim dtmShiftInTime As Date = LastProTS.Date
                    dtmShiftInTime = dtmShiftInTime.AddHours(structCurrentShift.InTime.Hour)
                    dtmShiftInTime = dtmShiftInTime.AddMinutes(structCurrentShift.InTime.Minute)


                    Dim dtmShiftOutTime As Date
                    If structCurrentShift.PlusDay = 1 Then
                        dtmShiftOutTime = LastProTS.Date.AddDays(1)
                    Else
                        dtmShiftOutTime = LastProTS.Date
                    End If
                    dtmShiftOutTime = dtmShiftOutTime.AddHours(structCurrentShift.OutTime.Hour)
                    dtmShiftOutTime = dtmShiftOutTime.AddMinutes(structCurrentShift.OutTime.Minute)

                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)

                    TimeSorter(dtmShiftInTime, dtmShiftOutTime, LastProTS)
                    UpdateTimeRecord("PresentOnHoliday", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.PresentOnWorkOff Then
                ' This runs the same per-shift rebuild as TimeStamp, except that each shift's
                ' record is written with the "PresentOnWorkOff" status.
                getProcessedRecords(LastProTS)
                For Each dr As DataRow In rowAvailableShifts
                    structCurrentShift = Nothing
                    With structCurrentShift
                        .id = dr("ShiftId")
                        .InTime = dr("InTime")
                        .OutTime = dr("OutTime")
                        .PlusDay = dr("PlusDay")
                        .IsProcessed = False
                    End With
                    Dim dtmShiftInTime As Date = LastProTS.Date
                    dtmShiftInTime = dtmShiftInTime.AddHours(structCurrentShift.InTime.Hour)
                    dtmShiftInTime = dtmShiftInTime.AddMinutes(structCurrentShift.InTime.Minute)


                    Dim dtmShiftOutTime As Date
                    If structCurrentShift.PlusDay = 1 Then
                        dtmShiftOutTime = LastProTS.Date.AddDays(1)
                    Else
                        dtmShiftOutTime = LastProTS.Date
                    End If
                    dtmShiftOutTime = dtmShiftOutTime.AddHours(structCurrentShift.OutTime.Hour)
                    dtmShiftOutTime = dtmShiftOutTime.AddMinutes(structCurrentShift.OutTime.Minute)

                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)

                    TimeSorter(dtmShiftInTime, dtmShiftOutTime, LastProTS)
                    UpdateTimeRecord("PresentOnWorkOff", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.Defaulter Then


            End If

        Catch ex As Exception

            ' An exception in any shift stops the remaining shifts for this date. It is logged
            ' with the class EmpID, and vErrorFlag is left set for the caller.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : ReprocessDate" & " :-EmployeeId='" & EmpID & "'" & " Error :" & ex.Message, System.Convert.ToString(vAccountId))
        End Try

    End Sub
#End Region

End Class

' Turns one employee's raw punch times for a day into saved attendance records, choosing a status
' such as present, leave, holiday, weekly off or absent. processDate decides the status from
' whether punches exist and from holiday, leave and shift checks, then calls ProcessShifts with a
' mode. For modes with punches, ProcessShifts builds a time window from each shift, TimeSorter
' fills lstInOutTimes with paired IN/OUT records inside that window, and SaveTimeRecord stores
' them. The shared fields structCurrentShift, strucTimeRecord and lstInOutTimes carry data between
' these steps, so structCurrentShift must be set before TimeSorter runs and lstInOutTimes cleared
' before each shift.
Imports System.Data.SqlClient
Imports TimeManager
Imports System.Collections

Partial Public Class clsVariablePattern

#Region "Variable Declaration"
#End Region

#Region "TimeStamp Creater If OUT Not Exists"

    ''' <summary>
    ''' Reads the punches in tblTimeLog between InStartDate and OutEndDate and adds one record to
    ''' lstInOutTimes per IN punch, pairing it with the OUT that follows. Accepted punches alternate
    ''' IN, OUT, IN, and so on, and punches too close to the last accepted one are dropped. Shift_id
    ''' is taken from structCurrentShift, so the caller sets that shift first.
    ''' </summary>
    Private Sub TimeSorter(ByVal InStartDate As Date, ByVal OutEndDate As Date, ByVal CurRecDate As Date)
        Dim rowTimeLogs() As DataRow
        Dim strTime, strDate As String
        Dim MyInArray As ArrayList
        Dim MyOutArray As ArrayList
        Dim ThisTime, LastInTime, LastOutTime As Date
        Dim RowFlag, LastRowFlag As Boolean
        Dim ThisRowId As Integer

        Try
            ' Both ends of the window are inclusive, and the rows are sorted by time so that the
            ' IN/OUT alternation below follows the order in which the punches happened.
            rowTimeLogs = tblTimeLog.Select("TimeStamp >='" & InStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "' And TimeStamp <='" & OutEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "'", "TimeStamp ASC")
            MyInArray = New ArrayList
            MyOutArray = New ArrayList

            RowFlag = True
            LastRowFlag = False
            Dim drow As DataRow
            For Each drow In rowTimeLogs
                ' Formatting and parsing again drops any fraction of a second, so time gaps and
                ' stored times are compared at whole-second precision.
                ThisTime = CDate(Convert.ToDateTime(drow("TimeStamp")).ToString("yyyy-MM-dd HH:mm:ss"))

                ' The first row in the window is always taken as an IN. ThisRowId counts every row
                ' seen, including ignored ones, so it is zero only for the first row.
                If ThisRowId = 0 Then
                    LastInTime = ThisTime.ToString("yyyy-MM-dd HH:mm:ss")
                    MyInArray.Add(ThisTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    RowFlag = False
                    LastRowFlag = True
                Else
                    ' LastInTime holds the last accepted punch of either kind, not only INs. Any
                    ' punch within IGNORE_COUNT minutes of it is skipped as a repeat. For example,
                    ' with IGNORE_COUNT at 5, punches at 09:00, 09:02, 13:00, 14:00 and 18:00 give
                    ' IN 09:00, OUT 13:00, IN 14:00 and OUT 18:00, and 09:02 is skipped.
                    If ThisTime.Subtract(LastInTime).TotalMinutes > IGNORE_COUNT Then
                        LastInTime = ThisTime.ToString("yyyy-MM-dd HH:mm:ss")
                        ' RowFlag True means the next accepted punch is an IN. An OUT is only
                        ' added after an IN, so MyOutArray ends up either the same length as
                        ' MyInArray or one shorter.
                        If RowFlag Then
                            MyInArray.Add(ThisTime.ToString("yyyy-MM-dd HH:mm:ss"))
                            RowFlag = False
                            LastRowFlag = True
                        Else
                            MyOutArray.Add(ThisTime.ToString("yyyy-MM-dd HH:mm:ss"))
                            RowFlag = True
                            LastRowFlag = False
                        End If
                    End If
                End If
                ThisRowId += 1
            Next
            Dim iTotalRows As Integer = MyInArray.Count

            ' Because of that count rule, every IN except the last has an OUT at the same index.
            ' Only the last IN can lack a partner.
            For iLoop As Integer = 0 To MyInArray.Count - 1
                Dim LastIn, LastOut As Date
                If iLoop <> iTotalRows - 1 Then

                    LastIn = CDate(System.Convert.ToDateTime(MyInArray.Item(iLoop).ToString()).ToString("yyyy-MM-dd HH:mm:ss"))
                    LastOut = CDate(System.Convert.ToDateTime(MyOutArray.Item(iLoop).ToString()).ToString("yyyy-MM-dd HH:mm:ss"))
                Else
                    If MyInArray.Count = MyOutArray.Count Then
                        LastIn = CDate(System.Convert.ToDateTime(MyInArray.Item(iLoop).ToString()).ToString("yyyy-MM-dd HH:mm:ss"))
                        LastOut = CDate(System.Convert.ToDateTime(MyOutArray.Item(iLoop).ToString()).ToString("yyyy-MM-dd HH:mm:ss"))
                    Else
                        LastIn = CDate(System.Convert.ToDateTime(MyInArray.Item(iLoop).ToString()).ToString("yyyy-MM-dd HH:mm:ss"))
                        LastOut = New Date(1900, 1, 1, 0, 0, 0)
                    End If
                End If
                ' Defaulter is 9 for a record with no OUT and 0 when an OUT was found. The check
                ' compares against the marker's formatted text.
                Dim iDefault As Integer = 9
                Dim iApprove As Integer = 0

                If LastOut.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                    iDefault = 0
                    iApprove = 1
                End If
                ' Resetting the shared record first stops fields from the previous pair from
                ' carrying over. LateTime, EarlyTime and OverTime are always written as zero here.
                strucTimeRecord = Nothing
                With strucTimeRecord
                    .Defaulter = iDefault
                    .Approved = 1
                    .InTime = LastIn.ToString("yyyy-MM-dd HH:mm:ss")
                    .OutTime = LastOut.ToString("yyyy-MM-dd HH:mm:ss")
                    .LateTime = 0
                    .EarlyTime = 0
                    .OverTime = 0
                    .RecDate = CurRecDate
                    .IsInTimeSet = True
                    .IsOutTimeSet = True
                    .Shift_id = structCurrentShift.id
                End With
                ' Records build up in the shared list, so callers clear lstInOutTimes before each
                ' call to keep shifts apart.
                lstInOutTimes.Add(strucTimeRecord)
            Next
        Catch ex As Exception
            ' Errors are caught and logged rather than thrown, and records already added before
            ' the failure stay in lstInOutTimes.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : TimeSorter :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
        End Try
    End Sub
#End Region

#Region "Process Shift"
    ''' <summary>
    ''' Saves attendance for CurrentProcessDate in the given mode. The TimeStamp, PresentOnHoliday
    ''' and PresentOnWorkOff modes run the same window-and-sort steps for every row in
    ''' rowAvailableShifts. Defaulter does this once for the default shift. The remaining modes save
    ''' a status with no punch records.
    ''' </summary>
    Private Sub ProcessShifts(ByVal Mode As ShiftProcessMode)

        If Mode = ShiftProcessMode.TimeStamp Then
            ' If rowAvailableShifts is empty, nothing is saved in this mode.
            For Each rowShift As DataRow In rowAvailableShifts
                Dim iHour As Integer
                Dim iMin As Integer

                Dim dDate As Date
                Dim oDate As Date

                ' structCurrentShift is reset and then loaded from the row, because TimeSorter
                ' reads its id.
                structCurrentShift = Nothing

                With structCurrentShift
                    .id = rowShift.Item("ShiftId")
                    .InTime = rowShift.Item("InTime")
                    .OutTime = rowShift.Item("OutTime")
                    .PlusDay = rowShift.Item("PlusDay")
                    .IsProcessed = False
                End With

                dDate = CurrentProcessDate
                ' Account 232 widens the window: it opens InSlot minutes before the shift start
                ' and closes OutSlot minutes after the shift end. Each row of the system
                ' parameters overwrites the slots, so the last row wins, and both slots stay zero
                ' if there are no rows. A missing table raises an exception that neither this
                ' method nor processDate catches.
                If vAccountId = 232 Then
                    Dim dtSysParam As DataTable
                    dtSysParam = objFenrotoDataHalper.GetSysParams()
                    If dtSysParam Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Dim iInSlot As Integer = 0
                    Dim iOutSlot As Integer = 0
                    For Each dr As DataRow In dtSysParam.Rows
                        iInSlot = Convert.ToInt32(dr("InSlot"))
                        iOutSlot = Convert.ToInt32(dr("OutSlot"))
                    Next
                    ' Example: for a process date D at midnight, a shift of 22:00 to 06:00 with
                    ' PlusDay 1, InSlot 30 and OutSlot 60 gives a window from D 21:30 to the next
                    ' day at 07:00.
                    dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                    dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)
                    dDate = dDate.AddMinutes(-iInSlot)

                    ' PlusDay 1 moves the shift end to the next day, for shifts that cross
                    ' midnight.
                    If structCurrentShift.PlusDay = 1 Then
                        oDate = CurrentProcessDate.AddDays(1)
                    Else
                        oDate = CurrentProcessDate
                    End If
                    oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                    oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)
                    oDate = oDate.AddMinutes(iOutSlot)

                Else
                    ' Other accounts use the shift times exactly as stored, with no slot margins.
                    dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                    dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)

                    If structCurrentShift.PlusDay = 1 Then
                        oDate = CurrentProcessDate.AddDays(1)
                    Else
                        oDate = CurrentProcessDate
                    End If
                    oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                    oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)

                End If

                ' Clearing the list before each shift means the save below sees only this shift's
                ' punches.
                lstInOutTimes.Clear()
                TimeSorter(dDate, oDate, CurrentProcessDate)

                ' The second argument is True only for the first shift row. It is found by
                ' reference comparison, not by shift id.
                SaveTimeRecord("Present", rowShift Is rowAvailableShifts(0))
            Next

        ElseIf Mode = ShiftProcessMode.Absent Then
            ' Modes with no punches save a blank record that carries only the date, plus an empty
            ' list of pairs.
            strucTimeRecord = Nothing
            strucTimeRecord.RecDate = CurrentProcessDate
            lstInOutTimes.Clear()
            SaveTimeRecord("Absent")

        ElseIf Mode = ShiftProcessMode.Leave Then
            strucTimeRecord = Nothing
            strucTimeRecord.RecDate = CurrentProcessDate
            lstInOutTimes.Clear()
            SaveTimeRecord("OnLeave")

        ElseIf Mode = ShiftProcessMode.Holiday Then
            strucTimeRecord = Nothing
            strucTimeRecord.RecDate = CurrentProcessDate
            lstInOutTimes.Clear()
            SaveTimeRecord("OnHoliday")

        ElseIf Mode = ShiftProcessMode.WorkOff Then

            strucTimeRecord = Nothing
            strucTimeRecord.RecDate = CurrentProcessDate
            lstInOutTimes.Clear()
            SaveTimeRecord("OnWorkOff")

        ElseIf Mode = ShiftProcessMode.PresentOnHoliday Then

            ' Uses the same window and sorting as TimeStamp mode but saves under the
            ' PresentOnHoliday label.
            For Each rowShift As DataRow In rowAvailableShifts
                Dim iHour As Integer
                Dim iMin As Integer

                Dim dDate As Date
                Dim oDate As Date

                structCurrentShift = Nothing
                With structCurrentShift
                    .id = rowShift.Item("ShiftId")
                    .InTime = rowShift.Item("InTime")
                    .OutTime = rowShift.Item("OutTime")
                    .PlusDay = rowShift.Item("PlusDay")
                    .IsProcessed = False
                End With

                dDate = CurrentProcessDate
                If vAccountId = 232 Then
                    Dim dtSysParam As DataTable
                    dtSysParam = objFenrotoDataHalper.GetSysParams()
                    If dtSysParam Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Dim iInSlot As Integer = 0
                    Dim iOutSlot As Integer = 0
                    For Each dr As DataRow In dtSysParam.Rows
                        iInSlot = Convert.ToInt32(dr("InSlot"))
                        iOutSlot = Convert.ToInt32(dr("OutSlot"))
                    Next
                    dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                    dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)
                    dDate = dDate.AddMinutes(-iInSlot)

                    If structCurrentShift.PlusDay = 1 Then
                        oDate = CurrentProcessDate.AddDays(1)
                    Else
                        oDate = CurrentProcessDate
                    End If
                    oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                    oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)
                    oDate = oDate.AddMinutes(iOutSlot)

                Else

                    dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                    dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)

                    If structCurrentShift.PlusDay = 1 Then
                        oDate = CurrentProcessDate.AddDays(1)
                    Else
                        oDate = CurrentProcessDate
                    End If
                    oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                    oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)

                End If

                lstInOutTimes.Clear()
                ' A new list object replaces the cleared one, so each shift's records go into a
                ' separate list instance.
                lstInOutTimes = New List(Of PE2RETimeRecord)
                TimeSorter(dDate, oDate, CurrentProcessDate)

                SaveTimeRecord("PresentOnHoliday", rowShift Is rowAvailableShifts(0))
            Next

        ElseIf Mode = ShiftProcessMode.PresentOnWorkOff Then

            ' Uses the same window and sorting as TimeStamp mode but saves under the
            ' PresentOnWorkOff label.
            For Each rowShift As DataRow In rowAvailableShifts
                Dim iHour As Integer
                Dim iMin As Integer

                Dim dDate As Date
                Dim oDate As Date
                structCurrentShift = Nothing
                With structCurrentShift
                    .id = rowShift.Item("ShiftId")
                    .InTime = rowShift.Item("InTime")
                    .OutTime = rowShift.Item("OutTime")
                    .PlusDay = rowShift.Item("PlusDay")
                    .IsProcessed = False
                End With

                dDate = CurrentProcessDate
                If vAccountId = 232 Then
                    Dim dtSysParam As DataTable
                    dtSysParam = objFenrotoDataHalper.GetSysParams()
                    If dtSysParam Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Dim iInSlot As Integer = 0
                    Dim iOutSlot As Integer = 0
                    For Each dr As DataRow In dtSysParam.Rows
                        iInSlot = Convert.ToInt32(dr("InSlot"))
                        iOutSlot = Convert.ToInt32(dr("OutSlot"))
                    Next
                    dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                    dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)
                    dDate = dDate.AddMinutes(-iInSlot)

                    If structCurrentShift.PlusDay = 1 Then
                        oDate = CurrentProcessDate.AddDays(1)
                    Else
                        oDate = CurrentProcessDate
                    End If
                    oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                    oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)
                    oDate = oDate.AddMinutes(iOutSlot)

                Else

                    dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                    dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)

                    If structCurrentShift.PlusDay = 1 Then
                        oDate = CurrentProcessDate.AddDays(1)
                    Else
                        oDate = CurrentProcessDate
                    End If
                    oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                    oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)

                End If

                lstInOutTimes.Clear()
                lstInOutTimes = New List(Of PE2RETimeRecord)
                TimeSorter(dDate, oDate, CurrentProcessDate)

                SaveTimeRecord("PresentOnWorkOff", rowShift Is rowAvailableShifts(0))
            Next
        ElseIf Mode = ShiftProcessMode.Defaulter Then
            Dim iHour As Integer
            Dim iMin As Integer

            Dim dDate As Date
            Dim oDate As Date

            ' Loads the employee's default shift instead of rowAvailableShifts. If that lookup
            ' fails or returns no rows, structCurrentShift keeps its default values, and the
            ' window runs from midnight of the process date to that same midnight.
            TakeDefaultShift()
            dDate = CurrentProcessDate
            If vAccountId = 232 Then
                Dim dtSysParam As DataTable
                dtSysParam = objFenrotoDataHalper.GetSysParams()
                If dtSysParam Is Nothing Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
                Dim iInSlot As Integer = 0
                Dim iOutSlot As Integer = 0
                For Each dr As DataRow In dtSysParam.Rows
                    iInSlot = Convert.ToInt32(dr("InSlot"))
                    iOutSlot = Convert.ToInt32(dr("OutSlot"))
                Next
                dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)
                dDate = dDate.AddMinutes(-iInSlot)

                If structCurrentShift.PlusDay = 1 Then
                    oDate = CurrentProcessDate.AddDays(1)
                Else
                    oDate = CurrentProcessDate
                End If
                oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)
                oDate = oDate.AddMinutes(iOutSlot)

            Else

                dDate = dDate.AddHours(structCurrentShift.InTime.Hour)
                dDate = dDate.AddMinutes(structCurrentShift.InTime.Minute)

                If structCurrentShift.PlusDay = 1 Then
                    oDate = CurrentProcessDate.AddDays(1)
                Else
                    oDate = CurrentProcessDate
                End If
                oDate = oDate.AddHours(structCurrentShift.OutTime.Hour)
                oDate = oDate.AddMinutes(structCurrentShift.OutTime.Minute)

            End If

            lstInOutTimes.Clear()
            lstInOutTimes = New List(Of PE2RETimeRecord)
            TimeSorter(dDate, oDate, CurrentProcessDate)

            ' Unlike the shift loops, this saves once and passes no first-shift argument.
            SaveTimeRecord("Defaulter")

        End If
    End Sub

#Region "FUnction To Take Default Shift"
    ''' <summary>
    ''' Replaces structCurrentShift with the employee's default shift. The result is the default
    ''' value when GetDefaultShift finds nothing or fails.
    ''' </summary>
    Private Sub TakeDefaultShift()

        structCurrentShift = Nothing
        structCurrentShift = GetDefaultShift()

    End Sub

    ''' <summary>
    ''' Looks up the default shift for EmpID and copies it into a shift value. It records an error
    ''' on vErrorFlag and vErrorLog instead of throwing.
    ''' </summary>
    Private Function GetDefaultShift() As PE2RECurrentShift
        Dim structTempCurrentShift As PE2RECurrentShift
        Try
            Dim tblDefaultShift As DataTable
            ' Clears the error state first, so the error fields after this call reflect only this
            ' lookup.
            ClearErrors()
            tblDefaultShift = objFenrotoDataHalper.GetDefaultShift(EmpID)
            ' A Nothing table is logged only when the helper sets ErrorFlag. Otherwise the default
            ' value is returned with no error recorded.
            If tblDefaultShift Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetDefaultShift DB :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
            Else
                Dim DefRow As DataRow
                ' Each row overwrites the previous one, so with several rows the last row wins.
                For Each DefRow In tblDefaultShift.Rows

                    structTempCurrentShift.id = DefRow.Item("id")
                    structTempCurrentShift.InTime = DefRow.Item("InTime")
                    structTempCurrentShift.OutTime = DefRow.Item("OutTime")
                    structTempCurrentShift.PlusDay = DefRow.Item("PlusDay")
                    structTempCurrentShift.IsProcessed = False
                Next
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetDefaultShift :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
        End Try
        ' After an exception, this returns whatever fields were filled before the failure.
        Return structTempCurrentShift
    End Function
#End Region


    ''' <summary>
    ''' Picks the processing mode for one day pd. vPWO selects how strictly the shift is checked: 1
    ''' requires a valid shift, 2 runs the shift check, and other values skip it. The checks run in
    ''' a fixed order of holiday, weekly off, then leave.
    ''' </summary>
    Private Sub processDate(ByVal pd As Date, ByVal vPWO As Integer)
        ' The flag is read once per day. A value of 1 means present-on-holiday is shown as its own
        ' status; otherwise holiday punches are saved as ordinary TimeStamp records.
        Dim HolidayShowFlag As Integer = objFenrotoDataHalper.GetHolidayShowFlag()

        Dim vRes As Boolean = FindTimeStamps(pd)

        ' With punches, the day counts as worked unless a leave check applies. Without punches,
        ' leave comes first, then holiday, then weekly off, then absent.
        If vRes = True Then
            ' When vPWO is 1, punches on a day that fails CheckValidShift are saved as Absent and
            ' a notification is sent.
            If vPWO = 1 Then
                If CheckValidShift(pd) = True Then
                    If CheckHoliday(pd) = True Then
                        If HolidayShowFlag = 1 Then
                            ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    Else
                        Dim iSunday As Boolean = CheckWeekdayHoliday(pd, BranchId)
                        If iSunday = True Then
                            ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                        Else
                            ' Leave is looked up only when ReProFlag or LProFlag is 1. Earned
                            ' leave is checked before other leave, and either one turns a day with
                            ' punches into Leave.
                            If ReProFlag = 1 Or LProFlag = 1 Then
                                Dim iRes As Boolean = FindValidEarnLeave(pd, EmpID)
                                Dim vavlLeave As Boolean = False
                                If iRes = True Then
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    vavlLeave = FindValidLeave(pd, EmpID)
                                    If vavlLeave = True Then

                                        ProcessShifts(ShiftProcessMode.Leave)
                                    Else

                                        ProcessShifts(ShiftProcessMode.TimeStamp)
                                    End If
                                End If
                            Else
                                ProcessShifts(ShiftProcessMode.TimeStamp)
                            End If
                        End If
                    End If
                Else
                    ProcessShifts(ShiftProcessMode.Absent)
                    SendNotification(EmpID, pd.Date)
                End If
            ElseIf vPWO = 2 Then

                ' When vPWO is 2, both outcomes of CheckValidShift lead to the same holiday,
                ' weekly off and leave chain, so the check does not change the mode chosen.
                If CheckValidShift(pd) = True Then
                    If CheckHoliday(pd) = True Then
                        If HolidayShowFlag = 1 Then
                            ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    Else
                        Dim iSunday As Boolean = CheckWeekdayHoliday(pd, BranchId)
                        If iSunday = True Then
                            ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                        Else
                            If ReProFlag = 1 Or LProFlag = 1 Then
                                Dim iRes As Boolean = FindValidEarnLeave(pd, EmpID)
                                Dim vavlLeave As Boolean = False
                                If iRes = True Then
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    vavlLeave = FindValidLeave(pd, EmpID)
                                    If vavlLeave = True Then

                                        ProcessShifts(ShiftProcessMode.Leave)
                                    Else

                                        ProcessShifts(ShiftProcessMode.TimeStamp)
                                    End If
                                End If
                            Else
                                ProcessShifts(ShiftProcessMode.TimeStamp)
                            End If
                        End If
                    End If
                Else
                    If CheckHoliday(pd) = True Then
                        If HolidayShowFlag = 1 Then
                            ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    Else
                        Dim iSunday As Boolean = CheckWeekdayHoliday(pd, BranchId)
                        If iSunday = True Then
                            ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                        Else
                            If ReProFlag = 1 Or LProFlag = 1 Then
                                Dim iRes As Boolean = FindValidEarnLeave(pd, EmpID)
                                Dim vavlLeave As Boolean = False
                                If iRes = True Then
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    vavlLeave = FindValidLeave(pd, EmpID)
                                    If vavlLeave = True Then

                                        ProcessShifts(ShiftProcessMode.Leave)
                                    Else

                                        ProcessShifts(ShiftProcessMode.TimeStamp)
                                    End If
                                End If
                            Else
                                ProcessShifts(ShiftProcessMode.TimeStamp)
                            End If
                        End If
                    End If
                End If

            Else
                ' For any other vPWO value, the shift check is skipped and the same chain runs
                ' directly.
                If CheckHoliday(pd) = True Then
                    If HolidayShowFlag = 1 Then
                        ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                    Else
                        ProcessShifts(ShiftProcessMode.TimeStamp)
                    End If
                Else
                    Dim iSunday As Boolean = CheckWeekdayHoliday(pd, BranchId)
                    If iSunday = True Then
                        ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                    Else
                        If ReProFlag = 1 Or LProFlag = 1 Then
                            Dim iRes As Boolean = FindValidEarnLeave(pd, EmpID)
                            Dim vavlLeave As Boolean = False
                            If iRes = True Then
                                ProcessShifts(ShiftProcessMode.Leave)
                            Else
                                vavlLeave = FindValidLeave(pd, EmpID)
                                If vavlLeave = True Then

                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else

                                    ProcessShifts(ShiftProcessMode.TimeStamp)
                                End If
                            End If
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    End If
                End If
            End If
        Else
            ' On a day without punches, an approved leave takes priority over a holiday or weekly
            ' off on the same date.
            Dim iLeave As Boolean = FindValidEarnLeave(pd, EmpID)
            If iLeave = True Then
                ProcessShifts(ShiftProcessMode.Leave)
            Else
                Dim velib As Boolean = FindValidLeave(pd, EmpID)
                If velib = True Then
                    ProcessShifts(ShiftProcessMode.Leave)
                Else
                    Dim b1 As Boolean = CheckHoliday(pd)
                    If b1 = True Then
                        ProcessShifts(ShiftProcessMode.Holiday)
                    Else
                        Dim istatus As Boolean = CheckWeekdayHoliday(pd, BranchId)
                        If istatus = True Then
                            ProcessShifts(ShiftProcessMode.WorkOff)
                        Else
                            ProcessShifts(ShiftProcessMode.Absent)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
#End Region

End Class

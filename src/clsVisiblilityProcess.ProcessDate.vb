' Decides how each attendance day is processed, matches raw punches in the in-memory time log
' against time records already stored, and clears stored results before they are rebuilt.
' processDate and ProcessLastProcessDate choose a ShiftProcessMode from punches, holidays, weekly
' offs and leave, then hand it to ProcessShifts or ReprocessDate. CheckTimeRecord closes an open
' pair from the previous day with the first later punch, runs shift analysis for that pair, and
' removes used or already-processed punches from tblTimeLog so later steps do not count them
' again. Errors are not thrown to callers; each method sets vErrorFlag and vErrorLog and logs
' through objerr.
Imports TimeManager.ShiftPolicy
Imports TimeManager.Leave
Imports TimeManager.Holidays
Imports TimeManager.BranchConfiguration
Imports TimeManager.Organization
Imports TimeManager.Core
Imports TimeManager.EmployeeConfiguration
Imports TimeManager.Employee
Imports TimeManager
Imports TimeManager.Tools
Imports TimeManager.ManagerDashBoard
Imports ErrorHandler

Partial Public Class clsVisiblilityProcess

#Region "Variables"

#End Region


#Region "Subs & Functions"

#Region "AutoProcessor"
    ''' <summary>
    ''' Picks one mode for the date pd and passes it to ProcessShifts. When punches exist, holiday
    ''' and weekly-off checks come first. When no punches exist, leave is checked before holidays,
    ''' so a day with approved leave and no punches counts as leave even if it is also a holiday.
    ''' </summary>
    Private Sub processDate(ByVal pd As Date)
        Dim HolidayFlag As Integer
        ' A flag value of 1 marks punches on a holiday as PresentOnHoliday. Any other value treats
        ' those punches like an ordinary working day.
        HolidayFlag = objFenrotoDataHalper.GetHolidayShowFlag()
        ' FindTimeStamps decides the whole split between present modes and non-present modes, so
        ' it must run before any leave or holiday check.
        If FindTimeStamps(pd) = True Then
            If CheckHoliday(pd) = True Then
                ' Example: punches on a public holiday with the flag at 0 go through the TimeStamp
                ' path, just like a normal day.
                If HolidayFlag = 1 Then
                    ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                Else
                    ProcessShifts(ShiftProcessMode.TimeStamp)
                End If
            Else
                ' The weekly off is checked only when the date is not a holiday, so a holiday that
                ' falls on a weekly off keeps the holiday handling.
                If CheckWeekdayHoliday(pd, BranchId) = True Then
                    ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                Else
                    ' Only while reprocessing, with either flag at 1, can a day that has punches
                    ' still be recorded as leave. A first pass always counts those punches as
                    ' attendance.
                    If ReProFlag = 1 Or LProFlag = 1 Then
                        ' Earned leave is tried before ordinary leave. Both give the same Leave
                        ' mode, so this order only decides which lookup settles the case.
                        If FindValidEarnLeave(pd, EmpID) = True Then
                            ProcessShifts(ShiftProcessMode.Leave)
                        Else
                            If FindValidLeave(pd, EmpID) = True Then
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
            ' With no punches the order of precedence is earned leave, leave, holiday, weekly off.
            ' Absent is the fallback when none of them applies.
            If FindValidEarnLeave(pd, EmpID) = True Then
                ProcessShifts(ShiftProcessMode.Leave)
            Else
                If FindValidLeave(pd, EmpID) = True Then
                    ProcessShifts(ShiftProcessMode.Leave)
                Else
                    If CheckHoliday(pd) = True Then
                        ProcessShifts(ShiftProcessMode.Holiday)
                    Else
                        If CheckWeekdayHoliday(pd, BranchId) = True Then
                            ProcessShifts(ShiftProcessMode.WorkOff)
                        Else
                            ProcessShifts(ShiftProcessMode.Absent)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reconciles tblTimeLog with time records already stored for vEmpId on vProDate at vRBranchId.
    ''' It returns True when it ends normally, including when nothing needed to change, and False on
    ''' any lookup, update or analysis failure. Its side effects are a possible close of the
    ''' previous day's open pair and the removal of consumed punches from tblTimeLog.
    ''' </summary>
    Private Function CheckTimeRecord(vEmpId As Integer, vProDate As Date, vRBranchId As Integer) As Boolean
        Try
            ClearErrors()
            ' The visibility hours come from the shared BranchId, not from vRBranchId. A value of
            ' 0 stops the method with False, whether it comes from an error or from the setting
            ' itself.
            Dim vVisibilityHours As Integer = objFenrotoDataHalper.GetVisibilityHours(BranchId)
            If vVisibilityHours = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetVisibilityHours:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If

            Dim tblLProCrPair As DataTable
            ' A Nothing table means the lookup failed. An empty table means nothing is stored yet
            ' for the date, which leads to the previous-day checks.
            tblLProCrPair = objFenrotoDataHalper.GetProcessedRecordsByABranch(vEmpId, vProDate.ToString("yyyy-MM-dd"), vRBranchId)
            If tblLProCrPair Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : getProcessedRecords:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' Nothing has been processed for this date yet, so the method looks back one day for a
            ' pair that spans midnight.
            If (tblLProCrPair.Rows.Count = 0) Then

                Dim tblCrVisibilityLog As DataTable

                ' Loads the previous day's pairs at this branch. The check below treats an OutTime
                ' of 1900-01-01 00:00 in the chosen row as still open.
                tblCrVisibilityLog = objFenrotoDataHalper.GetInComPairBranch(vEmpId, vProDate.AddDays(-1).ToString("yyyy-MM-dd"), vRBranchId)
                If tblCrVisibilityLog Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetInComPair:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                Else
                    If tblCrVisibilityLog.Rows.Count > 0 Then
                        Dim dvVisibilityLog As New DataView(tblCrVisibilityLog)
                        ' Sorting by OutTime ascending and taking the last row selects the pair
                        ' with the latest OutTime. Because the chosen row is the last after
                        ' sorting, an open pair is picked only when no row of the table has a
                        ' later OutTime.
                        dvVisibilityLog.Sort = "OutTime ASC"
                        tblCrVisibilityLog = dvVisibilityLog.ToTable
                        Dim k As Integer
                        k = tblCrVisibilityLog.Rows.Count - 1
                        ' The fields are read by column position: 0 record id, 1 employee, 2
                        ' branch, 3 date, 4 in time, 5 out time. Any change to the column order of
                        ' the query breaks these reads.
                        Dim vVisibilityRecordId As Integer = Convert.ToInt32(tblCrVisibilityLog.Rows(k).Item(0).ToString())
                        Dim vVisibilityEmpId As Integer = Convert.ToInt32(tblCrVisibilityLog.Rows(k).Item(1).ToString())
                        Dim vVisibilityBranchId As Integer = Convert.ToInt32(tblCrVisibilityLog.Rows(k).Item(2).ToString())
                        Dim vVisibilityDate As Date = Convert.ToDateTime(tblCrVisibilityLog.Rows(k).Item(3).ToString()).ToString("yyyy-MM-dd")
                        Dim vVisibilityInDateTime As Date = Convert.ToDateTime(tblCrVisibilityLog.Rows(k).Item(4).ToString()).ToString("yyyy-MM-dd HH:mm")
                        Dim vVisibilityOutDateTime As Date = Convert.ToDateTime(tblCrVisibilityLog.Rows(k).Item(5).ToString()).ToString("yyyy-MM-dd HH:mm")
                        ' 1900-01-01 00:00 is the value used here for "no out punch yet".
                        If vVisibilityOutDateTime.ToString("yyyy-MM-dd HH:mm") = "1900-01-01 00:00" Then
                            ' The search window runs from the open in time to that time plus the
                            ' visibility hours, inclusive at both ends. Example: in 22:00 with 12
                            ' visibility hours gives a window of 22:00 to 10:00 the next day.
                            Dim rows() As DataRow = tblTimeLog.Select("TimeStamp>='" & vVisibilityInDateTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & vVisibilityInDateTime.AddHours(vVisibilityHours).ToString("yyyy-MM-dd HH:mm") & "'")
                            Dim vLTimeStamp As New DateTime(1900, 1, 1, 0, 0, 0)
                            If rows.Length > 0 Then
                                For Each row As DataRow In rows
                                    Dim vTimeStamp As Date = Convert.ToDateTime(row("TimeStamp")).ToString("yyyy-MM-dd HH:mm")
                                    ' These are strings in fixed-width yyyy-MM-dd HH:mm form, so
                                    ' comparing them follows chronological order. The in punch
                                    ' itself is excluded because the test is strictly greater.
                                    If vVisibilityInDateTime.ToString("yyyy-MM-dd HH:mm") < vTimeStamp.ToString("yyyy-MM-dd HH:mm") Then
                                        ' The running minimum starts at the 1900 value, so the
                                        ' first qualifying punch replaces it and later ones
                                        ' replace it only if they are earlier. Example: punches at
                                        ' 06:06 and 06:05 leave 06:05.
                                        If vLTimeStamp.ToString("yyyy-MM-dd HH:mm") = "1900-01-01 00:00" Then
                                            vLTimeStamp = vTimeStamp
                                        Else
                                            If vTimeStamp < vLTimeStamp Then
                                                vLTimeStamp = vTimeStamp
                                            End If
                                        End If
                                    End If
                                Next
                                ' If no punch after the in time was found, the pair stays open and
                                ' the time log is left unchanged.
                                If vLTimeStamp.ToString("yyyy-MM-dd HH:mm") <> "1900-01-01 00:00" Then
                                    ' Writes the earliest later punch as the out time of the open
                                    ' pair, using its record id. A False result stops the method
                                    ' before any shift analysis runs.
                                    Dim val As Boolean = objFenrotoDataHalper.UpdateTM(vVisibilityRecordId, vVisibilityInDateTime, vLTimeStamp, 0, 1)
                                    If val = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :CheckTimeRecord UpdateTM :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                        End If
                                        Return False
                                    Else
                                        ' Shift analysis is rerun for the previous pair's date and
                                        ' branch. The mode string is empty on a first pass and
                                        ' "Reprocess" when either reprocess flag is 1. A failed
                                        ' analysis returns False after the pair has already been
                                        ' updated.
                                        If ReProFlag <> 1 And LProFlag <> 1 Then
                                            Dim sa As New clsShiftAnalysis(vAccountId, EmpID, vVisibilityDate.ToString("yyyy/MM/dd"), BranchId, vVisibilityBranchId, "", AuxLog)
                                            Dim ProS As Boolean
                                            ProS = sa.ShiftAnalysisTM()
                                            If ProS = False Then
                                                If sa.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = sa.ErrorLog
                                                    objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                                End If
                                                Return False
                                            End If

                                        Else
                                            Dim rsa As New clsShiftAnalysis(vAccountId, EmpID, vVisibilityDate.ToString("yyyy/MM/dd"), BranchId, vVisibilityBranchId, "Reprocess", AuxLog)
                                            Dim RProS As Boolean
                                            RProS = rsa.ShiftAnalysisTM()
                                            If RProS = False Then
                                                If rsa.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = rsa.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                                End If
                                                Return False
                                            End If

                                        End If
                                        ' Removes the punch just used and any punch up to 3
                                        ' minutes after it, so near-duplicate punches are not read
                                        ' as the current day's in punch. Example: out 06:05
                                        ' removes everything from 06:05 to 06:08.
                                        Dim rows1() As DataRow = tblTimeLog.Select("TimeStamp>='" & vLTimeStamp.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & vLTimeStamp.AddMinutes(3).ToString("yyyy-MM-dd HH:mm") & "'")
                                        Dim i As Integer
                                        For i = 0 To rows1.Length - 1
                                            tblTimeLog.Rows.Remove(rows1(i))
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' The previous day has no rows here, so the method looks at time records
                        ' across the previous and current dates instead, and removes the punches
                        ' already used as the latest out time.
                        Dim tblDayTR As DataTable
                        tblDayTR = objFenrotoDataHalper.GetTRByPrCrDateBranch(vEmpId, vProDate.AddDays(-1).ToString("yyyy-MM-dd"), vProDate.ToString("yyyy-MM-dd"), vRBranchId)
                        If tblDayTR Is Nothing Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetTRByPrCrDate:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        Else
                            If tblDayTR.Rows.Count > 0 Then
                                Dim dvVisibilityLog As New DataView(tblDayTR)
                                dvVisibilityLog.Sort = "OutTime ASC"
                                tblDayTR = dvVisibilityLog.ToTable
                                Dim k As Integer
                                k = tblDayTR.Rows.Count - 1
                                Dim vVisibilityRecordId As Integer = Convert.ToInt32(tblDayTR.Rows(k).Item(0).ToString())
                                Dim vVisibilityEmpId As Integer = Convert.ToInt32(tblDayTR.Rows(k).Item(1).ToString())
                                Dim vBranchId As Integer = Convert.ToInt32(tblDayTR.Rows(k).Item(2).ToString())
                                Dim vVisibilityDate As Date = Convert.ToDateTime(tblDayTR.Rows(k).Item(3).ToString()).ToString("yyyy-MM-dd")
                                Dim vVisibilityInDateTime As Date = Convert.ToDateTime(tblDayTR.Rows(k).Item(4).ToString()).ToString("yyyy-MM-dd HH:mm")
                                Dim vVisibilityOutDateTime As Date = Convert.ToDateTime(tblDayTR.Rows(k).Item(5).ToString()).ToString("yyyy-MM-dd HH:mm")
                                ' This uses the same 3-minute window as above, anchored on the
                                ' stored out time of the record with the latest OutTime.
                                Dim rows1() As DataRow = tblTimeLog.Select("TimeStamp>='" & vVisibilityOutDateTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & vVisibilityOutDateTime.AddMinutes(3).ToString("yyyy-MM-dd HH:mm") & "'")
                                Dim i As Integer
                                For i = 0 To rows1.Length - 1
                                    tblTimeLog.Rows.Remove(rows1(i))
                                Next
                            End If
                        End If
                    End If
                End If
            Else
                ' Records exist for the date. Only the row with the latest OutTime is used, to
                ' drop punches the stored records already cover.
                Dim dvVisibilityLog As New DataView(tblLProCrPair)
                dvVisibilityLog.Sort = "OutTime ASC"
                tblLProCrPair = dvVisibilityLog.ToTable
                Dim vLStRecordId As Integer = 0
                Dim vLInTS As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vLOutTS As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vCurrnetRecTS As New DateTime(1900, 1, 1, 0, 0, 0)
                If tblLProCrPair.Rows.Count > 0 Then
                    Dim k As Integer = tblLProCrPair.Rows.Count - 1
                    vLStRecordId = Convert.ToInt32(tblLProCrPair.Rows(k).Item(0).ToString())
                    vLInTS = Convert.ToDateTime(tblLProCrPair.Rows(k).Item(2).ToString()).ToString("yyyy-MM-dd")
                    vLOutTS = Convert.ToDateTime(tblLProCrPair.Rows(k).Item(3).ToString()).ToString("yyyy-MM-dd HH:mm")
                    vCurrnetRecTS = Convert.ToDateTime(tblLProCrPair.Rows(k).Item(4).ToString()).ToString("yyyy-MM-dd HH:mm")
                End If

                ' A set current-record timestamp takes precedence. Every punch at or before it is
                ' removed, including the one at that exact minute.
                If vCurrnetRecTS.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                    Dim rows1() As DataRow = tblTimeLog.Select("TimeStamp<='" & vCurrnetRecTS.ToString("yyyy-MM-dd HH:mm") & "'")
                    Dim i As Integer
                    For i = 0 To rows1.Length - 1
                        tblTimeLog.Rows.Remove(rows1(i))
                    Next
                Else
                    ' Without a current-record timestamp the cut-off is the last out time and uses
                    ' a strict "<", so a punch at exactly that minute stays in the log.
                    Dim rows1() As DataRow = tblTimeLog.Select("TimeStamp<'" & vLOutTS.ToString("yyyy-MM-dd HH:mm") & "'")
                    Dim i As Integer
                    For i = 0 To rows1.Length - 1
                        tblTimeLog.Rows.Remove(rows1(i))
                    Next
                End If
            End If
            ' This is also reached when no branch changed anything, for example when there is no
            ' previous-day record at all.
            Return True
        Catch ex As Exception
            ' Any unexpected error, such as a bad conversion in the positional column reads, ends
            ' here as False with the message logged.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : CheckTimeRecord:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the results stored under one attendance register id: break records, ST records,
    ''' then the totals through DeductTotalHoursEarnHour. Only "NewPair" mode first updates the
    ''' time record itself and takes back the day's day value, as ReStart does, and a failure there
    ''' stops before anything is deleted.
    ''' </summary>
    Private Function DeductAllEntry(vEmpId As Integer, vAttRegId As Integer, vBranchId As Integer, vDeductDate As Date, vDMode As String) As Boolean
        Try
            ClearErrors()
            ' Example: with vDMode "NewPair", a failure in the day-value step returns False and
            ' nothing is deleted. With any other mode the method goes straight to the deletes.
            If vDMode = "NewPair" Then
                Dim DeAbsent As Boolean = objFenrotoDataHalper.UpdateTimeRecordByAttRegId(vAttRegId, 3, vBranchId)
                If DeAbsent = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :DeductAllEntry UpdateTimeRecordByAttRegId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
                ' A failure here returns False without writing to this class's error fields. Any
                ' detail stays on objDeduHour.
                If objDeduHour.DeductDayCalculation(vEmpId, vDeductDate) = False Then Return False
            End If

            ' Failed deletes are turned into exceptions so the catch block below records them with
            ' the "DeductAllEntry :" prefix. If the ST delete fails, the break records are already
            ' gone.
            Dim vBTDeleted As Boolean = objFenrotoDataHalper.DeleteBreakTRByAttRegId(vAttRegId)
            If Not vBTDeleted Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim vSTDeleted As Boolean = objFenrotoDataHalper.DeleteSTRByAttRegId(vAttRegId)
            If Not vSTDeleted Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            ' The date is reduced to its day part by formatting and parsing it again before the
            ' totals are taken back. If this step fails, both deletes have already run.
            Dim vHourDeducted As Boolean = objDeduHour.DeductTotalHoursEarnHour(vEmpId, vAttRegId, CDate(vDeductDate.ToString("yyyy-MM-dd")), "")
            If vHourDeducted = False Then
                ' On this path the failure is logged using objDeduHour's error text. vErrorFlag
                ' and vErrorLog of this class are left as they were.
                If objDeduHour.ErrorFlag Then
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : DeductTotalHoursEarnHour  :-EmployeeId='" & vEmpId & "'" & " Error :" & objDeduHour.ErrorLog, vAccountId)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductAllEntry :" & ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : DeductAllEntry  :-EmployeeId='" & vEmpId & "'" & " Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest moment already covered for vEmpId, as reported by the helper for
    ''' vProcDate. The result is the out time of the final row, or its in time when the out time is
    ''' unset, or midnight of vProcDate when there are no rows. On an error it returns 1900-01-01,
    ''' sets the error fields and does not log.
    ''' </summary>
    Private Function GetEmpLastTimeRecord(ByVal vEmpId As Integer, ByVal vProcDate As Date) As Date
        Dim vLastProcessedTS As New Date(1900, 1, 1)
        Try
            ClearErrors()
            Dim tblProRec As DataTable
            tblProRec = objFenrotoDataHalper.GetEmpLastTimeRecord(vEmpId, vProcDate.ToString("yyyy-MM-dd"))
            If tblProRec Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            If tblProRec.Rows.Count > 0 Then
                Dim vInTime As New Date(1900, 1, 1)
                Dim vOutTime As New Date(1900, 1, 1)
                ' Only the last row in the order the helper returns is kept, because each pass of
                ' the loop overwrites both values.
                For Each row As DataRow In tblProRec.Rows
                    vInTime = Convert.ToDateTime(row("InTime"))
                    vOutTime = Convert.ToDateTime(row("OutTime"))
                Next
                ' Example: a final row with in 08:00 and an out time of 1900-01-01 00:00:00
                ' returns 08:00. The same row with out 17:30 returns 17:30.
                If vOutTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                    ' The string is converted back to Date implicitly, which drops any fractional
                    ' seconds.
                    vLastProcessedTS = vInTime.ToString("yyyy-MM-dd HH:mm:ss")
                Else
                    vLastProcessedTS = vOutTime.ToString("yyyy-MM-dd HH:mm:ss")
                End If
            Else
                ' With no stored record, processing restarts from the start of the requested day.
                vLastProcessedTS = vProcDate.ToString("yyyy-MM-dd 00:00:00")
            End If
            Return vLastProcessedTS
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetEmpLastTimeRecord :" & ex.Message
            Return vLastProcessedTS
        End Try

    End Function
    ''' <summary>
    ''' Loads the records stored for EmpID from LastProTS into the shared tblProcessedRecords, which
    ''' is read later in the same pass. On failure the field is left Nothing and the error is
    ''' recorded only if the helper flagged one.
    ''' </summary>
    Private Sub getProcessedRecords(ByVal LastProTS As Date)
        Try
            tblProcessedRecords = objFenrotoDataHalper.getProcessedRecords(EmpID, LastProTS)
            If tblProcessedRecords Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : getProcessedRecordsDatabaseSide :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
            End If
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : getProcessedRecords :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses a mode for the day of LastProTS in the same way as processDate. The difference is
    ''' that when punches exist on a normal working day, the result is always TimeStamp, with no
    ''' leave check and no use of the reprocess flags. The full timestamp, not only its date, is
    ''' passed on to ReprocessDate.
    ''' </summary>
    Private Sub ProcessLastProcessDate(ByVal LastProTS As Date)
        Dim HolidayFlag As Integer
        HolidayFlag = objFenrotoDataHalper.GetHolidayShowFlag()
        If FindTimeStamps(LastProTS.Date) = True Then
            If CheckHoliday(LastProTS.Date) = True Then
                If HolidayFlag = 1 Then
                    ReprocessDate(ShiftProcessMode.PresentOnHoliday, LastProTS)
                Else
                    ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                End If
            Else
                ' With punches present, only the holiday and weekly-off checks can change the mode
                ' away from TimeStamp on this path.
                If CheckWeekdayHoliday(LastProTS.Date, BranchId) = True Then
                    ReprocessDate(ShiftProcessMode.PresentOnWorkOff, LastProTS)
                Else
                    ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                End If
            End If
        Else
            ' Without punches the precedence is earned leave, leave, holiday, weekly off, then
            ' Absent, the same as in processDate.
            If FindValidEarnLeave(LastProTS.Date, EmpID) = True Then
                ReprocessDate(ShiftProcessMode.Leave, LastProTS)
            Else
                If FindValidLeave(LastProTS.Date, EmpID) = True Then
                    ReprocessDate(ShiftProcessMode.Leave, LastProTS)
                Else
                    If CheckHoliday(LastProTS.Date) = True Then
                        ReprocessDate(ShiftProcessMode.Holiday, LastProTS)
                    Else
                        If CheckWeekdayHoliday(LastProTS.Date, BranchId) = True Then
                            ReprocessDate(ShiftProcessMode.WorkOff, LastProTS)
                        Else
                            ReprocessDate(ShiftProcessMode.Absent, LastProTS)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the day of LastProTS in the given mode. The three present modes walk every shift in
    ''' rowAvailableShifts and call TimeSorter and then UpdateTimeRecord for each one. The other
    ''' modes write a single status through UpdateTimeRecord. Errors are logged and swallowed, so
    ''' callers see them only through vErrorFlag.
    ''' </summary>
    Private Sub ReprocessDate(ByVal Mode As ShiftProcessMode, ByVal LastProTS As Date)
        Try
            If Mode = ShiftProcessMode.TimeStamp Then
                ' The stored records from LastProTS must be loaded before TimeSorter and
                ' UpdateTimeRecord run for the shifts.
                getProcessedRecords(LastProTS)
                For Each row As DataRow In rowAvailableShifts
                    structCurrentShift = New PE2RECurrentShift
                    With structCurrentShift
                        .id = CLng(row("ShiftId"))
                        .InTime = CDate(row("InTime"))
                        .OutTime = CDate(row("OutTime"))
                        .PlusDay = CInt(row("PlusDay"))
                        .IsProcessed = False
                    End With

                    ' The shift window is built on the date of LastProTS using only the hour and
                    ' minute of the shift times, so seconds in those times are ignored.
                    Dim prInTime As Date = LastProTS.Date
                    prInTime = prInTime.AddHours(structCurrentShift.InTime.Hour)
                    prInTime = prInTime.AddMinutes(structCurrentShift.InTime.Minute)
                    Dim prOutTime As Date
                    ' Example: a shift from 22:00 to 06:00 with PlusDay 1 gives a window from
                    ' 22:00 on the day to 06:00 on the next day. With PlusDay 0 both ends fall on
                    ' the same date.
                    If structCurrentShift.PlusDay = 1 Then
                        prOutTime = LastProTS.Date.AddDays(1)
                    Else
                        prOutTime = LastProTS.Date
                    End If
                    prOutTime = prOutTime.AddHours(structCurrentShift.OutTime.Hour)
                    prOutTime = prOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                    ' The list is emptied and then replaced with a new instance for each shift, so
                    ' the time records from one shift are never carried into the next.
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)
                    TimeSorter(prInTime, prOutTime, LastProTS)
                    ' The time record is written once per shift with status "Present", passing
                    ' LastProTS through.
                    UpdateTimeRecord("Present", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.Leave Then
                ' Leave loads the stored records first, while the Holiday, WorkOff and Absent
                ' branches below skip that step.
                getProcessedRecords(LastProTS)
                ' Only RecDate is set on the new record. The list of in and out times is emptied,
                ' so UpdateTimeRecord receives no punches.
                strucTimeRecord = New PE2RETimeRecord
                With strucTimeRecord
                    .RecDate = LastProTS.Date
                End With
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnLeave", LastProTS)

            ElseIf Mode = ShiftProcessMode.Holiday Then
                ' The Holiday, WorkOff and Absent branches differ only in the status string given
                ' to UpdateTimeRecord.
                strucTimeRecord = New PE2RETimeRecord
                With strucTimeRecord
                    .RecDate = LastProTS.Date
                End With
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnHoliday", LastProTS)
            ElseIf Mode = ShiftProcessMode.WorkOff Then
                strucTimeRecord = New PE2RETimeRecord
                With strucTimeRecord
                    .RecDate = LastProTS.Date
                End With
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnWorkOff", LastProTS)
            ElseIf Mode = ShiftProcessMode.Absent Then

                strucTimeRecord = New PE2RETimeRecord
                With strucTimeRecord
                    .RecDate = LastProTS.Date
                End With
                lstInOutTimes.Clear()
                UpdateTimeRecord("Absent", LastProTS)
            ElseIf Mode = ShiftProcessMode.PresentOnHoliday Then
                ' This branch matches the TimeStamp branch except for the status
                ' "PresentOnHoliday".
                getProcessedRecords(LastProTS)
                For Each row As DataRow In rowAvailableShifts
                    structCurrentShift = New PE2RECurrentShift
                    With structCurrentShift
                        .id = CLng(row("ShiftId"))
                        .InTime = CDate(row("InTime"))
                        .OutTime = CDate(row("OutTime"))
                        .PlusDay = CInt(row("PlusDay"))
                        .IsProcessed = False
                    End With

                    Dim prInTime As Date = LastProTS.Date
                    prInTime = prInTime.AddHours(structCurrentShift.InTime.Hour)
                    prInTime = prInTime.AddMinutes(structCurrentShift.InTime.Minute)
                    Dim prOutTime As Date
                    If structCurrentShift.PlusDay = 1 Then
                        prOutTime = LastProTS.Date.AddDays(1)
                    Else
                        prOutTime = LastProTS.Date
                    End If
                    prOutTime = prOutTime.AddHours(structCurrentShift.OutTime.Hour)
                    prOutTime = prOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)
                    TimeSorter(prInTime, prOutTime, LastProTS)
                    UpdateTimeRecord("PresentOnHoliday", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.PresentOnWorkOff Then
                ' This branch matches the TimeStamp branch except for the status
                ' "PresentOnWorkOff".
                getProcessedRecords(LastProTS)
                For Each row As DataRow In rowAvailableShifts
                    structCurrentShift = New PE2RECurrentShift
                    With structCurrentShift
                        .id = CLng(row("ShiftId"))
                        .InTime = CDate(row("InTime"))
                        .OutTime = CDate(row("OutTime"))
                        .PlusDay = CInt(row("PlusDay"))
                        .IsProcessed = False
                    End With

                    Dim prInTime As Date = LastProTS.Date
                    prInTime = prInTime.AddHours(structCurrentShift.InTime.Hour)
                    prInTime = prInTime.AddMinutes(structCurrentShift.InTime.Minute)
                    Dim prOutTime As Date
                    If structCurrentShift.PlusDay = 1 Then
                        prOutTime = LastProTS.Date.AddDays(1)
                    Else
                        prOutTime = LastProTS.Date
                    End If
                    prOutTime = prOutTime.AddHours(structCurrentShift.OutTime.Hour)
                    prOutTime = prOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)
                    TimeSorter(prInTime, prOutTime, LastProTS)
                    UpdateTimeRecord("PresentOnWorkOff", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.Defaulter Then

            End If
        Catch ex As Exception
            ' Because the error is only logged, a failure partway through the shift loop leaves
            ' the shifts already written as they are.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : ReprocessDate :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try
    End Sub


#End Region

#End Region

End Class

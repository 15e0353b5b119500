' Reconciles an employee's clock log with attendance records already stored for a processing date,
' raises "clocked in without shift" notifications to approvers, and picks the reprocessing mode
' for the last processed date. CheckTimeRecord reads stored and incomplete pairs through
' objFenrotoDataHalper. It may complete a previous-day pair with the earliest later punch, then
' trims tblTimeLog so punches already covered are not processed again. SendNotification resolves
' the employee, the attendance register and the approvers, then calls getNotify once per eligible
' approver; getNotify builds the message and link, skips duplicates and stores the notification
' and its action. ProcessLastProcessDate runs a fixed order of checks and calls ReprocessDate
' exactly once, while the methods with error handling report failure through the shared vErrorFlag
' and vErrorLog fields instead of throwing.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Math
Imports TimeManager
Imports TimeManager.Common
Imports TimeManager.PeII
Imports TimeManager.FileToArrayConversion
Imports TimeManager.FenroTo
Imports TimeManager.Shifts
Imports TimeManager.Shifts.ShiftAlgoUsed
Imports TimeManager.Holidays
Imports TimeManager.WeekDays
Imports TimeManager.Leaves.Leave
Imports TimeManager.InComplete
Imports TimeManager.LogTime
Imports TimeManager.Employee
Imports TimeManager.TM
Imports TimeManager.Notification
Imports TimeManager.Data
Imports TimeManager.WorkOnOff
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class clsVariablePattern

#Region "Declarations"

#End Region


#Region "CheckTimeRecord"
    ''' <summary>
    ''' Returns True when the stored records were read and any needed update and analysis succeeded.
    ''' It returns False after a lookup, update or analysis failure, setting vErrorFlag and
    ''' vErrorLog only when the helper or analysis raised its own flag. Its main effect is on the
    ''' shared tblTimeLog, from which it removes punches that stored records already account for. It
    ''' reads the shared rowAvailableShifts, ReProFlag, LProFlag, BranchId and EmpID, and leaves
    ''' structCurrentShift overwritten.
    ''' </summary>
    Private Function CheckTimeRecord(ByVal vEmpId As Integer, ByVal vProDate As DateTime, ByVal vRBranchId As Integer) As Boolean
        Dim flag As Boolean
        Try
            'For Clearing Errors
            Me.ClearErrors()
            Dim tblDB As DataTable
            Dim tblInComplete As DataTable

            ' Formatting to yyyy-MM-dd and parsing back drops the time, so the lookup is by
            ' calendar date only.
            tblDB = objFenrotoDataHalper.GetProcessedRecordsByABranch(vEmpId, CDate(vProDate.ToString("yyyy-MM-dd")), vRBranchId)
            ' Nothing means the lookup failed; an error is logged only if the helper raised its
            ' flag, otherwise the method returns False with no error recorded.
            If tblDB Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class: Function : getProcessedRecords:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                flag = False
                Exit Try
            Else
                ' No stored record exists for this date, so the previous day's incomplete pairs
                ' are examined to see whether today's log can complete one.
                If tblDB.Rows.Count = 0 Then
                    ' The pairs are read for the day before vProDate, which is the same day the
                    ' shift window below is built from.
                    tblInComplete = objFenrotoDataHalper.GetInComPairBranch(vEmpId, CDate(vProDate.AddDays(-1).ToString("yyyy-MM-dd")), vRBranchId)
                    If tblInComplete Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function : GetInComPair:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        flag = False
                        Exit Try
                    Else
                        If tblInComplete.Rows.Count > 0 Then
                            ' Sorting by OutTime ascending and taking the last row selects the
                            ' pair with the latest OutTime. Columns are then read by position 0 to
                            ' 5, so the helper's column order must match these assignments.
                            Dim DV As New DataView(tblInComplete)
                            DV.Sort = "OutTime ASC"
                            tblInComplete = DV.ToTable

                            Dim yvProDate As DateTime = vProDate.AddDays(-1)

                            Dim index As Integer = tblInComplete.Rows.Count - 1
                            ' OutTimeId is the key of the stored pair that UpdateTM changes
                            ' further down.
                            Dim OutTimeId As Integer = Convert.ToInt32(tblInComplete.Rows(index)(0).ToString)
                            Dim Prevshiftid As Integer = Convert.ToInt32(tblInComplete.Rows(index)(1).ToString)
                            Dim PrevOrgNo As Integer = Convert.ToInt32(tblInComplete.Rows(index)(2).ToString)
                            ' Each value is formatted and parsed back to drop the seconds (and,
                            ' for PrevInDate, the whole time), so the later comparisons work to
                            ' the minute.
                            Dim PrevInDate As Date = CDate(Convert.ToDateTime(tblInComplete.Rows(index)(3).ToString).ToString("yyyy-MM-dd"))
                            Dim PrevOutTime As DateTime = CDate(Convert.ToDateTime(tblInComplete.Rows(index)(4).ToString).ToString("yyyy-MM-dd HH:mm"))
                            Dim PrevInTime As DateTime = CDate(Convert.ToDateTime(tblInComplete.Rows(index)(5).ToString).ToString("yyyy-MM-dd HH:mm"))

                            ' 1900-01-01 00:00 serves as the "no value" marker throughout this
                            ' method; if rowAvailableShifts is empty, both window ends keep that
                            ' marker.
                            Dim yPrevInTime As New DateTime(1900, 1, 1)
                            Dim yPrevOutTime As New DateTime(1900, 1, 1)


                            'Getting Next Shift To Take OutIn Time Limit
                            For Each rowShift As DataRow In rowAvailableShifts
                                structCurrentShift = New PE2RECurrentShift
                                With structCurrentShift
                                    .id = rowShift("ShiftId")
                                    .InTime = CDate(rowShift("InTime"))
                                    .OutTime = CDate(rowShift("OutTime"))
                                    .PlusDay = CInt(rowShift("PlusDay"))
                                    .IsProcessed = False
                                End With

                                ' The window starts on the previous day at the shift's in-time to
                                ' the minute; for an in-time of 22:00, yPrevInTime becomes the
                                ' previous day at 22:00.
                                yPrevInTime = yvProDate
                                yPrevInTime = yPrevInTime.AddHours(structCurrentShift.InTime.Hour)
                                yPrevInTime = yPrevInTime.AddMinutes(structCurrentShift.InTime.Minute)

                                ' PlusDay = 1 moves the end onto the next calendar day: in 22:00,
                                ' out 06:00 with PlusDay 1 gives a window from 22:00 the previous
                                ' day to 06:00 on vProDate, while PlusDay 0 keeps both ends on the
                                ' previous day.
                                If structCurrentShift.PlusDay = 1 Then
                                    yPrevOutTime = yvProDate.AddDays(1)
                                Else
                                    yPrevOutTime = yvProDate
                                End If
                                yPrevOutTime = yPrevOutTime.AddHours(structCurrentShift.OutTime.Hour)
                                yPrevOutTime = yPrevOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                            Next


                            ''83.Scenario
                            If PrevInTime.ToString("yyyy-MM-dd HH:mm") = "1900-01-01 00:00" Then
                                ''87.
                                Dim drTimeStamp() As DataRow = tblTimeLog.Select("TimeStamp>='" & yPrevInTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & yPrevOutTime.ToString("yyyy-MM-dd HH:mm") & "'")
                                ' This block is reached only when the selected pair's in-time is
                                ' the 1900 marker, and the Select above bounds the window
                                ' inclusively at both ends. FirstTimeStamp ends as the earliest
                                ' punch in that window strictly later than PrevOutTime, or stays
                                ' at the marker when none qualifies.
                                Dim FirstTimeStamp As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)

                                If drTimeStamp.Length > 0 Then
                                    For Each drTime As DataRow In drTimeStamp
                                        Dim RowTS As DateTime = CDate(Convert.ToDateTime(drTime("TimeStamp")).ToString("yyyy-MM-dd HH:mm"))
                                        ' Fixed-width yyyy-MM-dd HH:mm strings order the same way
                                        ' as the times, so a punch in the same minute as
                                        ' PrevOutTime is not later and is skipped. Example:
                                        ' PrevOutTime 05:58 with punches at 05:58, 06:02 and 06:10
                                        ' gives FirstTimeStamp 06:02.
                                        If PrevOutTime.ToString("yyyy-MM-dd HH:mm") < RowTS.ToString("yyyy-MM-dd HH:mm") Then

                                            If FirstTimeStamp.ToString("yyyy-MM-dd HH:mm") = "1900-01-01 00:00" Then
                                                FirstTimeStamp = RowTS
                                            Else
                                                If RowTS < FirstTimeStamp Then
                                                    FirstTimeStamp = RowTS
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' The stored pair is changed through UpdateTM with PrevOutTime
                                    ' and FirstTimeStamp only when a qualifying punch was found,
                                    ' and this happens before any shift analysis runs.
                                    If FirstTimeStamp.ToString("yyyy-MM-dd HH:mm") <> "1900-01-01 00:00" Then
                                        ''Update TR Table
                                        flag = objFenrotoDataHalper.UpdateTM(OutTimeId, PrevOutTime, FirstTimeStamp, 0, 1)
                                        ' A failed update stops here, so shift analysis never runs
                                        ' for a pair whose change was not saved.
                                        If flag = False Then
                                            If objFenrotoDataHalper.ErrorFlag Then
                                                vErrorFlag = True
                                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                                objerr.GetErrorMessage("Variable Class : Function :CheckTimeRecord UpdateTM :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                            End If
                                            flag = False
                                            Exit Try
                                        Else
                                            Dim drb As clsShiftAnalysis
                                            Dim rb As Boolean

                                            ' Normal runs analyse PrevInDate with an empty mode,
                                            ' and when ReProFlag or LProFlag is 1 the same
                                            ' analysis runs with "Reprocess". Both calls use the
                                            ' pair's PrevOrgNo and the shared BranchId, not
                                            ' vRBranchId.
                                            If ReProFlag <> 1 And LProFlag <> 1 Then
                                                'Absent Shift Analysis
                                                drb = New clsShiftAnalysis(vAccountId, EmpID, CDate(PrevInDate.ToString("yyyy/MM/dd")), BranchId, PrevOrgNo, "", AuxLog)
                                                ' Failure exits with False before any punches are
                                                ' removed, so tblTimeLog is left unchanged, although
                                                ' the UpdateTM change has already been made.
                                                rb = drb.ShiftAnalysisTM()
                                                If rb = False Then
                                                    If drb.ErrorFlag Then
                                                        vErrorFlag = True
                                                        vErrorLog = drb.ErrorLog
                                                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    End If
                                                    flag = False
                                                    Exit Try
                                                End If
                                            Else
                                                'SecondLast employee shift analysis
                                                drb = New clsShiftAnalysis(vAccountId, EmpID, CDate(PrevInDate.ToString("yyyy/MM/dd")), BranchId, PrevOrgNo, "Reprocess", AuxLog)
                                                rb = drb.ShiftAnalysisTM()
                                                If rb = False Then
                                                    If drb.ErrorFlag Then
                                                        vErrorFlag = True
                                                        vErrorLog = drb.ErrorLog
                                                        objerr.GetErrorMessage("Variable Class Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    End If
                                                    flag = False
                                                    Exit Try
                                                End If
                                            End If

                                            ''Remove the Timestamp form tblTimeLog
                                            Dim arrRemoveTreeRow() As DataRow = tblTimeLog.Select("TimeStamp>='" & FirstTimeStamp.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & FirstTimeStamp.AddMinutes(3).ToString("yyyy-MM-dd HH:mm") & "'")
                                            ' The removal window runs from FirstTimeStamp to three
                                            ' minutes later, inclusive; FirstTimeStamp 06:02
                                            ' removes punches from 06:02 up to 06:05 exactly. Rows
                                            ' are first collected with Select and then removed, so
                                            ' removing them does not disturb the collection being
                                            ' iterated.
                                            For intRow As Integer = 0 To arrRemoveTreeRow.Length - 1
                                                tblTimeLog.Rows.Remove(arrRemoveTreeRow(intRow))
                                            Next intRow
                                        End If
                                    End If
                                End If

                            End If
                        Else
                            ''OR Without InComPair
                            Dim tblDB2 As DataTable
                            ' With no incomplete pair, stored pairs spanning the previous and
                            ' current dates are read instead. This path changes no stored data and
                            ' only trims tblTimeLog.
                            tblDB2 = objFenrotoDataHalper.GetTRByPrCrDateBranch(vEmpId, CDate(vProDate.AddDays(-1).ToString("yyyy-MM-dd")), CDate(vProDate.ToString("yyyy-MM-dd")), vRBranchId)

                            If tblDB2 Is Nothing Then
                                If objFenrotoDataHalper.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("Variable Class : Function : GetTRByPrCrDateBranch:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                End If
                                flag = False
                                Exit Try
                            Else
                                If tblDB2.Rows.Count > 0 Then

                                    ' As in the incomplete-pair branch, the row with the latest
                                    ' OutTime is used and its columns are read by position.
                                    Dim DV2 As New DataView(tblDB2)
                                    DV2.Sort = "OutTime ASC"
                                    tblDB2 = DV2.ToTable

                                    Dim index2 As Integer = tblDB2.Rows.Count - 1
                                    Dim OutTimeId As Integer = Convert.ToInt32(tblDB2.Rows(index2)(0).ToString)
                                    Dim Prevshiftid As Integer = Convert.ToInt32(tblDB2.Rows(index2)(1).ToString)
                                    Dim PrevOrgNo As Integer = Convert.ToInt32(tblDB2.Rows(index2)(2).ToString)
                                    Dim PrevInDate As Date = CDate(Convert.ToDateTime(tblDB2.Rows(index2)(3).ToString).ToString("yyyy-MM-dd"))
                                    Dim PrevOutTime As DateTime = CDate(Convert.ToDateTime(tblDB2.Rows(index2)(4).ToString).ToString("yyyy-MM-dd HH:mm"))
                                    Dim PrevInTime As DateTime = CDate(Convert.ToDateTime(tblDB2.Rows(index2)(5).ToString).ToString("yyyy-MM-dd HH:mm"))

                                    ' Punches from the chosen pair's in-time up to three minutes
                                    ' later are removed, so the caller does not process them
                                    ' again.
                                    Dim arrRemoveTreeRow() As DataRow = tblTimeLog.Select("TimeStamp>='" & PrevInTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & PrevInTime.AddMinutes(3).ToString("yyyy-MM-dd HH:mm") & "'")
                                    For intRow As Integer = 0 To arrRemoveTreeRow.Length - 1
                                        tblTimeLog.Rows.Remove(arrRemoveTreeRow(intRow))
                                    Next intRow

                                End If

                            End If
                        End If

                    End If


                Else

                    ' Stored records exist for the date, and the latest one by OutTime decides how
                    ' much of the log is already covered. The column positions differ from the
                    ' pair tables above: column 3 is read as the in-time, column 4 as the
                    ' out-time, and column 2 is parsed as a date.
                    Dim DV As New DataView(tblDB)
                    DV.Sort = "OutTime ASC"
                    tblDB = DV.ToTable

                    Dim index As Integer = 0
                    Dim Prevshiftid As Integer = 0
                    Dim CurrOrgNo As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim CurrOutTime As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim CurrInTime As New DateTime(1900, 1, 1, 0, 0, 0)

                    ' This branch is entered only when there is at least one row, so this guard
                    ' always passes and the 1900 defaults are always replaced.
                    If tblDB.Rows.Count > 0 Then
                        index = tblDB.Rows.Count - 1
                        Prevshiftid = Convert.ToInt32(tblDB.Rows(index)(0).ToString)
                        CurrOrgNo = CDate(Convert.ToDateTime(tblDB.Rows(index)(2).ToString).ToString("yyyy-MM-dd"))
                        CurrInTime = CDate(Convert.ToDateTime(tblDB.Rows(index)(3).ToString).ToString("yyyy-MM-dd HH:mm"))
                        CurrOutTime = CDate(Convert.ToDateTime(tblDB.Rows(index)(4).ToString).ToString("yyyy-MM-dd HH:mm"))


                    End If

                    ' A real out-time causes every punch up to and including it to be removed.
                    ' Otherwise only punches strictly before the in-time are removed, which keeps
                    ' the in-punch itself and everything after it. Example: in 09:00 and out 17:30
                    ' removes all punches at or before 17:30, while in 09:00 with no out removes
                    ' only those before 09:00.
                    If CurrOutTime.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                        ''75 & 77.Scenario
                        ''Remove All Before CurrOutTime
                        Dim taRemoveTreeRow() As DataRow = tblTimeLog.Select("TimeStamp<='" & CurrOutTime.ToString("yyyy-MM-dd HH:mm") & "'")
                        For intRow As Integer = 0 To taRemoveTreeRow.Length - 1
                            tblTimeLog.Rows.Remove(taRemoveTreeRow(intRow))
                        Next

                    Else
                        Dim taRemoveTreeRow() As DataRow = tblTimeLog.Select("TimeStamp<'" & CurrInTime.ToString("yyyy-MM-dd HH:mm") & "'")
                        For intRow As Integer = 0 To taRemoveTreeRow.Length - 1
                            tblTimeLog.Rows.Remove(taRemoveTreeRow(intRow))
                        Next
                    End If

                End If

            End If

            ' Every path that does not exit early reaches this line, so True here means no failure
            ' occurred, even when nothing was changed.
            flag = True
            Exit Try

        Catch ex As Exception
            ' Exceptions, for example from a column value that Convert.ToInt32 or
            ' Convert.ToDateTime cannot parse, are recorded in the shared error fields and logged,
            ' and the method returns False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : CheckTimeRecord:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
            flag = False
            Exit Try
        End Try

        Return flag
    End Function

#End Region

#Region "SendNotification"
    ''' <summary>
    ''' Handles the "clocked in without shift" case, flag 11, for one employee and date. Register
    ''' flagging and approver notification happen only when CheckPresentWOShiftorApp returns False
    ''' with no error. Returns True when that work finished or was not needed. Every failure is
    ''' raised as an exception and caught here, which sets vErrorFlag and vErrorLog with a
    ''' SendNotification prefix; unlike CheckTimeRecord, nothing is written to objerr.
    ''' </summary>
    Private Function SendNotification(ByVal vEmpId As Integer, ByVal vProDate As Date) As Boolean
        Try
            Dim tblEmpDetails As DataTable
            tblEmpDetails = objFenrotoDataHalper.GetEmpDetails(vEmpId)
            ' A Nothing table is treated as a failure even if the helper's error flag is not set.
            If tblEmpDetails Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            Dim EmpName As String = String.Empty
            Dim EmpCode As String = String.Empty
            Dim EmpBranchName As String = String.Empty
            Dim EmpBranchCode As String = String.Empty
            Dim EmpBranchId As Integer = 0
            ' If several rows come back, the last one wins. With no rows, the name and codes stay
            ' empty and the branch id stays 0, so the register lookup below runs with branch 0.
            If tblEmpDetails.Rows.Count > 0 Then
                For Each drEmp As DataRow In tblEmpDetails.Rows
                    EmpName = Convert.ToString(drEmp("EmpName"))
                    EmpCode = Convert.ToString(drEmp("EmpCode"))
                    EmpBranchId = Convert.ToInt32(drEmp("BranchId"))
                    EmpBranchName = Convert.ToString(drEmp("BranchName"))
                    EmpBranchCode = Convert.ToString(drEmp("BranchCode"))
                Next
            End If

            ''112. Empl Designation Id
            Dim EmpDesigId As Integer = objFenrotoDataHalper.GetEmpDesigId(vEmpId)
            ' A designation id of 0 is an error only when the helper says so; otherwise 0 is kept
            ' and compared against approver designations below.
            If EmpDesigId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            '1. Employee Attendance Regster Id
            Dim AttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(vEmpId, CDate(vProDate.ToString("yyyy-MM-dd")), EmpBranchId)
            ' Unlike the designation lookup, 0 here always aborts, because the flag update and
            ' every notification below are written against this register id.
            If AttRegId = 0 Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            '2.Getting PresentOnOrApprovalOrWorkOffAttended
            Dim blnPWOrWOAttended As Boolean = objFenrotoDataHalper.CheckPresentWOShiftorApp(vEmpId, CDate(vProDate.ToString("yyyy-MM-dd")))
            ' False is ambiguous, so it counts as an error only when the helper's flag is set;
            ' otherwise it is the case that triggers flagging and notification.
            If blnPWOrWOAttended = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            'Update Attendance Flag
            If blnPWOrWOAttended = False Then
                ' The register is flagged 11, the same value passed to getNotify below, so the
                ' attendance flag and the stored action carry the same code.
                Dim vChk As Boolean = objFenrotoDataHalper.UpdateLateEarlyFlag(AttRegId, 11)
                If vChk = False Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If

                '3.Getting Noti Approval Emp Ids
                Dim tblAppEmpIds As DataTable
                tblAppEmpIds = objFenrotoDataHalper.GetNotiAprrovalEmpIds(vEmpId)
                If tblAppEmpIds Is Nothing Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If

                '4.Default Noti Approval Emp Ids
                If tblAppEmpIds.Rows.Count = 0 Then
                    ' Configured approvers take precedence, and the default rule list is consulted
                    ' only when the first lookup returns an empty table.
                    tblAppEmpIds = objFenrotoDataHalper.GetDefaultNotiAppRuleEmpIds(vEmpId)
                    If tblAppEmpIds Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If

                If tblAppEmpIds.Rows.Count > 0 Then
                    For Each drRow As DataRow In tblAppEmpIds.Rows
                        Dim N_REmpId As Integer = Convert.ToInt32(drRow("EmpId"))
                        Dim N_RDesigId As Integer = Convert.ToInt32(drRow("DesId"))

                        ' An approver is skipped when it is the employee in the shared EmpID field
                        ' or when it has the same designation id as the employee.
                        If EmpID <> N_REmpId Then
                            If EmpDesigId <> N_RDesigId Then
                                Dim Alefu As String = "ALEFlagReq"
                                ' The approver goes into getNotify's vEmpID and the employee into
                                ' vREmpId, which is the id placed in the link. Swapping these
                                ' would change who the notification and stored action are recorded
                                ' against.
                                Dim vNoti As Boolean = getNotify(AttRegId, N_REmpId, EmpName, EmpCode, EmpBranchName, EmpBranchCode, vProDate, Alefu, vEmpId, 11, EmpBranchId)
                                ' getNotify sets vErrorFlag whenever it returns False, so any
                                ' failed notification throws, and the remaining approvers are not
                                ' processed.
                                If vNoti = False Then
                                    If vErrorFlag Then
                                        Throw New Exception(vErrorLog)
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

            End If


            Return True

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "SendNotification :" & ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "GetNotification"
    ''' <summary>
    ''' Creates one notification and its action record for an attendance register entry, unless an
    ''' action already exists for the same register entry, vEmpID, flag and action type. vAttFlag 1,
    ''' 3, 7, 9 and 11 map to action types 2, 4, 8, 10 and 12 (the flag plus one), each with its own
    ''' message. Any other flag leaves the message empty and the action type 0. Returns False with
    ''' vErrorFlag and vErrorLog set on any failure.
    ''' </summary>
    Public Function getNotify(ByVal vAttRegId As Integer, ByVal vEmpID As Integer, ByVal vEmpName As String, ByVal vEmpcode As String, ByVal vBranchName As String, ByVal vBranchCode As String, ByVal vAttDate As DateTime, ByVal URLType As String, ByVal vREmpId As Integer, ByVal vAttFlag As Integer, ByVal vBranchId As Integer) As Boolean
        Try

            '1.Get .Html Url
            Dim NotiURL As String
            NotiURL = objCommon.GetActionURL(URLType)
            ' An empty URL is the only failure signal checked here, so an empty configured URL
            ' also aborts.
            If NotiURL = "" Then
                Throw New Exception(objCommon.ErrorLog)
            End If

            ''2.Get Message
            Dim RMessage As String = String.Empty
            Dim ActionURLType As Integer = 0

            If vAttFlag = 1 Then
                ActionURLType = 2
                ' Example: name A, code 7, branch B, branch code 3 gives "A(7) From B(3) has
                ' clocked in late" followed by the date as dd-MM-yyyy; the nested Convert.ToString
                ' calls only concatenate.
                RMessage = Convert.ToString(Convert.ToString(vEmpName & Convert.ToString("(") & vEmpcode & ") From " & vBranchName & "(") & vBranchCode & ") has clocked in late " & vAttDate.ToString("dd-MM-yyyy"))
            End If

            If vAttFlag = 3 Then
                ActionURLType = 4
                RMessage = Convert.ToString(Convert.ToString(vEmpName & Convert.ToString("(") & vEmpcode & ") From " & vBranchName & "(") & vBranchCode & ") has clocked out Early " & vAttDate.ToString("dd-MM-yyyy"))
            End If

            If vAttFlag = 7 Then
                ActionURLType = 8
                RMessage = Convert.ToString(Convert.ToString(vEmpName & Convert.ToString("(") & vEmpcode & ") From " & vBranchName & "(") & vBranchCode & ") has clocked in Early " & vAttDate.ToString("dd-MM-yyyy"))
            End If

            If vAttFlag = 9 Then
                ActionURLType = 10
                RMessage = Convert.ToString(Convert.ToString(vEmpName & Convert.ToString("(") & vEmpcode & ") From " & vBranchName & "(") & vBranchCode & ") has clocked out Late " & vAttDate.ToString("dd-MM-yyyy"))
            End If

            If vAttFlag = 11 Then
                ActionURLType = 12
                RMessage = Convert.ToString(Convert.ToString(vEmpName & Convert.ToString("(") & vEmpcode & ") From " & vBranchName & "(") & vBranchCode & ") has clocked in without Shift " & vAttDate.ToString("dd-MM-yyyy"))

            End If

            ''Check Late Early Action Already Exist
            Dim chkLEAction As Boolean
            ' The existence check means that repeated runs for the same entry add nothing. A False
            ' result is an error only when the helper's flag is set.
            chkLEAction = objFenrotoDataHalper.CheckLateEarlyActionExits(vAttRegId, vEmpID, vAttFlag, ActionURLType)
            If chkLEAction = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            If chkLEAction = False Then

                'Add CurrentDate AND Time

                Dim vClock As Date = Now
                ' Now is copied into a DateTime truncated to the whole second. The same value is
                ' passed to both AddNotifications and GetNotiId, so the lookup can match the row
                ' just added on every field, including its time.
                Dim vCToday As New DateTime(vClock.Year, vClock.Month, vClock.Day, vClock.Hour, vClock.Minute, vClock.Second)

                ''3.Add Notification
                NotiURL = NotiURL & "&EmpId=" & vREmpId & "&Bid=" & vBranchId & "&AttDate=" & vAttDate.ToString("dd-MM-yyyy")

                Dim bln As Boolean
                ' The link has query values appended, for example "&EmpId=42&Bid=3&AttDate="
                ' followed by the date as dd-MM-yyyy, before the notification is added.
                bln = objNoty.AddNotifications(NotiURL, RMessage, vREmpId, vEmpID, 1, "RAttendance", Convert.ToString(vAttRegId), CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")))
                If bln = False Then
                    Throw New Exception(objNoty.ErrorLog)
                End If

                '4.Get Notify Id
                Dim NotyId As Integer = 0
                ' The new id is found by searching with exactly the values just inserted rather
                ' than being returned by the insert, so the arguments of both calls must stay
                ' identical.
                NotyId = objNoty.GetNotiId(NotiURL, RMessage, vREmpId, vEmpID, 1, "RAttendance", Convert.ToString(vAttRegId), CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")))
                ' An id of 0 with no error flag is not a failure: the method goes on to return
                ' True without storing an action.
                If NotyId = 0 Then
                    If objNoty.ErrorFlag Then
                        Throw New Exception(objNoty.ErrorLog)
                    End If
                End If

                ' Each block stores an action carrying the same flag value. Flags 1, 3, 5, 7, 9
                ' and 11 are stored, and any other value stores nothing.
                If NotyId <> 0 Then

                    'Late Arrival=1
                    If vAttFlag = 1 Then
                        bln = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, NotyId, 1, vEmpID, CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                        If bln = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    'Early Depature=3
                    If vAttFlag = 3 Then
                        bln = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, NotyId, 3, vEmpID, CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                        If bln = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    'Without Shift Noti       
                    If vAttFlag = 5 Then
                        bln = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, NotyId, 5, vEmpID, CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                        If bln = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    'Early Arrival=7
                    If vAttFlag = 7 Then
                        bln = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, NotyId, 7, vEmpID, CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                        If bln = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    'Late Departure=9
                    If vAttFlag = 9 Then
                        bln = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, NotyId, 9, vEmpID, CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                        If bln = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If

                    'Clock In Without Shift=11
                    If vAttFlag = 11 Then
                        bln = objFenrotoDataHalper.StoreLateEarlyAction(vAttRegId, NotyId, 11, vEmpID, CDate(vCToday.ToString("yyyy-MM-dd HH:mm:ss")), 0)
                        If bln = False Then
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


#Region "Get Processed Records"

    ''' <summary>
    ''' Get Processed Records
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub getProcessedRecords(ByVal LastProTS As Date)
        Try
            ' Fills the shared tblProcessedRecords for EmpID from LastProTS. When the helper
            ' returns Nothing without raising its flag, the table is left as Nothing and no error
            ' is recorded, so callers have to test for Nothing themselves.
            tblProcessedRecords = objFenrotoDataHalper.getProcessedRecords(EmpID, LastProTS)
            If tblProcessedRecords Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : getProcessedRecordsDatabaseSide :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Exit Sub
            End If

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : getProcessedRecords :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Exit Sub
        End Try

    End Sub

#End Region

#Region "ProcessLastProcessDate"
    ''' <summary>
    ''' Last Process Date Processing
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessLastProcessDate(ByVal LastProTS As Date, ByVal vPWO As Integer)
        Dim HolidayShowFlag As Integer
        ' The holiday display setting is read on every call. A value of 1 reprocesses a worked
        ' holiday as PresentOnHoliday, and any other value reprocesses it as an ordinary TimeStamp
        ' day.
        HolidayShowFlag = objFenrotoDataHalper.GetHolidayShowFlag()

        'First Check : Find TimeStamps on Pr Cr Date
        'Second Check : Pr Cr Date is Present Work on Holiday OR Present Work On Work Off
        'Third Check : Get Applicable Shift on prcrDate

        If FindTimeStamps(LastProTS.Date) Then
            ' When the date has punches, vPWO = 1 first requires a valid shift, and without one
            ' the date is reprocessed as Absent despite the punches. Any other vPWO skips the
            ' shift check.
            If vPWO = 1 Then
                If CheckValidShift(LastProTS.Date) Then
                    ' Holidays are checked before weekly offs, so a date that is both is treated
                    ' as a holiday.
                    If CheckHoliday(LastProTS.Date) Then
                        If HolidayShowFlag = 1 Then
                            ReprocessDate(ShiftProcessMode.PresentOnHoliday, LastProTS)
                        Else
                            ReprocessDate(ShiftProcessMode.TimeStamp, LastProTS)
                        End If
                    Else
                        ' Example: punches present, no holiday, and a weekly off for the shared
                        ' BranchId gives PresentOnWorkOff, while a plain working day gives
                        ' TimeStamp.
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
                If CheckHoliday(LastProTS.Date) Then
                    If HolidayShowFlag = 1 Then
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
            'Check on Leave Flag
            If FindValidEarnLeave(LastProTS.Date, EmpID) Then   'Leave Processing
                ' Without punches, earned leave is checked before other leave, and either one
                ' gives Leave mode. Leave therefore outranks a holiday or weekly off on a date
                ' with no punches.
                ReprocessDate(ShiftProcessMode.Leave, LastProTS)
            Else
                If FindValidLeave(LastProTS.Date, EmpID) Then   'Leave Processing
                    ReprocessDate(ShiftProcessMode.Leave, LastProTS)
                Else
                    'First Check : Check Holiday
                    'Second Check : Check Week Days Holiday
                    'Third Check : Check Absent

                    If CheckHoliday(LastProTS.Date) Then
                        ReprocessDate(ShiftProcessMode.Holiday, LastProTS)

                    Else
                        ' With no punches and no leave, the order is holiday, then weekly off for
                        ' BranchId, then Absent. Every path through this method ends in exactly
                        ' one ReprocessDate call.
                        If CheckWeekdayHoliday(LastProTS.Date, BranchId) Then
                            ReprocessDate(ShiftProcessMode.WorkOff, LastProTS)
                        Else
                            ReprocessDate(ShiftProcessMode.Absent, LastProTS)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

End Class

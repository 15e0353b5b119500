' Recomputes an employee's attendance for one branch, one day at a time, and writes the resulting
' attendance-register and time-record rows through objFenrotoDataHalper. Start is the entry point.
' It clears previously derived entries for the processing date and the day before, then works out
' the first date to process from the branch's last download and last process timestamps, the
' employee's transfer date and their date of joining. For each day it loads already processed
' records and fetches the time log with one of four variants chosen by the employee's FP and PWD
' approval settings, then checks and processes that day. UpdateTimeRecord writes one day's status
' and the in/out pairs held in the shared lstInOutTimes, comparing them with tblProcessedRecords.
' Both methods report failure by setting vErrorFlag and vErrorLog, logging through objerr and
' returning False.
Partial Public Class cls24HoursSimpleProcess

#Region "Property And Variable"

#End Region

#Region "Log Methods/Functions"


    ''' <summary>
    ''' Returns True only when every step succeeds. It reads the shared fields EmpID, AuxLog,
    ''' lstInOutTimes and tblProcessedRecords, so the caller must fill them for the date of
    ''' LastProTS before calling.
    ''' </summary>
    Private Function UpdateTimeRecord(ByVal vStatus As String, ByVal LastProTS As DateTime) As Boolean
        Dim rslt As Boolean = False
        Try
            ' Resets the error state so that a vErrorFlag seen later in this call comes from this
            ' call only.
            ClearErrors()
            ' In aux-log mode only the "Present" status is written. Any other status leaves
            ' through Exit Function, which returns the Boolean default of False without setting an
            ' error.
            If AuxLog = 1 Then
                If vStatus <> "Present" Then
                    Exit Function
                End If
            End If

            Dim CurBranchId As Integer = GetBranchIdByEmpId(EmpID)

            ' For an Integer, Nothing compares as 0. A zero branch id is therefore treated as "not
            ' found". If the lookup already raised vErrorFlag, that error is kept and no second
            ' message is logged.
            If CurBranchId = Nothing Then
                If vErrorFlag = True Then
                    Return False
                End If
                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :UpdateTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                Return False
            End If

            ' The status name is mapped to its id once, and that id is reused for the register
            ' insert, update and lookup below.
            Dim AttStatusId As Integer = GetAttendaceStatusID(vStatus)

            ' Dates are passed as "yyyy/MM/dd" throughout this method, so each register call for
            ' the day uses the same date key.
            Dim AttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, LastProTS.ToString("yyyy/MM/dd"), CurBranchId)
            ' A zero id means either that no register row exists or that the lookup failed.
            ' ErrorFlag separates the two cases, and only a missing row leads to an insert.
            If AttRegId = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : UpdateTimeRecord GetAttendanceRegId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                End If
                Dim rslt2 As Boolean = False
                ' Aux-log mode inserts through its own store method, while the normal mode uses
                ' StoreAttendanceRegister. Both receive the same arguments.
                If AuxLog = 1 Then
                    rslt2 = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, LastProTS.ToString("yyyy/MM/dd"), AttStatusId, CurBranchId)
                Else
                    rslt2 = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), AttStatusId, CurBranchId)
                End If
                If rslt2 = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :UpdateTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            Else
                rslt = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), AttStatusId, CurBranchId)
                ' An update that returns False without ErrorFlag is not an error here, and
                ' processing continues to the time records.
                If rslt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : UpdateTimeRecord UpdateAttendanceRegister1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                End If
            End If

            ' Statuses that carry in/out times get their time records written. The four
            ' non-attendance statuses go to the else branch, which can only promote the day to
            ' present.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then

                ' This register id becomes the parent key for every time record saved below. A
                ' zero result stops the method even when ErrorFlag is not set.
                Dim AttTMId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, LastProTS.ToString("yyyy/MM/dd"), AttStatusId, CurBranchId)
                If AttTMId = Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : UpdateTimeRecord GetAttendanceRegisterId1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

                If lstInOutTimes.Count > 0 Then
                    For Each x In lstInOutTimes
                        Dim vShiftId As Integer = x.Shift_id
                        Dim vRecDate = x.RecDate
                        Dim vInTime = x.InTime
                        Dim vOutTime = x.OutTime
                        Dim vDefaulter = x.Defaulter
                        Dim vApproved = x.Approved

                        'Check TimerecordId Available if not then check for InTime+shiftid
                        Dim ValidEntry As DataRow() = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If (ValidEntry.Length = 0) Then
                            ' With no exact match, it looks again without the out time. This finds
                            ' an earlier row for the same shift and in time whose out time has
                            ' since changed.
                            Dim selectedRows As DataRow() = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            If (selectedRows.Length = 0) Then 'No Record
                                ' The time record is saved under the class field BranchId, not
                                ' under CurBranchId from the employee lookup.
                                Dim rslt2 As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, AttTMId, vShiftId, vRecDate, vInTime, vOutTime, vDefaulter, vApproved, BranchId)
                                If rslt2 = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :UpdateTimeRecord SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If
                            Else 'Record Exists
                                ' Only a single partial match is updated. When two or more rows
                                ' share the same shift, date and in time, they are all left
                                ' unchanged.
                                If (selectedRows.Length = 1) Then
                                    For Each dr As DataRow In selectedRows
                                        Dim Recid As Integer = CInt(dr("id"))
                                        Dim vValid As Integer = CInt(dr("ValidEntry"))
                                        ' A null remark is treated as empty so that the comparison
                                        ' below works. IIf evaluates both arguments, but reading a
                                        ' DBNull item here does not throw.
                                        Dim vRemark As String = IIf(IsDBNull(dr("Remark")) = True, "", dr("Remark"))

                                        ' ValidEntry is an Integer, so comparing it with False
                                        ' means comparing it with 0. Only rows that are not yet
                                        ' valid and carry no remark get their times overwritten,
                                        ' which keeps rows that were edited by hand.
                                        If vValid = False And vRemark = "" Then
                                            rslt = objFenrotoDataHalper.UpdateTM(Recid, vInTime, vOutTime, vDefaulter, vApproved)
                                            If rslt = False Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :UpdateTimeRecord UpdateTM :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' An exact match is normally left as it is. The only action taken is
                            ' when that row is valid, has change status 8 and has the remark
                            ' "Delete".
                            For Each dr As DataRow In ValidEntry
                                Dim vValid As Integer = CInt(dr("ValidEntry"))
                                Dim vStatusId As Integer = CInt(dr("ChangeStatusId"))
                                Dim vRemark As String = IIf(IsDBNull(dr("Remark")) = True, "", dr("Remark"))
                                If vValid = 1 And vStatusId = 8 And vRemark = "Delete" Then
                                    ' When CheckAttTMValid returns False with no error, the day is
                                    ' set to register status 3. Per the existing comment, that
                                    ' marks it absent.
                                    Dim vValidtyy As Boolean = objFenrotoDataHalper.CheckAttTMValid(AttTMId, EmpID, LastProTS.ToString("yyyy/MM/dd"))
                                    If vValidtyy = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :UpdateTimeRecord CheckAttTMValid1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                            Return False
                                        End If
                                        'setting to absent if rec is deleted 
                                        rslt = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), 3, CurBranchId)
                                        If rslt = False Then
                                            If objFenrotoDataHalper.ErrorFlag = True Then
                                                vErrorFlag = True
                                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : UpdateAttendanceRegister2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                Return False
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

            Else
                ' For off, holiday, leave and absent days, the register id is looked up using that
                ' status. A zero id always returns False, whether or not ErrorFlag is set.
                Dim AttTMId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, LastProTS.ToString("yyyy/MM/dd"), AttStatusId, CurBranchId)
                If AttTMId = Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                Else
                    'Setting to Present if record involved in processing
                    Dim vValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(AttTMId, EmpID, LastProTS.ToString("yyyy/MM/dd"))
                    ' A False result with no ErrorFlag leaves the status unchanged and still
                    ' reaches Return True.
                    If vValid = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :UpdateTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    Else
                        'setting to present if att time record available
                        rslt = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), 1, CurBranchId)
                        If rslt = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                Return False
                            End If
                        End If
                    End If
                End If
            End If

            ' Every path that wrote all of its records without an early return ends here.
            Return True
        Catch ex As Exception
            ' The catch block does not assign a return value, so the function returns the Boolean
            ' default of False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : UpdateTimeRecord :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
        End Try
    End Function

#End Region
    'Start Here
    Public Function Start(ByVal EmployeeID As ULong, ByVal procdate As Date, ByVal vBranchId As Integer) As Boolean
        ' Any exception raised below, including the ones thrown deliberately from ErrorLog, ends
        ' in the single catch block. That block logs the error and returns False.
        Try

            BranchId = vBranchId
            ' 1900-01-01 is the sentinel for "no timestamp". It is parsed with the invariant
            ' culture so the month and day order does not depend on the machine's locale.
            Dim NoDate As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)

            ' EmpID is shared with the helper methods called later, so it must be set before any
            ' of them run.
            EmpID = EmployeeID
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount
            ' A zero ignore count is accepted unless the helper also set ErrorFlag. The same
            ' pattern applies to the PWOS, PWD and FP lookups.
            If IGNORE_COUNT = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ''Get Applicable For PWOS Branch Setting
            Dim PWOSFlag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If PWOSFlag = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ''Delete All Records Of Other Shifts
            Dim TRRecord As DataTable = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, procdate.AddDays(-1).ToString("yyyy-MM-dd"), procdate.ToString("yyyy-MM-dd"), vBranchId)
            If TRRecord Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            If TRRecord.Rows.Count > 0 Then
                Dim rslt11 As Boolean
                For Each dr As DataRow In TRRecord.Rows
                    Dim vTRId As Integer = Convert.ToInt32(dr("TRId"))
                    Dim vAttRegId As Integer = Convert.ToInt32(dr("AttRegId"))
                    ' Each value is formatted to a string and then converted back to a Date. For
                    ' the date field, this drops the time of day.
                    Dim vAttDate As Date = Convert.ToDateTime(dr("AttDate")).ToString("yyyy-MM-dd")
                    Dim vInTime As Date = Convert.ToDateTime(dr("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim vOutTime As Date = Convert.ToDateTime(dr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim rslt As Boolean = objFenrotoDataHalper.UpdateTrOutTime(vTRId, vAttRegId, vAttDate.ToString("yyyy-MM-dd"))
                    If rslt = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                    ' The previous day's entries are deducted with an empty mode string. The
                    ' current day below uses "NewPair".
                    If vAttRegId <> Nothing Then
                        rslt11 = DeductAllEntry(EmpID, vAttRegId, vBranchId, procdate.AddDays(-1).ToString("yyyy-MM-dd"), "")
                        If rslt11 = False Then
                            Return False
                        End If
                    End If
                Next
            End If

            ''Delete All Records Of Other Shifts
            Dim mAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, procdate.ToString("yyyy-MM-dd"), vBranchId)
            If mAttRegId = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            If mAttRegId <> Nothing Then
                Dim rslt11 As Boolean = DeductAllEntry(EmpID, mAttRegId, vBranchId, procdate.ToString("yyyy-MM-dd"), "NewPair")
                If rslt11 = False Then
                    Return False
                End If
            End If

            'Get last downloaded time stamp based on branch.
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then
                Return False
            End If
            'Get last process time stamp based on branch
            If GetBranchLastProcessTimeStamp(BranchId) = False Then
                Return False
            End If

            'PWD - Process whole day record or last boundry 
            Dim PWDApprove As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDApprove = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            'FP
            Dim FPApprove As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If FPApprove = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            'if timestamp not gt than last process timestamp then return 
            If LastDownloadedTimeStamp.Date.Equals(NoDate) Then Return False
            If LastDownloadedTimeStamp = LastProcessTimeStamp Then Return False

            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If

            'get DOJ from employee
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            ' When the branch has never been processed, the start date comes from
            ' CurrentProcessDate as loaded here. A transfer date replaces it unless that date is
            ' the 1900 sentinel.
            If LastProcessTimeStamp.Date.Equals(NoDate) Then
                'Get Created TS of Branch
                GetBranchCreatedTS(BranchId)

                'get transfer details
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, procdate) = False Then

                    Return False

                Else
                    If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                        CurrentProcessDate = TRDate
                    End If
                End If

            Else
                'check whether lastprocessdate is gt transfer date
                'get transfer details
                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, procdate) = False Then
                    Return False

                Else
                    ' Processing starts at the later of the last process date and the transfer
                    ' date. For example, a last process on day 10 and a transfer on day 12 gives a
                    ' start of day 12.
                    If LastProcessTimeStamp.Date < TRDate.Date Then
                        CurrentProcessDate = TRDate
                    Else
                        CurrentProcessDate = LastProcessTimeStamp.Date
                    End If
                End If

            End If

            ' The end date is exclusive, so procdate itself is processed. Starting two days before
            ' procdate gives three passes of the loop: procdate−2, procdate−1 and procdate.
            Dim procdateTO As DateTime = procdate.Date.AddDays(1)

            ' The loop stops only on equality with the end date. A start after the end would never
            ' reach it, so that case is rejected here.
            If CurrentProcessDate.Date > procdateTO.Date Then
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & procdateTO.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If


            Do While Not CurrentProcessDate.Date.Equals(procdateTO.Date)
                ' Processing a day later than today is refused, and the whole run fails.
                If CurrentProcessDate.Date > Date.Now.Date Then
                    Throw New Exception("Start Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                End If

                ' Days before the date of joining are skipped but still advance the counter. A
                ' start date earlier than the joining date therefore only costs empty passes.
                If CurrentProcessDate.Date >= DOJDate.Date Then
                    'Get Processing Intime and Outtime between a current date

                    'Get already processed Time Records of the date
                    getProcessedRecords(CurrentProcessDate.Date)

                    ' FP=1 with PWD=1 uses GetEmployeeTimeLog. FP=1 with any other PWD value uses
                    ' the FPHW variant. Any other FP value with PWD=1 uses FPPWD. All remaining
                    ' combinations use GetEmployeeTimeLogFP.
                    If FPApprove = 1 Then
                        If PWDApprove = 1 Then
                            If GetEmployeeTimeLog(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                Return False
                            End If
                        Else
                            If GetEmployeeTimeLogFPHW(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                Return False
                            End If
                        End If
                    Else
                        'FP Approve Is False or Nothing
                        If PWDApprove = 1 Then
                            If GetEmployeeTimeLogFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                Return False
                            End If

                        Else
                            'FP APPROVE IS NOTHING AND PWD IS FALSE OR NOTHING OR FP approve is 0then
                            If GetEmployeeTimeLogFP(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                Return False
                            End If
                        End If
                    End If
                    ' Runs after the time log for the day is loaded and before processDate, so the
                    ' day's records are checked first.
                    If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId) = False Then
                        Return False
                    End If


                    ' The branch PWOS flag is passed through here. The result of processDate is
                    ' not checked, so the loop moves on to the next day either way.
                    processDate(CurrentProcessDate.Date, PWOSFlag)

                End If
                ' The time of day is dropped before adding one day, so the Equals test against
                ' procdateTO.Date matches exactly.
                CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
            Loop

            Return True 'Program terminated successfully
        Catch ex As Exception
            ' Records the exception message in the shared error fields so callers can read it
            ' after receiving False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : Start :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

End Class

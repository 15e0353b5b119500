' Runs one employee's attendance processing for a branch and writes each day's result to the
' attendance register and time-record tables through objFenrotoDataHalper. Start first reconciles
' the previous day's and the current day's stored records, then loads the branch timestamps, the
' employee's joining date and transfer details. It then walks forward one day at a time up to the
' requested date, picking one of four time-log readers and calling CheckTimeRecord and processDate
' for each day. UpdateTimeRecord writes a day's register row and syncs lstInOutTimes against
' tblProcessedRecords. Both methods share EmpID, BranchId, vErrorFlag and vErrorLog with the rest
' of the partial class, and report failure by returning False.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Globalization
Imports System.Math
Imports ErrorHandler

Partial Public Class clsVisiblilityProcess

#Region "Update Time Record 19/12/2013"
    ' This functions updates the time record as per Status got from UpdateEmployeeStatus function
    ''' <summary>
    ''' Writes the attendance register row for LastProTS with the given status. For working
    ''' statuses, it then syncs lstInOutTimes with the time records in tblProcessedRecords. Failures
    ''' set vErrorFlag and vErrorLog and are logged through objerr.
    ''' </summary>
    Private Function UpdateTimeRecord(ByVal vStatus As String, ByVal LastProTS As Date) As Boolean
        ' Each failure path sets vErrorFlag and vErrorLog from the helper, logs through objerr,
        ' and returns False. A helper call that returns a failure value without setting ErrorFlag
        ' is handled differently at each step below.
        Try
            ' Clears the error state first, so vErrorFlag read at the branch check below reflects
            ' only errors raised during this call.
            ClearErrors()
            If AuxLog = 1 Then
                If vStatus <> "Present" Then
                    ' In aux mode only "Present" is written. Exit Try jumps past End Try, and
                    ' there is no Return after it, so the function yields the default Boolean
                    ' False.
                    Exit Try
                End If
            End If
            ' The branch comes from the employee record, not from the BranchId field, and is used
            ' for every register lookup and write in this method.
            Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
            If vBranchId = 0 Then
                ' A zero branch with vErrorFlag already set means the lookup itself failed and
                ' logged its own error. Otherwise the branch is simply missing: it is logged here
                ' as invalid, but vErrorFlag stays unset.
                If vErrorFlag Then
                    Return False
                Else
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :UpdateTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If
            Dim vStatusID As Integer
            Dim vRegId As Integer
            Dim retStatus As Boolean = False
            vStatusID = GetAttendaceStatusID(vStatus)

            ' Register lookups and writes key on the date formatted as "yyyy/MM/dd"; the same
            ' format is used for every register call in this method.
            vRegId = objFenrotoDataHalper.GetAttendanceRegId(EmpID, LastProTS.ToString("yyyy/MM/dd"), vBranchId)
            ' A zero id is either a lookup error or no row for the day. The error case is returned
            ' first, so the insert below runs only when the row is truly absent.
            If vRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : UpdateTimeRecord GetAttendanceRegId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                End If
                Dim retviAttendanceReg As Boolean = False
                ' Aux mode inserts through a separate helper; both inserts take the same employee,
                ' date, status id and branch.
                If (AuxLog = 1) Then
                    retviAttendanceReg = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, LastProTS.ToString("yyyy/MM/dd"), vStatusID, vBranchId)
                Else
                    retviAttendanceReg = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), vStatusID, vBranchId)
                End If

                If retviAttendanceReg = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :UpdateTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            Else
                ' An existing row gets the new status id. A False result without ErrorFlag is not
                ' treated as an error, and processing goes on to the time records.
                retStatus = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), vStatusID, vBranchId)
                If retStatus = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function : UpdateTimeRecord UpdateAttendanceRegister1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                End If
            End If

            ' Any status other than these four non-working ones is treated as a working day,
            ' including unrecognised status strings. Only a working day syncs the individual
            ' in/out pairs.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then
                'Attendance Register Tables field ID 
                Dim vId As Integer

                'Function GetAttendanceRegisterId Returns ID from Attendance Register Table
                vId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, LastProTS.ToString("yyyy/MM/dd"), vStatusID, vBranchId)

                ' Without the register row id there is nothing to attach time records to, so the
                ' method stops with False whether or not the helper flagged an error.
                If vId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function : UpdateTimeRecord GetAttendanceRegisterId1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
                ' An empty lstInOutTimes leaves the register row updated and returns True without
                ' touching any time records.
                If lstInOutTimes.Count > 0 Then
                    'foreach loops to store punch in punch out array in the Attrendancemaster table 
                    For Each objPE2RETimeRecord As PE2RETimeRecord In lstInOutTimes
                        ' Each pair is matched against tblProcessedRecords in up to two passes:
                        ' first on shift, date, in time and out time, then on shift, date and in
                        ' time only. The dates are formatted the same way in both filters so the
                        ' string comparison in Select lines up.
                        Dim vShiftId As Integer = objPE2RETimeRecord.Shift_id
                        Dim vDate As Date = objPE2RETimeRecord.RecDate
                        Dim vInTime As Date = objPE2RETimeRecord.InTime
                        Dim vOutTime As Date = objPE2RETimeRecord.OutTime
                        Dim vDefautler As Integer = objPE2RETimeRecord.Defaulter
                        Dim vApproved As Integer = objPE2RETimeRecord.Approved
                        'Here we consider In Time & Out Time , if we find record with InOutTime 
                        'we need to update or if Time Management record not found with InOutTime (Exact) than we need to insert new record 
                        Dim dtrow() As System.Data.DataRow = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        ' No exact match, so the pair is new or its out time has changed.
                        If dtrow.Length = 0 Then
                            'also here we searching record with Date , Shift & In Time
                            Dim dtrowInOut() As System.Data.DataRow = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            ' No row shares the shift, date and in time either, so the pair is
                            ' inserted as a new time record under register id vId. It passes the
                            ' BranchId field set by Start, not vBranchId.
                            If dtrowInOut.Length = 0 Then
                                'Here Old Record not found with Date , Shift & InTime
                                'So we Insert New Time Record
                                Dim bln As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, vId, vShiftId, vDate, vInTime, vOutTime, vDefautler, vApproved, BranchId)
                                If bln = False Then
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :UpdateTimeRecord SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If
                            Else
                                'Here Old Record found with Date , Shift & InTime, So we Update Updating Date,InTime,OutTime if existing OutTime is Empty 
                                If dtrowInOut.Length = 1 Then
                                    For Each rowInOut As System.Data.DataRow In dtrowInOut
                                        Dim vTMID As Integer = rowInOut("id")
                                        Dim ValidEntry As Integer = rowInOut("ValidEntry")                                                                               'check if entry is done based on Entitlement - Valid or not 1-Present , 0-Absent)  
                                        Dim Remark As String = IIf(IsDBNull(rowInOut("Remark")), "", rowInOut("Remark"))

                                        ' Only a row with ValidEntry 0 and no remark gets the new
                                        ' in and out times. For example, a stored row with an
                                        ' empty remark and ValidEntry 0 takes the new out time,
                                        ' while a row with any remark is left alone.
                                        If ValidEntry = 0 And Remark = "" Then
                                            'UpdateOutTime
                                            retStatus = objFenrotoDataHalper.UpdateTM(vTMID, vInTime, vOutTime, vDefautler, vApproved)
                                            If retStatus = False Then
                                                If objFenrotoDataHalper.ErrorFlag Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :UpdateTimeRecord UpdateTM :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If
                                            End If

                                        End If
                                    Next
                                End If
                            End If
                        Else
                            'Here Old Record found with Date , Shift & InOutTime
                            For Each row As System.Data.DataRow In dtrow
                                ' An exact match needs no write unless the stored row carries
                                ' ValidEntry 1, ChangeStatusId 8 and the remark "Delete".
                                Dim ValidEntry As Integer = row("ValidEntry")
                                Dim ChangeStatusId As Integer = row("ChangeStatusId")
                                Dim Remark As String = IIf(IsDBNull(row("Remark")), "", row("Remark"))
                                ' For such a row, CheckAttTMValid is run on the register row for
                                ' the day. A False result without an error flag sets the day's
                                ' register status id to 3.
                                If ValidEntry = 1 And ChangeStatusId = 8 And Remark = "Delete" Then
                                    'CheckAttTMValid
                                    Dim blnCheckAttTMValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(vId, EmpID, LastProTS.ToString("yyyy/MM/dd"))
                                    If blnCheckAttTMValid = False Then
                                        If objFenrotoDataHalper.ErrorFlag Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :UpdateTimeRecord CheckAttTMValid1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                            Return False
                                        Else
                                            ' Status id 3 is written here as a fixed value,
                                            ' replacing the vStatusID written above.
                                            retStatus = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), 3, vBranchId)
                                            If retStatus = False Then
                                                If objFenrotoDataHalper.ErrorFlag Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : UpdateAttendanceRegister2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

            Else

                ' Non-working statuses skip the pair sync but still need the register row id for
                ' the validity check.
                Dim vId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, LastProTS.ToString("yyyy/MM/dd"), vStatusID, vBranchId)
                If vId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

                ' The check runs against the existing time records for the day. This is the
                ' reverse of the working-day case: here a True result sets the register status id
                ' to 1, overriding the non-working status just written, and a False result without
                ' an error flag leaves it as is.
                Dim blnCheckAttTMValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(vId, EmpID, LastProTS.ToString("yyyy/MM/dd"))
                If blnCheckAttTMValid = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :UpdateTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                Else
                    retStatus = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, LastProTS.ToString("yyyy/MM/dd"), 1, vBranchId)
                    If retStatus = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function : UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    End If
                End If

            End If
            ' Reached only when no step returned early, so True means the register row and every
            ' applicable pair were written.
            Return True
        Catch ex As Exception
            ' No Return follows the catch, so an exception also yields False after being recorded
            ' and logged.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : UpdateTimeRecord :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))

        End Try
    End Function
#End Region

    ' This Function Is Called for each and every employee by passing ID of employee as a parameter
    Public Function Start(ByVal EmployeeID As ULong, ByVal procdate As Date, ByVal vBranchId As Integer) As Boolean
        ' Every failure inside the try is either thrown and caught by the handler below, or
        ' returned as False directly after a callee has already recorded its own error.
        Try
            ' BranchId and EmpID are class fields read by the other processing methods, so they
            ' are set before any of them run.
            BranchId = vBranchId
            ' The dt1900 value parsed here is the "no timestamp" sentinel compared against the
            ' branch timestamps below.
            Dim dt1900 As Date = Date.Parse("1/1/1900", CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            'Populate the IGNORE_COUNT from the BRANCH table for default preferences
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            ' A zero ignore count is a valid value. It is treated as an error only when the helper
            ' also set ErrorFlag.
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'This is added for modifying the timestamps in previous date
            Dim TimeStampsPrevious As System.Data.DataTable
            ' Fetches records from the day before procdate through procdate. Each date is
            ' formatted and cast back to a Date, which drops the time part, so the range covers
            ' whole days.
            TimeStampsPrevious = objFenrotoDataHalper.GetTRCurrentTSInPrevious(CType(EmpID, Integer), CType(procdate.AddDays(-1).ToString("yyyy-MM-dd"), Date), CType(procdate.ToString("yyyy-MM-dd"), Date), vBranchId)
            ' A Nothing table is the helper's failure signal. An empty table just means there is
            ' nothing to reconcile.
            If TimeStampsPrevious Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Else
                If TimeStampsPrevious.Rows.Count > 0 Then
                    For Each row As System.Data.DataRow In TimeStampsPrevious.Rows
                        Dim TRId As Integer = Convert.ToInt32(row("TRId"))
                        Dim AttRegId As Integer = Convert.ToInt32(row("AttRegId"))
                        Dim dAttDate As Date = Convert.ToDateTime(row("AttDate")).ToString("yyyy-MM-dd")
                        Dim dInTime As Date = Convert.ToDateTime(row("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        Dim dOutTime As Date = Convert.ToDateTime(row("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                        ' The out time of each record is updated first. DeductAllEntry is then
                        ' rerun for the previous day's register row with an empty mode string, so
                        ' the previous day reflects the change before today is processed.
                        Dim bUpdateTrOutTime As Boolean = objFenrotoDataHalper.UpdateTrOutTime(CType(TRId, Integer), CType(AttRegId, Integer), dAttDate.ToString("yyyy-MM-dd"))
                        If bUpdateTrOutTime = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Else
                            ' A zero AttRegId means the record has no register row, so there is
                            ' nothing to recalculate for it.
                            If AttRegId <> 0 Then
                                Dim bDeductAllEntry As Boolean = DeductAllEntry(CInt(EmpID), CInt(AttRegId), vBranchId, CType(procdate.AddDays(-1).ToString("yyyy-MM-dd"), Date), "")
                                If bDeductAllEntry = False Then
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            'Get Attendance Reg Id if Exist
            Dim AttRegIdCurrent As Integer = objFenrotoDataHalper.GetAttendanceRegId(CInt(EmpID), CType(procdate.ToString("yyyy-MM-dd"), Date), vBranchId)
            ' As with other lookups, zero is ambiguous: no register row for procdate, or an error.
            ' Only the second is thrown.
            If AttRegIdCurrent = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            If AttRegIdCurrent <> 0 Then
                ' When a register row already exists for procdate, DeductAllEntry runs on it in
                ' "NewPair" mode before any new time logs for the day are read.
                Dim bDeductAllEntry As Boolean = DeductAllEntry(CInt(EmpID), CInt(AttRegIdCurrent), vBranchId, CType(procdate.ToString("yyyy-MM-dd"), Date), "NewPair")
                If bDeductAllEntry = False Then
                    Return False
                End If
            End If

            'Set the last download and process time stamp for the branch
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then
                Return False
            End If
            If GetBranchLastProcessTimeStamp(BranchId) = False Then
                Return False
            End If

            ' vPWD and vHW are each compared only against 1 below. Zero is a valid state unless
            ' ErrorFlag is set.
            Dim vPWD As Integer = objFenrotoDataHalper.GetPWDapproveStatus(CInt(EmployeeID))
            If vPWD = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim vHW As Integer = objFenrotoDataHalper.GetHWapproveStatus(CInt(EmployeeID))
            If vHW = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Condition if there Is No Timestamp In TR table ' Or IF LastDownloadedTimeStamp = LastProcessTimeStamp 
            If LastDownloadedTimeStamp.Date.Equals(dt1900) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then
                ' Nothing has been downloaded, or everything downloaded is already processed, so
                ' the day loop is skipped. Because no Return follows End Try, the function then
                ' yields False, the same as a failure.
                Exit Try
            End If

            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If

            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            ' On a first run there is no last process date. The start day is taken from the
            ' transfer details, and is kept as it is when TRDate is still the 1900 value.
            If LastProcessTimeStamp.Date.Equals(dt1900) Then   ' Condition If there Is First time process Is done For current employee
                GetBranchCreatedTS(BranchId)
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, procdate) = False Then
                    Return False
                End If

                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                    CurrentProcessDate = TRDate
                End If
            Else
                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, procdate) = False Then
                    Return False
                End If
                ' On later runs, processing resumes from the later of the last processed day and
                ' the transfer date. This keeps days from before a transfer into this branch out
                ' of the run.
                If LastProcessTimeStamp.Date < TRDate.Date Then
                    CurrentProcessDate = TRDate
                Else
                    CurrentProcessDate = LastProcessTimeStamp.Date
                End If
            End If

            'Changes as per checklist 13
            Dim ToDate As Date = procdate.Date.AddDays(1)

            ' The loop exits only when the dates are exactly equal, so a start day already past
            ' ToDate would never reach it. This check throws instead of looping forever.
            If CurrentProcessDate.Date > ToDate.Date Then        'condition check lastprocessdate is greater then currentprocessdate
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            While Not CurrentProcessDate.Date.Equals(ToDate.Date)
                ' A day beyond the system clock's date stops the whole run with an exception, and
                ' no further days are processed.
                If CurrentProcessDate.Date > Now.Date Then  ' checking Currentprocess date Is not Greater then NOW date
                    Throw New Exception("Start Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")

                End If

                ' Days before the joining date are skipped without reading logs or writing
                ' records.
                If CurrentProcessDate.Date < DOJDate.Date Then   ' checking currenprocessdate not Less then date of Joining then Increment date and go to the next date
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Continue While
                End If

                ' Runs before the time-log readers and processDate for the same day, and is called
                ' again for each day in the loop.
                getProcessedRecords(CurrentProcessDate.Date)
                Dim LastTimerecord As Date

                LastTimerecord = GetEmpLastTimeRecord(EmpID, CurrentProcessDate.Date)
                ' The 1900 timestamp means either no earlier time record or a failure. Only a set
                ' vErrorFlag turns it into an exception.
                If LastTimerecord.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                    If vErrorFlag Then
                        Throw New Exception(vErrorLog)
                    End If
                End If
                ' The two approval flags pick one of four readers: both set, HW only, PWD only, or
                ' neither. Each starts from LastTimerecord.
                If vHW = 1 Then
                    If vPWD = 1 Then
                        If GetEmployeeTimeLogLastTR(LastTimerecord) = False Then  ' calling Function GetEmployeeTimeLogLastTR Function
                            Return False
                        End If
                    Else

                        If GetEmployeeTimeLogFPHWLastTR(LastTimerecord) = False Then
                            Return False
                        End If

                    End If
                Else
                    If vPWD = 1 Then
                        If GetEmployeeTimeLogFPPWDLastTR(LastTimerecord) = False Then
                            Return False
                        End If
                    Else
                        If GetEmployeeTimeLogFPLastTR(LastTimerecord) = False Then
                            Return False
                        End If
                    End If
                End If

                ' CheckTimeRecord must succeed before processDate runs. A failure ends the whole
                ' run with False, leaving later days unprocessed.
                If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId) = False Then
                    Return False
                End If

                ' Calling ProcessDate Function for for current processed Employee
                processDate(CurrentProcessDate.Date)
                ' processDate's result is not checked, so the loop always advances to the next day
                ' after it returns.
                CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
            End While
            Return True
        Catch ex As Exception
            ' A thrown error from any step is recorded in vErrorFlag and vErrorLog and logged with
            ' the employee id before returning False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : Start :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

End Class

' Runs attendance processing day by day for one employee, either from an auxiliary branch's stored
' download and process timestamps or over an explicit date range. AuxBranchStart hands one account
' and branch pair to cls24HoursSimpleProcess. Otherwise it loads shared settings, the branch
' timestamps, the joining date and the transfer date, reprocesses the last processed day (and the
' day before it when a PlusDay shift exists), then walks forward through ProcDate. AddStart skips
' the timestamp and transfer logic and walks vStartDate through vEndDate. Each day loads a shift
' set, picks one of four time-log loaders by the HO and PWO flags, then processes the day, using
' EmpID, BranchId and CurrentProcessDate as class fields that these routines share.
Option Strict Off
Option Explicit On

Imports TimeManager.EmployeeClass

Partial Public Class clsVariablePattern

    ''' <summary>
    ''' Returns True when every required day was handled. It returns False either from an early exit
    ''' when a loader fails or after an exception, and only the exception path sets vErrorFlag and
    ''' vErrorLog.
    ''' </summary>
    Public Function AuxBranchStart(ByVal EmployeeID As ULong, ByVal ProcDate As Date, ByVal DUID As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            AuxLog = 1
            Me.BranchId = vBranchId
            ' 1900-01-01 is the value this code treats as "not set" for timestamps and the
            ' transfer date. Parsing with the invariant culture keeps the result the same on any
            ' locale.
            Dim dFromDate As Date = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            ' Account 218 at branch 37 is processed entirely by cls24HoursSimpleProcess, and its
            ' result is returned as is. None of the state loading below runs for that pair.
            If vAccountId = 218 Then
                If BranchId = 37 Then
                    Dim obj24Hours As New cls24HoursSimpleProcess(vAccountId)

                    If obj24Hours.AuxBranchStart(EmployeeID, ProcDate, DUID, vBranchId) = False Then
                        Return False
                    Else
                        Return True
                    End If

                End If

            End If

            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            ' Zero can be a real ignore count, so a zero result counts as an error only when the
            ' helper's ErrorFlag is set. PWO_Branch, PWO and HO below use the same check.
            If IGNORE_COUNT = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim PWO_Branch = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If PWO_Branch = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            ' Both branch timestamps must load before anything is processed. A failed read ends
            ' the call with False and no exception.
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then Return False
            If GetBranchLastProcessTimeStamp(BranchId) = False Then Return False
            ' Nothing is processed when the branch has never downloaded (date 1900-01-01) or when
            ' the last download is exactly the last processed moment. This returns False, not
            ' True.
            If LastDownloadedTimeStamp.Date.Equals(dFromDate) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then Return False

            ' Loads DOJDate, which every day loop below uses to skip days before the employee
            ' joined.
            If GetEmpDOJ(EmpID) = False Then Return False

            ' PWO and HO together pick the time-log loader for each day. 1 and 1 uses the plain
            ' loader, HO 1 alone uses FPHW, PWO 1 alone uses FPPWD, and any other pair uses FP.
            Dim PWO As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWO = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Dim HO As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HO = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            ' The branch has never been processed, so nothing is reprocessed. The main loop starts
            ' at the transfer date if one exists, and otherwise at CurrentProcessDate as it
            ' stands.
            If LastProcessTimeStamp.Date.Equals(dFromDate) Then 'New Process start
                Dim CreatedTime = GetBranchCreatedTS(Me.BranchId)
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, ProcDate) = False Then Return False
                ' A TRDate other than 1900-01-01 means a transfer record was found, and the
                ' employee's processing starts on that date.
                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then CurrentProcessDate = TRDate
            Else
                ''MODIFIED ON : 20th Jan 2017
                ''REASON : CHANGE OF AUX BRANCH SHIFT NOT REFLECTED IN OFFDAYS

                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, ProcDate) = False Then Return False
                'MODIFIED ON: 21 JUNE 2016
                'REASON : WHEN THERE IS NO ENTRY IN EMPLOYEE TRANSFER TABLE
                If TRDate.Date.Equals(dFromDate.Date) Then
                    ' No transfer record exists. If any loaded shift row has PlusDay='1', the day
                    ' before the last processed day is reprocessed as well as that day itself.
                    Dim RowsAv() As DataRow = tblShifts.Select("PlusDay='1'")
                    If RowsAv.Length > 0 Then
                        'loop through Pre to lastprocdate + 1 date while employee  
                        Dim PrePreviousDate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                        Dim LastProcessRunpreviousDate As Date = LastProcessTimeStamp.Date.AddDays(+1)

                        ' The loop covers last-1 and last but not last+1. With a last processed
                        ' date of 10 Mar, it handles 9 Mar and 10 Mar and stops on 11 Mar.
                        ' Termination relies on the start always being two days before the bound.
                        While Not PrePreviousDate.Date.Equals(LastProcessRunpreviousDate.Date)

                            ' A day later than today aborts the whole run through the catch block.
                            ' Days already handled in this call are not rolled back here.
                            If PrePreviousDate.Date > Now.Date Then
                                Throw New Exception("AuxBranch Transfer Date is 1900 and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & PrePreviousDate.Date & " ToDate: " & LastProcessRunpreviousDate.Date & " PreLastProcessdate is Greater then currentdate")
                            Else
                                ' Days before the joining date are skipped but still counted, so
                                ' the loop still advances.
                                If PrePreviousDate.Date >= DOJDate.Date Then


                                    If vAccountId = 232 Then

                                        ' Account 232 reads a per-employee shift for the exact
                                        ' date, and a Nothing result is treated as a helper
                                        ' failure. The date round-trips through a yyyy-MM-dd
                                        ' string, so only its midnight value is passed.
                                        Dim tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(PrePreviousDate.ToString("yyyy-MM-dd")))
                                        If tblShift Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                        If tblShift.Rows.Count > 0 Then
                                            ' Every row of the employee's shift table becomes the
                                            ' shift set for this day.
                                            rowAvailableShifts = tblShift.Select()
                                        Else
                                            ' When the employee has no shift row for the date, the
                                            ' branch's shift for that day is loaded instead.
                                            If GetBranchDayShift(BranchId, CDate(PrePreviousDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                        End If

                                    Else
                                        ' Every account other than 232 uses the branch's variable
                                        ' shift setup, loaded fresh for each day.
                                        If GetVariableByBranch(BranchId) = False Then Return False
                                    End If

                                    If HO = 1 Then
                                        If PWO = 1 Then
                                            If GetTimeLogForAxBranch(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                        Else
                                            If GetTimeLogForAxBranchFPHW(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                        End If
                                    Else
                                        If PWO = 1 Then
                                            If GetTimeLogForAxBranchFPPWD(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                        Else
                                            If GetTimeLogForAxBranchFP(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                        End If
                                    End If

                                    ' Reprocessed days go through ProcessLastProcessDate, not
                                    ' processDate, which the forward loop uses.
                                    ProcessLastProcessDate(PrePreviousDate.Date(), PWO_Branch)
                                End If
                            End If
                            PrePreviousDate = PrePreviousDate.Date.AddDays(1)
                        End While
                    Else
                        ' Without a PlusDay shift, only the last processed day itself is
                        ' reprocessed, with the same future-date, joining-date and shift checks.
                        If LastProcessTimeStamp.Date > Now.Date Then
                            Throw New Exception("AuxBranch Transfer Date is 1900 :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                        Else
                            If LastProcessTimeStamp.Date >= DOJDate.Date Then


                                If vAccountId = 232 Then

                                    Dim tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")))
                                    If tblShift Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                    If tblShift.Rows.Count > 0 Then
                                        rowAvailableShifts = tblShift.Select()
                                    Else
                                        If GetBranchDayShift(BranchId, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd"))) = False Then Return False
                                    End If

                                Else
                                    If GetVariableByBranch(BranchId) = False Then Return False
                                End If

                                If HO = 1 Then
                                    If PWO = 1 Then
                                        If GetTimeLogForAxBranch(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                    Else
                                        If GetTimeLogForAxBranchFPHW(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                    End If
                                Else
                                    If PWO = 1 Then
                                        If GetTimeLogForAxBranchFPPWD(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                    Else
                                        If GetTimeLogForAxBranchFP(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                    End If
                                End If

                                ProcessLastProcessDate(LastProcessTimeStamp.Date(), PWO_Branch)
                            End If
                        End If
                    End If
                    ' Forward processing resumes the day after the last processed day, so the
                    ' reprocessed days are not handled again.
                    CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                ElseIf LastProcessTimeStamp.Date < TRDate.Date Then
                    ' The transfer date falls after the last processed day, so no reprocessing
                    ' happens and the main loop starts on the transfer date.
                    CurrentProcessDate = TRDate
                Else
                    ' The transfer date is on or before the last processed day. This repeats the
                    ' reprocessing above but also skips days before the transfer date.
                    Dim RowsAv() As DataRow = tblShifts.Select("PlusDay='1'")
                    If RowsAv.Length > 0 Then
                        'loop through Pre to lastprocdate + 1 date while employee  
                        Dim PrePreviousDate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                        Dim LastProcessRunpreviousDate As Date = LastProcessTimeStamp.Date.AddDays(+1)

                        While Not PrePreviousDate.Date.Equals(LastProcessRunpreviousDate.Date)

                            If PrePreviousDate.Date > Now.Date Then
                                Throw New Exception("AuxBranch Transfer Date is available and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & PrePreviousDate.Date & " ToDate: " & LastProcessRunpreviousDate.Date & " PreLastProcessdate is Greater then currentdate")
                            Else
                                ' A day before the transfer date belongs to the employee's earlier
                                ' posting and is skipped. For example, a transfer on 10 Mar with a
                                ' last processed date of 10 Mar skips 9 Mar and handles 10 Mar.
                                If PrePreviousDate.Date >= TRDate.Date Then
                                    If PrePreviousDate.Date >= DOJDate.Date Then

                                        If vAccountId = 232 Then

                                            Dim tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(PrePreviousDate.ToString("yyyy-MM-dd")))
                                            If tblShift Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                            If tblShift.Rows.Count > 0 Then
                                                rowAvailableShifts = tblShift.Select()
                                            Else
                                                If GetBranchDayShift(BranchId, CDate(PrePreviousDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                            End If

                                        Else
                                            If GetVariableByBranch(BranchId) = False Then Return False
                                        End If

                                        If HO = 1 Then
                                            If PWO = 1 Then
                                                If GetTimeLogForAxBranch(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                            Else
                                                If GetTimeLogForAxBranchFPHW(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                            End If
                                        Else
                                            If PWO = 1 Then
                                                If GetTimeLogForAxBranchFPPWD(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                            Else
                                                If GetTimeLogForAxBranchFP(PrePreviousDate.Date, vBranchId, DUID) = False Then Return False
                                            End If
                                        End If

                                        ProcessLastProcessDate(PrePreviousDate.Date(), PWO_Branch)

                                    End If
                                End If
                            End If
                            PrePreviousDate = PrePreviousDate.Date.AddDays(1)
                        End While
                    Else
                        If LastProcessTimeStamp.Date > Now.Date Then
                            Throw New Exception("AuxBranch Transfer Date is available :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                        Else
                            ' In this branch TRDate is never later than the last processed date,
                            ' so this check passes whenever the branch is reached.
                            If LastProcessTimeStamp.Date >= TRDate.Date Then
                                If LastProcessTimeStamp.Date >= DOJDate.Date Then

                                    If vAccountId = 232 Then

                                        Dim tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")))
                                        If tblShift Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                        If tblShift.Rows.Count > 0 Then
                                            rowAvailableShifts = tblShift.Select()
                                        Else
                                            If GetBranchDayShift(BranchId, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd"))) = False Then Return False
                                        End If

                                    Else
                                        If GetVariableByBranch(BranchId) = False Then Return False
                                    End If

                                    If HO = 1 Then
                                        If PWO = 1 Then
                                            If GetTimeLogForAxBranch(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        Else
                                            If GetTimeLogForAxBranchFPHW(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        End If
                                    Else
                                        If PWO = 1 Then
                                            If GetTimeLogForAxBranchFPPWD(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        Else
                                            If GetTimeLogForAxBranchFP(LastProcessTimeStamp.Date, vBranchId, DUID) = False Then Return False
                                        End If
                                    End If

                                    ProcessLastProcessDate(LastProcessTimeStamp.Date(), PWO_Branch)

                                End If
                            End If
                        End If
                    End If
                    ' This resumes after the last processed day, as in the no-transfer branch.
                    CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                End If

            End If

            ' ToDate is an exclusive bound, so ProcDate itself is processed. With
            ' CurrentProcessDate 11 Mar and ProcDate 12 Mar, ToDate is 13 Mar and the loop handles
            ' 11 and 12 Mar.
            Dim ToDate As Date = ProcDate.Date.AddDays(+1)

            ' This check guarantees the equality-driven loop can reach ToDate. If
            ' CurrentProcessDate equals ToDate (for example, last processed 12 Mar with ProcDate
            ' 12 Mar), no day runs and True is returned. A later start throws.
            If Not CurrentProcessDate.Date > ToDate.Date Then
                While Not CurrentProcessDate.Date.Equals(ToDate.Date)

                    ' A future day aborts the run. Earlier days in this loop have already been
                    ' passed to processDate.
                    If CurrentProcessDate.Date > Now.Date Then
                        Throw New Exception("AuxBranch Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    Else
                        If CurrentProcessDate.Date >= DOJDate.Date Then


                            If vAccountId = 232 Then

                                ' Account 232 uses a per-employee shift for the date and falls
                                ' back to the branch's shift for that day, as in the reprocessing
                                ' loops.
                                Dim tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")))
                                If tblShift Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                If tblShift.Rows.Count > 0 Then
                                    rowAvailableShifts = tblShift.Select()
                                Else
                                    If GetBranchDayShift(BranchId, CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                End If

                            Else
                                If GetVariableByBranch(BranchId) = False Then Return False
                            End If


                            If HO = 1 Then
                                If PWO = 1 Then
                                    ' The aux-branch loaders get the day, the branch and DUID.
                                    ' AddStart uses the GetEmployeeTimeLog variants, which take
                                    ' only the date.
                                    If GetTimeLogForAxBranch(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                                Else
                                    If GetTimeLogForAxBranchFPHW(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                                End If
                            Else
                                If PWO = 1 Then
                                    If GetTimeLogForAxBranchFPPWD(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                                Else
                                    If GetTimeLogForAxBranchFP(CurrentProcessDate.Date, vBranchId, DUID) = False Then Return False
                                End If
                            End If

                            ' New days are handled by processDate with the branch PWO flag read at
                            ' the start.
                            processDate(CurrentProcessDate.Date(), PWO_Branch)

                        End If
                    End If
                    ' Each iteration moves by exactly one day from the date part, so a time
                    ' component cannot make the loop skip ToDate.
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                End While


            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True
        Catch ex As Exception
            ' Every thrown error, including the date checks above, ends here. The message is kept
            ' on the instance and logged with the account id.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : AuxBranchStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return (False)
        End Try

    End Function

    'MODIFIED ON 25TH NOVEMBER 2014
    'FUNCTION TO INSERT DATA FROM ADD ENTRIES IF THERE ARE NO RECORDS OF EMPLOYEE IN PROCESSED TABLE
    Public Function AddStart(ByVal vEmpId As Integer, ByVal vStartDate As DateTime, ByVal vEndDate As DateTime, ByVal vBranchId As Integer) As Boolean
        ' Processes vStartDate through vEndDate inclusive for one employee, with no branch
        ' timestamp, transfer-date or reprocessing logic. It returns False on a loader failure or
        ' any exception.
        Try
            ' AddStartFlag is set to 1 on every call and is never reset here.
            AddStartFlag = 1
            Me.BranchId = vBranchId
            Dim dFromDate As Date = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = vEmpId
            'MODIFIED ON 15th July 2016
            'REASON : If vstartdate is before LastProcessedTimeStamp
            CurrentProcessDate = vStartDate.Date
            'End Modifacation
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            ' As in AuxBranchStart, a zero result counts as an error only when the helper's
            ' ErrorFlag is set.
            If IGNORE_COUNT = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim PWO_Branch = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If PWO_Branch = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            ' DOJDate still limits processing, so range days before the joining date are skipped.
            If GetEmpDOJ(EmpID) = False Then Return False

            Dim PWO As Integer = objFenrotoDataHalper.GetPWDapproveStatus(vEmpId)
            If PWO = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Dim HO As Integer = objFenrotoDataHalper.GetHWapproveStatus(vEmpId)
            If HO = 0 Then If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)


            ' The end date is inclusive. A range of 5 Mar to 7 Mar gives a ToDate of 8 Mar and
            ' processes 5, 6 and 7 Mar.
            Dim ToDate As Date = vEndDate.Date.AddDays(+1)

            ' A start after the day following the end date throws. A start exactly one day after
            ' the end date processes nothing and returns True.
            If Not CurrentProcessDate.Date > ToDate.Date Then
                While Not CurrentProcessDate.Date.Equals(ToDate.Date)

                    ' A future date aborts the run. Days before it in the range have already been
                    ' processed.
                    If CurrentProcessDate.Date > Now.Date Then
                        Throw New Exception("AddStart Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    Else
                        If CurrentProcessDate.Date >= DOJDate.Date Then


                            If vAccountId = 232 Then

                                ' Shift selection matches AuxBranchStart, but it uses vEmpId and
                                ' vBranchId directly.
                                Dim tblShift = objFenrotoDataHalper.GetEmployeeShiftByDate232(vEmpId, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")))
                                If tblShift Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

                                If tblShift.Rows.Count > 0 Then
                                    rowAvailableShifts = tblShift.Select()
                                Else
                                    If GetBranchDayShift(vBranchId, CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                End If

                            Else
                                If GetVariableByBranch(vBranchId) = False Then Return False
                            End If


                            ' The same HO and PWO matrix picks the loader. These employee loaders
                            ' take only the date, and the employee comes from EmpID set above.
                            If HO = 1 Then
                                If PWO = 1 Then
                                    If GetEmployeeTimeLog(CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                Else
                                    If GetEmployeeTimeLogFPHW(CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                End If
                            Else
                                If PWO = 1 Then
                                    If GetEmployeeTimeLogFPPWD(CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                Else
                                    If GetEmployeeTimeLogFP(CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) = False Then Return False
                                End If
                            End If

                            ' Every range day uses processDate, even days that were processed
                            ' earlier.
                            processDate(CurrentProcessDate.Date(), PWO_Branch)

                        End If
                    End If
                    ' Each iteration advances by one day from the date part until ToDate.
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                End While


            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            ' Unlike AuxBranchStart, the stored message names the method and appends the employee
            ' id.
            vErrorLog = "Variable Class - AddStart :" & ex.Message & " EmployeeID :" & vEmpId
            objerr.GetErrorMessage("Variable Class : Function : AddStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return (False)
        End Try

    End Function

End Class

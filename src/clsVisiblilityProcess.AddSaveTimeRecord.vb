' Saves one employee's processed attendance for CurrentProcessDate. It resolves the branch and
' status id, then creates or updates that day's attendance register row and reads back its id. For
' working statuses it stores each in/out time record not already in tblProcessedRecords and then
' runs shift analysis; for OnWorkOff, OnHoliday, OnLeave and Absent it stores earn hours and may
' update the register. When the status id is 1 it finishes with a day calculation for a seven-day
' window. It depends on class state (EmpID, CurrentProcessDate, lstInOutTimes, strucTimeRecord,
' tblProcessedRecords, AuxLog, BranchId) being filled before the call, and reports problems
' through vErrorFlag, vErrorLog, objerr and a False return.
Imports ErrorHandler
Imports System.Web
Imports TimeManager.Scheduler.clsSchedulerData

Partial Public Class clsVisiblilityProcess

#Region "Variable Declaration"

#End Region

#Region "Private Functions"


#Region "Saving Data Functions"


    ''' <summary>
    ''' Saving ProcessedTimeRecord in the database
    ''' </summary>
    ''' <param name="vStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddSaveTimeRecord(ByVal vStatus As String) As Boolean
        ' Everything runs inside one Try, so an exception from any helper, including those thrown
        ' deliberately further down, ends in the Catch block and yields False.
        Try

            ClearErrors()

            ' With AuxLog set to 1, only the "Present" status is processed; Exit Function in a
            ' Boolean function returns the default value, so every other status silently gives
            ' False.
            If AuxLog = 1 Then
                If vStatus <> "Present" Then Exit Function
            End If

            'Change in pe_shift_assign to resolve overnight shift transfer to previous day
            Dim lngBranchID As Integer = GetBranchIdByEmpId(EmpID)
            ' A zero branch id stops processing. If the lookup already raised vErrorFlag, the
            ' function returns without a second log entry; otherwise the zero is logged as an
            ' invalid branch.
            If lngBranchID = 0 Then
                If vErrorFlag Then
                    Return False
                Else
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If

            Dim intStatusId As Integer
            ' The numeric status id is used for the register insert or update, for the register id
            ' lookups, and later to decide whether the day calculation runs (id 1).
            intStatusId = GetAttendaceStatusID(vStatus)

            ' Round-tripping the date through ToString("yyyy/MM/dd") and CDate drops any time of
            ' day, so the register is always looked up at midnight of the process date; the same
            ' pattern is repeated for every date passed below.
            Dim NewAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), lngBranchID)

            Dim AttRegId As Integer

            ' Zero is ambiguous: with the helper's ErrorFlag set it means the lookup failed and
            ' processing aborts, and without it it means no register row exists yet, so one is
            ' created.
            If NewAttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    Dim RtnOBJ As Boolean = False

                    ' AuxLog 1 selects the aux variant of the register insert; the arguments are
                    ' the same in both cases.
                    If (AuxLog = 1) Then
                        RtnOBJ = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), intStatusId, lngBranchID)
                    Else
                        RtnOBJ = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), intStatusId, lngBranchID)
                    End If


                    ' A failed insert always returns False, but it is logged only when the helper
                    ' set its ErrorFlag.
                    If Not RtnOBJ Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If
                End If
            Else
                ' An existing register row for the day has its branch and status overwritten with
                ' the values resolved above.
                Dim blnAttReg As Boolean = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), intStatusId, lngBranchID)

                If Not blnAttReg Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            End If

            ' The id is read back by employee, date, status and branch after the insert or update,
            ' so it points at the row just written; this AttRegId is what the time records and
            ' shift analysis are attached to.
            AttRegId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), intStatusId, lngBranchID)

            If AttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If

            '4.2.5.3 (Fixed bug: Duplicate Impact + Impact after Approval)
            '4.2.4.14 Impact of saving records only day module and deducting Tmins and Emins impact for repeated time records.
            ' Start saving
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then

                ' Reached only for statuses other than the four non-working ones. When
                ' lstInOutTimes has entries each is saved; otherwise the single strucTimeRecord
                ' goes through the same matching steps.
                If (lstInOutTimes.Count > 0) Then
                    For Each objCollection As PE2RETimeRecord In lstInOutTimes
                        Dim lngShiftId As Integer = objCollection.Shift_id
                        Dim dteRecDate As Date = objCollection.RecDate
                        Dim dteInTime As DateTime = objCollection.InTime
                        Dim dteOutTime As DateTime = objCollection.OutTime
                        Dim intDefaulter As Integer = objCollection.Defaulter
                        Dim intApproved As Integer = objCollection.Approved

                        Dim rowTime As DataRow()
                        ' An exact match on shift, date, in time and out time means the record is
                        ' already stored unchanged, so it is skipped. The DataTable filter
                        ' compares the values as formatted strings, so the stored columns must
                        ' match these formats.
                        rowTime = tblProcessedRecords.Select("Shift_id='" & lngShiftId & "' And Date='" & dteRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & dteInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & dteOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If (rowTime.Length = 0) Then
                            ' Defect #955( record already saved )
                            Dim rowtime1 As DataRow()
                            ' A second search without OutTime finds a stored row with the same
                            ' shift, date and in time but a different out time, which is a
                            ' candidate for updating instead of inserting.
                            rowtime1 = tblProcessedRecords.Select("Shift_id='" & lngShiftId & "' And Date='" & dteRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & dteInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            If (rowtime1.Length = 0) Then ' record not exist at all
                                ' No row with this in time exists, so a new record is inserted;
                                ' note that the class-level BranchId is passed here rather than
                                ' lngBranchID.
                                If Not objFenrotoDataHalper.SaveTimeRecord(CInt(EmpID), AttRegId, CInt(objCollection.Shift_id), objCollection.RecDate, objCollection.InTime, objCollection.OutTime, objCollection.Defaulter, objCollection.Approved, BranchId) Then
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If
                            Else
                                ' Only a single matching row is updated; if two or more rows share
                                ' the in time, none of them is changed.
                                If (rowtime1.Length = 1) Then
                                    For Each Timerow As DataRow In rowtime1 ' Only One Record
                                        Dim Id As Integer = Timerow("id")
                                        Dim ValidEntry As Integer = Timerow("ValidEntry")
                                        Dim Remark As String = IIf(IsDBNull(Timerow("Remark")), "", Timerow("Remark"))
                                        ' A row is overwritten only when ValidEntry is 0 and
                                        ' Remark is empty (a DB null Remark counts as empty). For
                                        ' example, a row with ValidEntry 1 or any remark keeps its
                                        ' stored times.
                                        If (ValidEntry = 0 And Remark = "") Then
                                            ' Unlike the insert path, a failed update without
                                            ' ErrorFlag is ignored and the loop continues with the
                                            ' next record.
                                            If Not objFenrotoDataHalper.UpdateTM(Id, dteInTime, dteOutTime, intDefaulter, intApproved) Then
                                                If (objFenrotoDataHalper.ErrorFlag) Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateTM1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                Else
                    Dim rowtime As DataRow()
                    ' Fallback when lstInOutTimes is empty: the same exact-match, in-time-match,
                    ' insert-or-update sequence is applied to strucTimeRecord.
                    rowtime = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & strucTimeRecord.OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                    If (rowtime.Length = 0) Then
                        ' Defect #955( record already saved )
                        Dim rowtime1 As DataRow()
                        rowtime1 = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If (rowtime1.Length = 0) Then ' record not exist at all
                            If Not objFenrotoDataHalper.SaveTimeRecord(CInt(EmpID), AttRegId, CInt(strucTimeRecord.Shift_id), strucTimeRecord.RecDate, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved, BranchId) Then
                                If objFenrotoDataHalper.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord2  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                End If
                                Return False
                            End If
                        Else
                            If (rowtime1.Length = 1) Then
                                For Each Timerow As DataRow In rowtime1
                                    Dim Id As Integer = Timerow("id")
                                    Dim ValidEntry As Integer = Timerow("ValidEntry")
                                    Dim Remark As String = IIf(IsDBNull(Timerow("Remark")), "", Timerow("Remark"))
                                    If (ValidEntry = 0 And Remark = "") Then
                                        ' Same ValidEntry and Remark rule as in the list loop; an
                                        ' update failure without ErrorFlag is ignored.
                                        If Not objFenrotoDataHalper.UpdateTM(Id, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved) Then
                                            If (objFenrotoDataHalper.ErrorFlag) Then
                                                vErrorFlag = True
                                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                                objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateTM2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                Return False
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                ' Shift analysis runs once after all time records for this register id are saved,
                ' with the stripped process date, BranchId, AttRegId and the AuxLog mode.
                Dim clsShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), BranchId, AttRegId, "", AuxLog)

                If Not clsShiftAnalysis.ShiftAnalysisTM() Then
                    If clsShiftAnalysis.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = clsShiftAnalysis.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

            Else ' Start saving for OnWorkOff| OnHoliday || Absent || OnLeave

                ' Leave on account 218 stores earn hours through StoreEarnHoursOnLeave; leave on
                ' any other account uses contracted earn hours, like the other non-working
                ' statuses.
                If (vStatus = "OnLeave") Then
                    ' 4.2.6.0 Patch TES-37

                    If (vAccountId = 218) Then

                        'Store THour in EarnHours Table
                        Dim objDelEHour As New clsDeductTHourEHour(vAccountId)
                        If Not objDelEHour.StoreEarnHoursOnLeave(EmpID, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), lngBranchID) Then
                            ' A helper failure that carries an error is rethrown so the Catch
                            ' block records and logs it; a failure without an error just returns
                            ' False.
                            If objDelEHour.ErrorFlag Then Throw New Exception(objDelEHour.ErrorLog)
                            Return False
                        End If

                    Else

                        'Store THour in EarnHours Table
                        Dim objDelEHour As New clsDeductTHourEHour(vAccountId)
                        If Not objDelEHour.StoreContractedEarnHours(EmpID, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), lngBranchID, "") Then
                            If objDelEHour.ErrorFlag Then Throw New Exception(objDelEHour.ErrorLog)
                            Return False
                        End If

                    End If

                Else

                    'Store THour in EarnHours Table
                    Dim objDelEHour As New clsDeductTHourEHour(vAccountId)
                    ' OnWorkOff, OnHoliday and Absent all store contracted earn hours for the day.
                    If Not objDelEHour.StoreContractedEarnHours(EmpID, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), lngBranchID, "") Then
                        If objDelEHour.ErrorFlag Then Throw New Exception(objDelEHour.ErrorLog)
                        Return False
                    End If
                End If


                ' The register id is looked up again by status and branch for the validity check
                ' below; zero aborts.
                Dim StatusAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), intStatusId, lngBranchID)

                If StatusAttRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

                ' When CheckAttTMValid returns False with no error set, nothing is updated and
                ' processing continues to the day calculation and a True result. When it returns
                ' True, the register is updated with the value 1.
                If Not objFenrotoDataHalper.CheckAttTMValid(StatusAttRegId, EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd"))) Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                Else
                    ' An update failure is logged and returned only when ErrorFlag is set;
                    ' otherwise it is ignored.
                    If Not objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CDate(CurrentProcessDate.ToString("yyyy/MM/dd")), 1, lngBranchID) Then
                        If (objFenrotoDataHalper.ErrorFlag) Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    End If
                End If
            End If

            ''''''''''''''''''''''''''''''''
            '4.0.22 - Day Module Calculation
            ''''''''''''''''''''''''''''''''
            If (intStatusId = 1) Then ' If Employee is present at work then Perform Day Calculation.
                ' The day calculation runs only for status id 1. The configured weekday name is
                ' compared with CurrentProcessDate.ToString("dddd"), which uses the current
                ' culture's day names, so both must be in the same language.
                Dim DayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek()

                If DayOfWeek = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Return False
                End If

                ' Both defaults are placeholders; each branch below overwrites SD and ED.
                Dim SD As Date = New Date(1900, 1, 1, 0, 0, 0)
                Dim ED As Date = New Date(1900, 1, 1, 0, 0, 0)
                Dim DOW As String = CurrentProcessDate.ToString("dddd")

                If (DOW = DayOfWeek) Then

                    ' When the process date falls on the configured weekday, the window is that
                    ' date through six days later.
                    SD = CurrentProcessDate.Date
                    ED = CurrentProcessDate.Date.AddDays(6)

                Else

                    ' Otherwise SD comes from GetReDayIndex and GetEndDateOfWeek, and ED is again
                    ' six days after SD.
                    Dim index As Integer = GetReDayIndex(DayOfWeek)

                    SD = GetEndDateOfWeek(index, CurrentProcessDate.Date)
                    ED = SD.AddDays(6)
                End If


                Dim clsDayCal As New clsDeductTHourEHour(vAccountId)
                ' The calculation spans the process date to ED; SD is used only to derive ED.
                Dim IsDay As Boolean = clsDayCal.DayCalculation(EmpID, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), CDate(ED.ToString("yyyy-MM-dd")))

                ' A False result without ErrorFlag is ignored and the function still returns True;
                ' only a reported error is thrown into the Catch block.
                If Not IsDay Then
                    If (clsDayCal.ErrorFlag) Then
                        Throw New Exception(clsDayCal.ErrorLog)
                    End If
                End If
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Return True
        Catch ex As Exception
            ' Both deliberate throws and unexpected exceptions end here: the message goes into
            ' vErrorLog, is logged under the account id, and the caller gets False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

#End Region

#End Region


End Class

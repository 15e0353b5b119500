' Reprocesses attendance for one employee over a date range (ReStartMultiDevice), and processes a
' single day from mobile punches (MobileProcess). Both feed the class's per-day pipeline, which
' ends in processDate. ReStartMultiDevice first closes out transfer records from the day before
' the range and clears each day's processed entries through DeductAllEntry. It then walks the days
' again and, for every branch GetUniqueBrIDTS returns, loads processed records, time logs, branch
' variables and corrected time records before processing. Both methods work through class fields
' such as EmpID, BranchId, CurrentProcessDate and IGNORE_COUNT. Any exception is turned into a
' False result with vErrorFlag and vErrorLog set.
Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Linq

Imports TimeManager.BusinessLogic

Partial Public Class cls24HoursSimpleProcess
#Region "Member Variables"


    ' Flag for reprocess
    ''' <summary>
    ''' Function which process the selected employees for the given reprocessing datarange
    ''' </summary>
    ''' <param name="EmployeeID"></param>
    ''' <param name="FromDate"></param>
    ''' <param name="ToDate"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Bug ID / CR ID : 11671
    ''' Purose : This object code purpose are used to call save proocess.
    ''' </remarks>
    Public Function ReStartMultiDevice(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        ' Runs in three phases: transfer cleanup for the previous day, clearing of every day in
        ' the range, then reprocessing from FromDate, or from TRDate when a transfer date is
        ' found. A False from any helper stops the run at once, so days handled before the failure
        ' keep their new state.
        Try
            ' Reprocess
            ReProFlag = 1
            ' BranchId starts as the requested branch but is overwritten for each branch in the
            ' day loop, so after a run it holds the last branch processed.
            BranchId = vBranchId
            Dim proDate As Date = Date.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID

            ''*** GET the IGNORE_COUNT from the database ***'
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount
            ' A zero ignore count is accepted as a real value; it is treated as a failure only
            ' when the helper's ErrorFlag is set. The same zero-then-ErrorFlag check guards the
            ' other lookups below.
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ''*** GET the Branch PWOS flag from the database ***'
            Dim BranchPWOSFlag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If BranchPWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If


            ' DEVICE TRANSFER FROM PREVIOUS BRANCH

            ' Get the employee timerecords from which any employee is transferred to another branch & update the outtime for that employee
            ' with the 2359 hrs of the previous day if any outtime is miss punched

            ' Start here 
            Dim TRtbl As DataTable
            ' The transfer lookup spans the day before FromDate up to FromDate; for example, a
            ' FromDate of day 5 queries days 4 to 5, both passed as yyyy-MM-dd strings.
            Dim PreprocDate As Date = FromDate.AddDays(-1)
            TRtbl = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, PreprocDate.ToString("yyyy-MM-dd"), FromDate.ToString("yyyy-MM-dd"), vBranchId)

            ' Nothing signals a failed query, while an empty table simply means there are no
            ' transfer records to close.
            If TRtbl Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            If TRtbl.Rows.Count > 0 Then ' Check for table valid and rows exists
                For Each row As DataRow In TRtbl.Rows
                    Dim TrID As Integer = Convert.ToInt32(row("TRId"))
                    Dim AttRegID As Integer = Convert.ToInt32(row("AttRegId"))
                    Dim Attdate As Date = Convert.ToDateTime(row("AttDate")).ToString("yyyy-MM-dd")
                    Dim InTime As Date = Convert.ToDateTime(row("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim OutTime As Date = Convert.ToDateTime(row("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim tempShiftEndTime As Date
                    ' A failed out-time update throws and abandons the remaining rows; rows
                    ' already updated are not rolled back here.
                    Dim sReturn As Boolean = objFenrotoDataHalper.UpdateTrOutTime(TrID, AttRegID, Attdate.ToString("yyyy-MM-dd"))
                    If sReturn = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    ' Update the System flag for the employee
                    If AttRegID <> 0 Then

                        ' Entries of the previous day are cleared with an empty mode string,
                        ' whereas the range loop below passes "NewPair".
                        If DeductAllEntry(EmpID, AttRegID, vBranchId, FromDate.AddDays(-1).ToString("yyyy-MM-dd"), "") = False Then
                            Return False
                        End If
                    End If
                Next
            End If


            ' End

            'Process from the from date till the to date
            Dim MainProcessDate As Date = FromDate.Date
            ' The loop runs while the date is not past ToDate, so ToDate is included. For example,
            ' FromDate day 1 and ToDate day 3 clear days 1, 2 and 3.
            Do While MainProcessDate.Date <= ToDate.Date
                ' Get the attregid 
                Dim AttRegID As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, MainProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                If AttRegID = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If

                ' Days without an attendance register id have nothing to clear and are skipped.
                If Not AttRegID = 0 Then
                    ' Delete all the process record for this day & update the transaction process flag to False

                    If DeductAllEntry(EmpID, AttRegID, vBranchId, MainProcessDate.ToString("yyyy-MM-dd"), "NewPair") = False Then

                        Return False
                    End If
                End If

                MainProcessDate = MainProcessDate.AddDays(1).Date

            Loop

            ' Both timestamps are stored as yyyy-MM-dd text taken from the range ends.
            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")
            ''*** GET the Branch Process flag status from the database ***'
            Dim PWDFlag As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim HWProcFlag As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWProcFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' GetEmpDOJ supplies DOJDate, which the day loop uses to skip days before joining.
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            'Get the EmpTransfer details

            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")

            If GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate) = False Then

                Return False
            End If

            ' A TRDate of 1900-01-01 means no transfer date was found; any other value replaces
            ' FromDate as the first day reprocessed.
            If Not TRDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                CurrentProcessDate = TRDate
            End If

            ' ToNextDate is an exclusive bound: with FromDate day 1 and ToDate day 3 it is day 4,
            ' so days 1, 2 and 3 are processed and the loop stops on reaching day 4.
            Dim ToNextDate As Date = ToDate.Date.AddDays(1)


            ' A start date later than ToNextDate could never reach the bound, so that case throws
            ' instead of looping.
            If CurrentProcessDate.Date <= ToNextDate.Date Then
                Do Until CurrentProcessDate.Date.Equals(ToNextDate.Date)
                    ''*** GET the Employee Transfer details from database***'
                    If GetUniqueBrIDTS(CurrentProcessDate.Date) = False Then

                        Return False
                    End If

                    ' A day later than today throws and ends the run; days already processed in
                    ' this call keep their results.
                    If CurrentProcessDate.Date <= Now.Date Then

                        ' Days before the joining date are not processed, but the date still
                        ' advances below so the loop continues.
                        If CurrentProcessDate.Date >= DOJDate.Date Then

                            ' tblDisBrID comes from GetUniqueBrIDTS, and the same day is processed
                            ' once for each branch it lists.
                            For Each row2 As DataRow In tblDisBrID.Rows


                                Dim tempBrID As Integer = Convert.ToInt32(row2("BranchId"))


                                BranchId = tempBrID

                                ' Get the ProcessedRecords
                                getProcessedRecords(CurrentProcessDate.Date)

                                ''*** GET all the Employee Time Log Entries***'

                                If HWProcFlag = 1 Then
                                    ' The log loader is picked from two flags, each counted as on
                                    ' only when it equals 1: both on gives GetEmpTimeLogForTra, HW
                                    ' only gives the FPHW variant, PWD only gives the FPPWD
                                    ' variant, and neither gives GetEmpTimeLogForTraFP.
                                    If PWDFlag = 1 Then
                                        If GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), tempBrID) = False Then
                                            Return False
                                        End If
                                    Else
                                        If GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), tempBrID) = False Then
                                            Return False
                                        End If
                                    End If
                            Else
                                    If PWDFlag = 1 Then
                                        If GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), tempBrID) = False Then
                                            Return False
                                        End If
                                    Else
                                        If GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), tempBrID) = False Then
                                            Return False
                                        End If
                                    End If
                            End If

                                ' Branch variables are reloaded for each branch because one day
                                ' may cover several branches.
                                If GetVariableByBranch(tempBrID) = False Then
                                    Return False
                                End If
                                'it looks at the transaction table and update the outtime and intime by assuming that mispunches
                                If CheckTimeRecord(EmpID, CurrentProcessDate.Date, tempBrID) = False Then
                                    ' CheckTimeRecord adjusts in and out times before processDate
                                    ' reads them, so it must run after the logs are loaded.
                                    Return False
                                End If

                                ' START MAIN PROCESS---------------------------------------

                                processDate(CurrentProcessDate.Date, BranchPWOSFlag)

                            Next


                        End If

                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("ReStartMultiDevice Main Process :- EmpId :" + CStr(EmpID) + " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                Loop
            Else
                Throw New Exception("EmpId :" + CStr(EmpID) + " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToNextDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If
            Return True

        Catch ex As Exception
            ' Errors are recorded on the instance and also reported through objerr with the
            ' employee id and vAccountId.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : ReStartMultiDevice :-EmployeeId='" & CStr(EmpID) & "' Error :" + ex.Message, Convert.ToString(vAccountId))
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Processes one day for an employee from mobile punches, taking the branch from the employee
    ''' rather than from a parameter.
    ''' </summary>
    Public Function MobileProcess(ByVal EmployeeID As Integer, ByVal procdate As Date) As Boolean
        Try
            ' Error state is reset first so that the vErrorFlag test after the branch lookup
            ' reflects only this call.
            ClearErrors()

            BranchId = GetBranchIdByEmpId(EmployeeID)
            ' A zero branch with vErrorFlag set means the lookup itself failed; without the flag,
            ' an invalid-branch message is logged and False is returned.
            If BranchId = 0 Then
                If vErrorFlag Then
                    Return False
                Else
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :MobileProcess  :-EmployeeId='" & CStr(EmployeeID) & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If

            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If


            Dim BranchPWOSFlag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(BranchId)
            If BranchPWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim proDate As Date = Date.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID

            ' Here branch variables are loaded once, since only the employee's own branch is
            ' processed.
            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If

            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            CurrentProcessDate = procdate

            ' Get Today Punches from the Transaction File

            ''*** GET the shift in effect for the given employee & Branch GetBranchOperation***'

            Dim dtBrOpr As DataTable = objFenrotoDataHalper.GetBranchOperation(BranchId)
            'Checks for the DataBase Null returned by the stored pocedure - If null then refresh button should be clicked to continue.
            If dtBrOpr Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Dim ts As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
            Dim te As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
            Dim twentyhrs As Integer = 0
            Dim leaveoptn As String
            Dim Visibility As Integer = 0

            ' When several rows are returned, the last row's values remain; with no rows, the 1900
            ' defaults and zeros stay.
            For Each row As DataRow In dtBrOpr.Rows
                ts = Convert.ToDateTime(row("StartTime")).ToString("yyyy-MM-dd HH:mm")
                te = Convert.ToDateTime(row("EndTime")).ToString("yyyy-MM-dd HH:mm")
                twentyhrs = Convert.ToInt32(row("24Hours"))
                Visibility = Convert.ToInt32(row("VisibilityHours"))
            Next


            ' The bound is procdate plus one day, so exactly one day is processed; if procdate is
            ' later than today, the check below throws.
            Dim ToNextDate As Date = procdate.Date.AddDays(1)
            If CurrentProcessDate.Date <= ToNextDate.Date Then
                Do Until CurrentProcessDate.Date.Equals(ToNextDate.Date)

                    If CurrentProcessDate.Date <= Now.Date Then

                        ' Processed records are loaded before the mobile log, in the same order
                        ' used by the device path.
                        getProcessedRecords(CurrentProcessDate.Date)

                        ' Get all the Employee Time Log Entries
                        If GetMobileLog(EmpID, CurrentProcessDate.Date) = False Then
                            Return False
                        End If


                        processDate(CurrentProcessDate.Date, BranchPWOSFlag)

                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("MobileProcess Main Process :- EmpId :" + CStr(EmpID) + " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                Loop
            Else
                Throw New Exception("EmpId :" + CStr(EmpID) + " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToNextDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True

        Catch ex As Exception
            ' Unlike ReStartMultiDevice, the message is prefixed with "MobileProcess :" and is not
            ' passed to objerr.
            vErrorFlag = True
            vErrorLog = "MobileProcess :" + ex.Message
            Return False

        End Try


    End Function
#End Region
    ''' <summary>
    ''' Lists how a shift day can be classified; as no values are given, members number from 0 in
    ''' declaration order, TimeStamp being 0 and HalfLeave 9.
    ''' </summary>
    Private Enum ShiftProcessMode
        TimeStamp
        Absent
        Leave
        Holiday
        WorkOff
        PresentOnHoliday
        PresentOnWorkOff
        NoShift
        Defaulter
        HalfLeave
    End Enum
End Class

' Turns an employee's attendance punches into shift hours, and applies branch-specific rounding to
' clock-in and clock-out times. ProcessEmployeeHours loads the shift-time rows through the data
' helper created in the constructor, then passes them to ProcessHours. The rounding functions
' return an adjusted time and take no part in that load. Every public method reports failure by
' setting ErrorFlag and ErrorLog rather than throwing, so callers should check those after a False
' result or a 1900-01-01 time.
Imports System.Data.SqlClient

Partial Public Class clsShiftTotalHoursProcess

    Dim objErr As New ErrorHandler.ErrorHandlerClass
    Dim objFenrotoDataHalper As FENROTODataHelper

    Dim objCommon As Common.clsComman
    Dim objNoty As Notifications.Notification
    Dim ObjShift As KZShift.Shift
    Dim vAccountId As Integer
    Dim vErrorLog As String
    Dim vErrorFlag As Boolean
    Dim tblEmployeeHour As DataTable
    Dim TotalBasicHours As Double
    Dim vYearSDate As New Date(2016, 4, 1)

#Region "Error Log"
    ''' <summary>
    ''' Holds the latest failure message; entry points reset it through ClearErrors or overwrite it
    ''' when they fail.
    ''' </summary>
    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal Value As String)
            vErrorLog = Value
        End Set
    End Property
    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal Value As Boolean)
            vErrorFlag = Value
        End Set
    End Property
    ''' <summary>
    ''' ProcessEmployeeHours calls this first, so a failure from an earlier call is not reported
    ''' again on a later success.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
#End Region

    Public Sub New(ByVal AccountId As Integer)
        vAccountId = AccountId
        objFenrotoDataHalper = New FENROTODataHelper(AccountId)
        ObjShift = New KZShift.Shift(AccountId)
        objCommon = New Common.clsComman(AccountId)
        objNoty = New Notifications.Notification(AccountId)
        ' Every column of this in-memory table is typed Integer, including TotalHours and the
        ' minute fields, so any fractional value stored here is converted to an integer.
        tblEmployeeHour = New DataTable
        With tblEmployeeHour
            .Columns.Add("AttRegId").DataType = GetType(Integer)
            .Columns.Add("BranchId").DataType = GetType(Integer)
            .Columns.Add("TotalHours").DataType = GetType(Integer)
            .Columns.Add("LateDeMin").DataType = GetType(Integer)
            .Columns.Add("EarlyDeMin").DataType = GetType(Integer)
            .Columns.Add("DeductionHour").DataType = GetType(Integer)
            .Columns.Add("BreakHours").DataType = GetType(Integer)
            .Columns.Add("IsDefault").DataType = GetType(Integer)
            .Columns.Add("JrId").DataType = GetType(Integer)
            .Columns.Add("IgnorBreak").DataType = GetType(Integer)
            .Columns.Add("MBFlag").DataType = GetType(Integer)
            .Columns.Add("MBreakmin").DataType = GetType(Integer)
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when the shift-time rows load and ProcessHours succeeds. A missing table
    ''' gives False, and ErrorFlag is set only if the helper itself reported an error.
    ''' </summary>
    Public Function ProcessEmployeeHours(ByVal EmpId As Integer, ByVal AttRegId As Integer, ByVal BranchId As Integer, ByVal vProcessDate As Date, ByVal vMode As String, ByVal FlagUpdateStatus As Integer) As Boolean
        Try
            Dim tblShTR As DataTable
            Dim vDflag As Boolean
            ClearErrors()
            ' Any mode other than the exact, case-sensitive "Reprocess" takes this path and passes
            ' 1900-01-01 00:00:00 as a default time to the helper.
            If vMode <> "Reprocess" Then
                Dim DefaultTime As New Date(1900, 1, 1, 0, 0, 0)
                tblShTR = objFenrotoDataHalper.GetShTRByAttIdEmpId(AttRegId, EmpId, vProcessDate.ToString("yyyy-MM-dd"), DefaultTime.ToString("yyyy-MM-dd HH:mm:ss"))
                If tblShTR Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Else
                tblShTR = objFenrotoDataHalper.GetShTRByAIDEIdPDate(AttRegId, EmpId, vProcessDate.ToString("yyyy-MM-dd"))
                If tblShTR Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If

            ' The process date is passed on as a yyyy-MM-dd string, not as a Date.
            vDflag = ProcessHours(EmpId, AttRegId, tblShTR, vProcessDate.ToString("yyyy-MM-dd"), vMode, BranchId, FlagUpdateStatus)
            If vDflag = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "clsShiftTotalHoursProcess --> ProcessEmployeeHours :" & ex.Message
            Return False
        End Try
    End Function

#Region "ROund IN"
    '24-08-2017
    Public Function RoundInTime_268_CustomIn2(ByVal vTInTime As Date, ByVal vSInTime As Date, ByVal vT6Time As Date, ByVal vT624Time As Date, ByVal BranchId As Integer, _
                                              ByVal vT7Time As Date, ByVal vInTimeRoundOff As Integer, ByVal vInTimeROStatus As String, ByRef vLateFlag As Boolean, ByRef vLateTime As Date) As Date
        ' vLateFlag and vLateTime are only ever set here, never cleared, so the caller must
        ' initialise them. Example: shift start 09:00 and punch 09:02 gives 09:00, because the
        ' punch is within three minutes. A punch at 09:10 marks the employee late at 09:10, and
        ' rounding is applied to 09:07.
        Try
            If BranchId = "11" Then
                ' For branch 11, a punch from vT6Time to vT624Time inclusive snaps back to
                ' vT6Time. A punch after vT624Time up to vT7Time snaps forward to vT7Time.
                If vTInTime >= vT6Time And vTInTime <= vT624Time Then
                    vTInTime = vT6Time
                ElseIf vTInTime > vT624Time And vTInTime <= vT7Time Then
                    vTInTime = vT7Time
                Else '-----------If not in between 6:00 am to 7:00 am
                    If vTInTime > vSInTime Then
                        If vTInTime <= vSInTime.AddMinutes(3) Then
                            vTInTime = vSInTime
                        Else
                            vLateFlag = True
                            vLateTime = vTInTime
                            Dim vTime As Date = vTInTime.AddMinutes(-3)
                            Dim vRoundInTime As Date = RoundingTime(vTime, vInTimeRoundOff, vInTimeROStatus)   '----------Round time as per condition. ex:05-Mins,slab,blocktime,15-Mins etc
                            ' The rounded value replaces the punch only when it is not earlier
                            ' than the punch minus three minutes. The second test always holds
                            ' here, because this path is reached only when the punch is after
                            ' shift start.
                            If Date.Compare(vTime, vRoundInTime) <= 0 And Date.Compare(vSInTime, vTInTime) < 0 Then vTInTime = vRoundInTime
                        End If
                    Else
                        vTInTime = vSInTime
                    End If
                End If
            Else '------If Branch Not in 11
                If vTInTime > vSInTime Then
                    If vTInTime <= vSInTime.AddMinutes(3) Then
                        vTInTime = vSInTime
                    Else
                        vLateFlag = True
                        vLateTime = vTInTime
                        Dim vTime As Date = vTInTime.AddMinutes(-3)
                        Dim vRoundInTime As Date = RoundingTime(vTime, vInTimeRoundOff, vInTimeROStatus)   '----------Round time as per condition. ex:05-Mins,slab,blocktime,15-Mins etc
                        If Date.Compare(vTime, vRoundInTime) <= 0 And Date.Compare(vSInTime, vTInTime) < 0 Then vTInTime = vRoundInTime
                    End If
                Else
                    ' A punch at or before shift start counts as shift start, so early arrival
                    ' adds no time.
                    vTInTime = vSInTime
                End If
            End If
            Return vTInTime
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "RoundInTime_268_CustomIn2  :" & ex.Message
            ' The string converts to the Date 1900-01-01, which callers can treat as the failure
            ' value together with ErrorFlag.
            Return "1900-01-01"
        End Try
    End Function


#End Region

#Region "Round out"
    '24-08-2017
    Public Function RoundOutTime_268_Customout2(ByVal vTOutTime As Date, ByVal vSOutTime As Date, ByVal BranchId As Integer, ByVal vOutTimeRoundOff As Integer, ByVal vOutTimeROStatus As String) As Date
        Try
            ' The four anchors share the punch's calendar date, so they compare correctly against
            ' same-day out-times.
            Dim xT5_TOutTime As New Date(vTOutTime.Year, vTOutTime.Month, vTOutTime.Day, 15, 0, 0)
            Dim xT525_TOutTime As New Date(vTOutTime.Year, vTOutTime.Month, vTOutTime.Day, 15, 25, 0)
            Dim xT6_TOutTime As New Date(vTOutTime.Year, vTOutTime.Month, vTOutTime.Day, 16, 0, 0)
            Dim xT625_TOutTime As New Date(vTOutTime.Year, vTOutTime.Month, vTOutTime.Day, 16, 25, 0)

            ' Only branch 11 is adjusted; for any other branch the out-time is returned unchanged.
            If BranchId = "11" Then

                If vTOutTime < vSOutTime Then
                    ' Leaving up to three minutes before shift end counts as a full shift. For
                    ' example, with a 17:00 end, a punch at 16:58 becomes 17:00.
                    If vTOutTime >= vSOutTime.AddMinutes(-3) Then
                        vTOutTime = vSOutTime
                    Else
                        Dim vRoundOutTime As Date = RoundingTime(vTOutTime, vOutTimeRoundOff, vOutTimeROStatus)   '----------Round time as per condition. ex:05-Mins,slab,blocktime,15-Mins etc
                        ' An earlier departure is replaced by its rounded value only if rounding
                        ' moves it earlier still.
                        If Date.Compare(vTOutTime, vRoundOutTime) > 0 And Date.Compare(vSOutTime, vTOutTime) > 0 Then vTOutTime = vRoundOutTime
                    End If
                Else
                    ' A punch at or after shift end that falls from 15:00 to 15:25 records as
                    ' 15:00. One from 16:00 to 16:25 records as 16:00. For example, with shift end
                    ' 14:00, a punch at 15:10 gives 15:00.
                    If vTOutTime >= xT5_TOutTime And vTOutTime <= xT525_TOutTime Then
                        vTOutTime = xT5_TOutTime
                    ElseIf vTOutTime >= xT6_TOutTime And vTOutTime <= xT625_TOutTime Then
                        vTOutTime = xT6_TOutTime
                    Else
                        Dim vRoundOutTime As Date = RoundingTime(vTOutTime, vOutTimeRoundOff, vOutTimeROStatus)   '----------Round time as per condition. ex:05-Mins,slab,blocktime,15-Mins etc
                        ' A punch exactly at shift end fails the second test, so outside the
                        ' anchor windows it stays as punched.
                        If Date.Compare(vTOutTime, vRoundOutTime) > 0 And Date.Compare(vSOutTime, vTOutTime) < 0 Then vTOutTime = vRoundOutTime
                    End If
                End If
            End If
            Return vTOutTime
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "RoundOutTime_268_Customout2  :" & ex.Message
            Return "1900-01-01"
        End Try
    End Function

#End Region
End Class

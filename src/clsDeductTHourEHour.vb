' Keeps an employee's earned hours, contracted earned hours and leave-day credits in step with
' attendance. It reverses old per-date figures and stores recomputed ones, together with the
' weekly and employee-wide totals built on them. A figure sits at up to three levels: a row per
' employee and date, a weekly row keyed on the week's last date, and an employee balance. Each
' level is read and written through the FENROTODataHelper created in the constructor. Weeks start
' on the day name GetDayOfWeek returns and last seven days, except that contracted-hour storing
' splits the week holding the year start. The Store methods overwrite a date's value but add to
' the totals, so a date is reprocessed by first running a Deduct method, which subtracts the old
' value and zeroes the date.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports ErrorHandler
Imports TimeManager.BusinessLogic


''' <summary>
''' Instance fields (error state, the year start date, the helper) are read and written by every
''' call without locking, so calls made on one instance share them. The public methods that do work
''' catch every exception and answer False, reporting through ErrorFlag and ErrorLog.
''' </summary>
Public Class clsDeductTHourEHour
    ''' <summary>
    ''' Used only in the catch block of DeductDayCalculation, which passes the message and the
    ''' account id as text.
    ''' </summary>
    Private objErr As New ErrorHandler.ErrorHandlerClass
    ''' <summary>
    ''' Built once in the constructor with the account id. When a helper call answers Nothing,
    ''' False, an empty string or 0, the methods here check its ErrorFlag to tell a real failure
    ''' from an empty result, and copy its ErrorLog when it is set.
    ''' </summary>
    Private objFenrotoDataHalper As FENROTODataHelper
    ''' <summary>
    ''' Kept to build the clsShiftTotalHoursProcess instance in StoreEarnHoursOnLeave and to tag the
    ''' error log written by DeductDayCalculation.
    ''' </summary>
    Private vAccountId As Integer
    Private vErrorLog As String
    ''' <summary>
    ''' Text of the most recent failure. Catch blocks set it to the failing method's name followed
    ''' by " :" and the exception message; paths that copy a helper failure hold the helper's text
    ''' unchanged.
    ''' </summary>
    Public Property ErrorLog() As String
        Get
            Return vErrorLog
        End Get
        Set(ByVal Value As String)
            vErrorLog = Value
        End Set
    End Property
    Private vErrorFlag As Boolean
    ''' <summary>
    ''' True once any step has failed since the last ClearErrors. A False return with this still
    ''' False means the helper gave an empty answer without reporting an error.
    ''' </summary>
    Public Property ErrorFlag() As Boolean
        Get
            Return vErrorFlag
        End Get
        Set(ByVal Value As Boolean)
            vErrorFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' Most methods call this on entry, including private helpers such as UpdateTotalWeeklyHours
    ''' and DayPercenCalc. A nested call therefore wipes any earlier failure, and a caller must read
    ''' the flag right after the call that failed, before making another.
    ''' </summary>
    Public Sub ClearErrors()
        vErrorFlag = False
        vErrorLog = String.Empty
    End Sub
    ''' <summary>
    ''' The account id picks the data scope for every helper call made by this instance.
    ''' </summary>
    Public Sub New(ByVal AccountId As Integer)
        vAccountId = AccountId
        objFenrotoDataHalper = New FENROTODataHelper(AccountId)
    End Sub

    ''' <summary>
    ''' Reverses one shift attendance entry. It subtracts the entry's minutes from the weekly total
    ''' for the week holding vProcDate, deletes the shift total-hour rows, and in YeRePro mode
    ''' deletes the week-end row. Earned hours are reversed only in ReCalc mode, through
    ''' DeductEarnHours.
    ''' </summary>
    Public Function DeductTotalHoursEarnHour(ByVal vEmpId As Int32, ByVal vAttRegId As Integer, ByVal vProcDate As DateTime, ByVal vReMode As String) As Boolean
        Try
            ' DeductEarnHours, called below in ReCalc mode, does not clear errors itself, so the
            ' state reset here also covers it.
            ClearErrors()
            'Get Day of the week from tblControl 
            Dim DayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
            ' An empty day name stops the method before any write. ErrorFlag is raised only if the
            ' helper reported an error, so a missing setting without a helper error gives False
            ' with ErrorFlag still False.
            If DayOfWeek = String.Empty Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            'Find 7 Day period
            Dim WeekStartDate As New Date(1900, 1, 1, 0, 0, 0)
            Dim WeekEndDate As New Date(1900, 1, 1, 0, 0, 0)
            ' "dddd" uses the current culture's day names, so the first branch runs only when the
            ' stored day name matches that spelling. GetDayIndex below matches only English names.
            Dim vDayName = vProcDate.ToString("dddd")
            If vDayName = DayOfWeek Then
                WeekStartDate = vProcDate.Date
                WeekEndDate = vProcDate.Date.AddDays(6)
            Else
                ' GetEndDateOfWeek steps back to the latest date on or before vProcDate whose
                ' weekday is vDayIndex; despite its name the result is the week start. Example:
                ' start day Monday (1) and a Wednesday date (3) gives 3 - 1 = 2 days back, so the
                ' week runs from that Monday through the following Sunday.
                Dim vDayIndex As Integer = GetDayIndex(DayOfWeek)
                WeekStartDate = GetEndDateOfWeek(vDayIndex, vProcDate.Date)
                WeekEndDate = WeekStartDate.AddDays(6)
            End If
            'Get Shift Attendance Register as an datatable when IsDeduct Is 1
            Dim dtShiftAttReg As DataTable = objFenrotoDataHalper.GetShiftTHAttRegID(vAttRegId)
            If dtShiftAttReg Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            ' Minutes to take back from the week's TotalHours. Integer sums of the per-row
            ' columns.
            Dim vTotalHours As Integer = 0
            For Each drShAtRe As DataRow In dtShiftAttReg.Rows
                Dim vActulaHour As Integer = Convert.ToInt32(drShAtRe("ActulaHours"))
                Dim vDeductedHour As Integer = Convert.ToInt32(drShAtRe("DeductedHour"))
                Dim vIsDefault As Integer = Convert.ToInt32(drShAtRe("IsDefault"))

                ' A row with IsDefault 0 counts its DeductedHour, any other value counts
                ' ActulaHours. Example: a row with IsDefault 0, DeductedHour 450 and ActulaHours
                ' 480, plus a row with IsDefault 1 and ActulaHours 300, gives 450 + 300 = 750
                ' minutes.
                If vIsDefault = 0 Then
                    vTotalHours = vTotalHours + vDeductedHour
                Else
                    vTotalHours = vTotalHours + vActulaHour
                End If
            Next
            'Update total hours weekly when reprocessed date
            If UpdateTotalWeeklyHours(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")), vTotalHours) = False Then Return False

            'Delete Shift Total Hour of  the given date
            Dim vReturnTH As Boolean = objFenrotoDataHalper.DelShiftTotalHour(vAttRegId)
            If vReturnTH = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            ' Only ReCalc reverses the earned hours for the date, passing the mode on so
            ' DeductEarnHours also reverses the contracted earned hours. Other modes leave earned
            ' hours untouched.
            If vReMode = "ReCalc" AndAlso DeductEarnHours(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), CDate(WeekEndDate.ToString("yyyy-MM-dd")), vReMode) = False Then Return False
            ' In YeRePro the week-end row itself is removed after its totals were reduced. A
            ' failed delete is thrown so the catch below prefixes the method name to the helper's
            ' message.
            If vReMode = "YeRePro" Then
                Dim vReturnW = objFenrotoDataHalper.DeleteWeekEnd(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")))
                If vReturnW = False Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductTotalHoursEarnHour :" & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same reversal as DeductTotalHoursEarnHour for variable-hour attendance, with three
    ''' differences. Minutes are the plain sum of ActulaHours. Earned hours are reversed in every
    ''' mode, but only when the date is on or after the year start. The year start is reloaded into
    ''' vYearSDate on each call.
    ''' </summary>
    Public Function DeductVariTotalHoursEarnHour(ByVal vEmpId As Int32, ByVal vAttRegId As Integer, ByVal vProcDate As DateTime, ByVal vReMode As String) As Boolean
        Try
            ClearErrors()
            'Get Day of the week from tblControl 
            Dim DayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
            If DayOfWeek = String.Empty Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            'Find 7 Day period
            Dim WeekStartDate As New Date(1900, 1, 1, 0, 0, 0)
            Dim WeekEndDate As New Date(1900, 1, 1, 0, 0, 0)
            Dim vDayName = vProcDate.ToString("dddd")
            If vDayName = DayOfWeek Then
                WeekStartDate = vProcDate.Date
                WeekEndDate = vProcDate.Date.AddDays(6)
            Else
                ' Same week rule as in DeductTotalHoursEarnHour: a date on the configured start
                ' day opens its own week, any other date belongs to the week that began on the
                ' latest earlier start day.
                Dim vDayIndex As Integer = GetDayIndex(DayOfWeek)
                WeekStartDate = GetEndDateOfWeek(vDayIndex, vProcDate.Date)
                WeekEndDate = WeekStartDate.AddDays(6)
            End If
            'Get Shift Attendance Register as an datatable when IsDeduct Is 1
            Dim dtShiftAttReg As DataTable = objFenrotoDataHalper.GetVariTHAttRegID(vAttRegId)
            If dtShiftAttReg Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vTotalHours As Integer = 0
            ' No rows gives 0 minutes, and UpdateTotalWeeklyHours then subtracts nothing. The
            ' delete and later steps still run.
            If dtShiftAttReg.Rows.Count > 0 Then
                For Each drShAtRe As DataRow In dtShiftAttReg.Rows
                    Dim vActulaHour As Integer = Convert.ToInt32(drShAtRe("ActulaHours"))
                    vTotalHours = vTotalHours + vActulaHour
                Next
            End If
            'Update total hours weekly when reprocessed date
            If UpdateTotalWeeklyHours(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")), vTotalHours) = False Then Return False

            'Delete Shift Total Hour of  the given date
            Dim vReturnTH As Boolean = objFenrotoDataHalper.DelVariTotalHour(vAttRegId)
            If vReturnTH = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            ' The result is stored in the shared field, so later methods on this instance see the
            ' last loaded year start. 1900-01-01 is treated as a failed load only when the helper
            ' also flags an error; otherwise that date is kept and every processed date passes the
            ' test below.
            vYearSDate = objFenrotoDataHalper.GetYearStartDate
            If vYearSDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' Dates before the year start keep their earned hours. DeductEarnHours gets vReMode
            ' unchanged, so whether contracted earned hours are reversed depends on the mode as
            ' described there.
            If vProcDate.Date >= vYearSDate.Date Then
                'Deduct Earn Hours
                If DeductEarnHours(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), CDate(WeekEndDate.ToString("yyyy-MM-dd")), vReMode) = False Then Return False
            End If

            ' Runs after every deduction so the weekly row is gone only once its figures have been
            ' reduced.
            If vReMode = "YeRePro" Then
                Dim vReturnW = objFenrotoDataHalper.DeleteWeekEnd(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")))
                If vReturnW = False Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductVariTotalHoursEarnHour :" & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Shared by the methods that load the year start (DeductVariTotalHoursEarnHour,
    ''' StoreContractedEarnHours, StoreEarnHoursOnLeave). The initial value is in force only until
    ''' one of them runs.
    ''' </summary>
    Private vYearSDate As New DateTime(2016, 4, 1)
    ''' <summary>
    ''' Reverses the earned hours of one date. It totals EarnedHour and EmpConEH from the date's
    ''' rows and subtracts the earned part from the week ending vEndDate and from the employee
    ''' balance, then zeroes the date. The contracted part is reversed the same way according to
    ''' vReMode. It does not call ClearErrors, so callers clear state first. With no earn-hour rows
    ''' for the date nothing is changed and True is returned.
    ''' </summary>
    Public Function DeductEarnHours(ByVal vEmpId As Integer, ByVal vProcDate As DateTime, ByVal vEndDate As DateTime, ByVal vReMode As String) As Boolean
        Try
            ' Contracted hours in force for the employee on this date. The first column of the
            ' first row is read as Double and assigned to an Integer, so VB rounds halves to even:
            ' 37.5 becomes 38 and 36.5 becomes 36. No row means no employee contract.
            Dim dtConH As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")))
            If dtConH Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Dim vConHour As Integer = 0
            If dtConH.Rows.Count > 0 Then
                vConHour = Convert.ToDouble(dtConH.Rows(0).Item(0).ToString)
            Else
                vConHour = 0
            End If
            ' Nothing means the read failed; an empty table means nothing was stored for the date.
            Dim dtEH As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")))
            If dtEH Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            If dtEH.Rows.Count > 0 Then
                Dim vTotalEH As Double = 0
                Dim vTotalConEH As Double = 0
                Dim vvAttDate As New Date(1900, 1, 1)
                ' Only the first row of each run of rows sharing an AttDate is counted. Duplicate
                ' rows returned for one date are therefore not summed twice. A DBNull in either
                ' column counts as 0.
                For Each dr As DataRow In dtEH.Rows
                    Dim VEarnedHour As Double = IIf(IsDBNull(dr("EarnedHour")), 0, dr("EarnedHour"))
                    Dim vEmpConEh As Double = IIf(IsDBNull(dr("EmpConEH")), 0, dr("EmpConEH"))
                    Dim vAttDate As Date = CDate(Convert.ToDateTime(dr("AttDate")).ToString("yyyy-MM-dd"))
                    If vvAttDate.Date <> vAttDate.Date Then
                        vTotalEH = vTotalEH + VEarnedHour
                        vTotalConEH = vTotalConEH + vEmpConEh
                        vvAttDate = vAttDate.Date
                    End If
                Next
                ' Reduces the weekly TotalEarnHours and then the employee's earned balance (see
                ' UpdateTotalWeeklyEarnHour) before the date is zeroed. A failure before the
                ' zeroing leaves the date's value in place.
                If UpdateTotalWeeklyEarnHour(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalEH) = False Then
                    Return False
                End If
                ' Sets the date's earned hours to 0 so a later store can add the recomputed value
                ' to the totals without counting the old one twice.
                Dim rt As Boolean = objFenrotoDataHalper.UpdateEHByEIdADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
                ' YeRePro and ReCalc always reverse the contracted part. Any other mode, including
                ' the empty string the manual reprocess methods pass, reverses it only when the
                ' employee has no contracted hours for the date. Example: mode "" with 37
                ' contracted hours leaves the date's contracted earned hours and their totals as
                ' they are.
                If vReMode = "YeRePro" Then
                    If UpdateTotalWeeklyConEH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then Return False
                    Dim rtC As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                    If rtC = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                Else
                    If vReMode = "ReCalc" Then
                        If UpdateTotalWeeklyConEH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then Return False
                        Dim rtC As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                        If rtC = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    Else
                        ' vConHour 0 means no employee contract row for the date, so the
                        ' contracted earned hours came from the branch rules and are taken back
                        ' here.
                        If vConHour = 0 Then
                            If UpdateTotalWeeklyConEH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then Return False
                            Dim rtC As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                            If rtC = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                End If
                                Return False
                            End If
                        End If
                    End If
                End If


            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductEarnHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as DeductEarnHours but reverses only the contracted part: EmpConEH is subtracted from
    ''' the weekly ConEarnHours and the employee balance and the date is zeroed. Earned hours are
    ''' left alone. ReporcessManualShiftAttDate and ReporcessManualVariAttDate use it to clear the
    ''' remaining days of a week.
    ''' </summary>
    Public Function DeductConEarnHours(ByVal vEmpId As Integer, ByVal vProcDate As DateTime, ByVal vEndDate As DateTime, ByVal vReMode As String) As Boolean
        Try
            Dim dtConH As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")))
            If dtConH Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Dim vConHour As Integer = 0
            If dtConH.Rows.Count > 0 Then
                vConHour = Convert.ToDouble(dtConH.Rows(0).Item(0).ToString)
            Else
                vConHour = 0
            End If
            Dim dtEH As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")))
            If dtEH Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If

            ' With no earn-hour row for the date there is nothing to reverse and True is returned.
            If dtEH.Rows.Count > 0 Then
                Dim vTotalEH As Double = 0
                Dim vTotalConEH As Double = 0
                Dim vvAttDate As New Date(1900, 1, 1)
                For Each dr As DataRow In dtEH.Rows
                    Dim VEarnedHour As Double = IIf(IsDBNull(dr("EarnedHour")), 0, dr("EarnedHour"))
                    Dim vEmpConEh As Double = IIf(IsDBNull(dr("EmpConEH")), 0, dr("EmpConEH"))
                    Dim vAttDate As Date = CDate(Convert.ToDateTime(dr("AttDate")).ToString("yyyy-MM-dd"))
                    ' First row per AttDate only, as in DeductEarnHours; EarnedHour is summed here
                    ' but not used further.
                    If vvAttDate.Date <> vAttDate.Date Then
                        vTotalEH = vTotalEH + VEarnedHour
                        vTotalConEH = vTotalConEH + vEmpConEh
                        vvAttDate = vAttDate.Date
                    End If
                Next

                ' Mode rules match DeductEarnHours: YeRePro and ReCalc always reverse, other modes
                ' only when the employee has no contracted hours on the date.
                If vReMode = "YeRePro" Then
                    If UpdateTotalWeeklyConEH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then Return False
                    Dim rtC As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                    If rtC = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                Else
                    If vReMode = "ReCalc" Then
                        If UpdateTotalWeeklyConEH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then Return False
                        Dim rtC As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                        If rtC = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    Else
                        If vConHour = 0 Then
                            If UpdateTotalWeeklyConEH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then Return False
                            Dim rtC As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcDate.ToString("yyyy-MM-dd")), 0)
                            If rtC = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                End If
                                Return False
                            End If
                        End If
                    End If
                End If


            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductConEarnHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Subtracts the given minutes from TotalHours of the weekly row ending vEndDate. With no
    ''' weekly row nothing changes and True is returned. The result is not clamped, so it can go
    ''' below 0.
    ''' </summary>
    Private Function UpdateTotalWeeklyHours(ByVal EmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalHours As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtTWH As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If dtTWH Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vCurrentTH As Double = 0
            For Each dr As DataRow In dtTWH.Rows
                Dim WTotal As Double = IIf(IsDBNull(dr("TotalHours")), 0, dr("TotalHours"))
                ' Example: a stored TotalHours of 2400 and 750 minutes to remove writes 1650. A
                ' DBNull total counts as 0, giving -750.
                vCurrentTH = WTotal - vTotalHours
                Dim rt As Boolean = objFenrotoDataHalper.UpdateEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vCurrentTH)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTotalWeeklyHours :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Subtracts earned hours from TotalEarnHours of the weekly row ending vEndDate, then the same
    ''' amount from the employee's earned balance. The balance is reduced even when no weekly row
    ''' exists, since the loop simply does not run.
    ''' </summary>
    Private Function UpdateTotalWeeklyEarnHour(ByVal EmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalEarnHours As Double) As Boolean
        Try
            ClearErrors()
            Dim dtTWH As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If dtTWH Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vCurrentTH As Double = 0
            For Each dr As DataRow In dtTWH.Rows
                Dim WTotal As Double = IIf(IsDBNull(dr("TotalEarnHours")), 0, dr("TotalEarnHours"))
                ' Not rounded at this level. Only the employee balance below is rounded to three
                ' decimals.
                vCurrentTH = WTotal - vTotalEarnHours
                Dim rt As Boolean = objFenrotoDataHalper.UpdateEmpWeekEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vCurrentTH)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Next
            ' Update Total Actual Earn Hours
            If UpdateTotalActualEarnHours(EmpId, vTotalEarnHours) = False Then Return False

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTotalWeeklyEarnHour :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Update total Earn hours in tblEmployeeEarnLeave
    ''' </summary>
    Private Function UpdateTotalActualEarnHours(ByVal vEmpId As Integer, ByVal vTotalEH As Double) As Boolean
        Try
            ClearErrors()
            ' The employee's earned figures are read by column position: the second column (index
            ' 1) is taken as the earned balance here, and the third (index 2) as the contracted
            ' balance elsewhere.
            Dim dtEmpEarnLeave As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
            If dtEmpEarnLeave Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            ' With no balance row there is nothing to reduce and True is returned.
            If dtEmpEarnLeave.Rows.Count > 0 Then
                Dim vCurrentEH As Double = Convert.ToDouble(dtEmpEarnLeave.Rows(0).Item(1).ToString)
                ' Rounded to three decimals and not clamped. Example: a balance of 12.345 less
                ' 0.807 writes 11.538.
                Dim vUpEH As Double = Math.Round(vCurrentEH - vTotalEH, 3)
                Dim rtE As Boolean = objFenrotoDataHalper.UpdateEmployeeEarnLeave(vEmpId, vUpEH)
                If rtE = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTotalActualEarnHours :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Subtracts contracted earned hours from ConEarnHours of the weekly row ending vEndDate, then
    ''' from the employee's contracted balance through UpdateTotalConEarnHours. The balance is
    ''' reduced even when no weekly row exists.
    ''' </summary>
    Private Function UpdateTotalWeeklyConEH(ByVal vEmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalConEH As Double) As Boolean
        Try
            ClearErrors()
            Dim dtTWH As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If dtTWH Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vCurrentCEH As Double = 0
            For Each dr As DataRow In dtTWH.Rows
                Dim WTotal As Double = IIf(IsDBNull(dr("ConEarnHours")), 0, dr("ConEarnHours"))
                ' A DBNull weekly value counts as 0, so the stored result is simply the negated
                ' amount.
                vCurrentCEH = WTotal - vTotalConEH
                Dim rt As Boolean = objFenrotoDataHalper.UpdateEmpWeekConEarnTH(vEmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vCurrentCEH)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Next
            ' Update Total Actual Con Earn Hours
            If UpdateTotalConEarnHours(vEmpId, vTotalConEH) = False Then Return False

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTotalWeeklyConEH :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reduces the contracted balance held in the third column (index 2) of the employee's leave
    ''' row, treating DBNull as 0. With no row nothing is written.
    ''' </summary>
    Private Function UpdateTotalConEarnHours(ByVal vEmpId As Integer, ByVal vTotalCEH As Double) As Boolean
        Try
            ClearErrors()
            Dim dtEmpEarnLeave As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
            If dtEmpEarnLeave Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            If dtEmpEarnLeave.Rows.Count > 0 Then
                Dim vCurrentCEH As Double = IIf(IsDBNull(dtEmpEarnLeave.Rows(0).Item(2)), 0, dtEmpEarnLeave.Rows(0).Item(2))
                ' Rounded to three decimals and not clamped. Example: 4.000 less 0.569 writes
                ' 3.431.
                Dim vUpCEH As Double = Math.Round(vCurrentCEH - vTotalCEH, 3)
                Dim rtE As Boolean = objFenrotoDataHalper.UpdateEmpConEL(vEmpId, vUpCEH)
                If rtE = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "UpdateTotalConEarnHours :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps an English day name to the numbering of .NET DayOfWeek, where Sunday is 0. Any other
    ''' text falls through the Select; a VB function with no Return gives Integer's default, 0, so
    ''' an unknown name is treated as Sunday.
    ''' </summary>
    Private Function GetDayIndex(ByVal vDayName As String) As Integer
        Select Case vDayName
            Case "Monday"
                Return 1
            Case "Tuesday"
                Return 2
            Case "Wednesday"
                Return 3
            Case "Thursday"
                Return 4
            Case "Friday"
                Return 5
            Case "Saturday"
                Return 6
            Case "Sunday"
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the contracted earned hours of one week, from vStartDate through the end of its
    ''' week, then calls itself for the next week. The week's old daily values are first subtracted
    ''' from the weekly and employee totals and zeroed. New values come from the employee contract
    ''' (vConId), else the branch contract, else the day's earned hours. The chain stops at the
    ''' first week whose start is after today, and adds one call-stack frame per week up to today.
    ''' </summary>
    Public Function ReprocessEarnHoliday(ByVal vEmpId As Integer, ByVal vConId As Integer, ByVal vStartDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtEarnLeaveSys As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(vBranchId, CDate(vStartDate.ToString("yyyy-MM-dd")))
            If dtEarnLeaveSys Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vELPersentage As Double = 0
            ' The percentage is taken from the last row returned; with no rows it stays 0. It is
            ' only passed on to CalcEarnHour.
            For Each drEL As DataRow In dtEarnLeaveSys.Rows
                vELPersentage = Convert.ToDouble(drEL("EarnLeavePersentage"))
            Next
            Dim vProcDateStart As DateTime = vStartDate.Date
            ' Recursive calls pass the next week's first day, so from the second week on
            ' vStartDate falls on the configured start day.
            Dim vProcessDate As DateTime = CDate(vProcDateStart.ToString("yyyy-MM-dd"))


            Dim vTotalWeekStart As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vTotalWeekEnd As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vDayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
            If vDayOfWeek = String.Empty Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vWeekStartDate As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vDayNameVE As String = vProcessDate.ToString("dddd")
            If vDayNameVE = vDayOfWeek Then
                vWeekStartDate = vProcessDate.Date
                vTotalWeekStart = vProcDateStart.Date
                vTotalWeekEnd = vProcDateStart.Date.AddDays(6)
            Else
                Dim vDayIndex As Integer = GetDayIndex(vDayOfWeek)
                vWeekStartDate = GetEndDateOfWeek(vDayIndex, vProcessDate.Date)
                vTotalWeekStart = vWeekStartDate.Date
                vTotalWeekEnd = vTotalWeekStart.AddDays(6)
            End If
            'Don't do future dates
            If vStartDate.Date > Now.Date Then
                Return True
            End If

            'Get Total Contracted hours
            Dim vDailyConEH As Double = objFenrotoDataHalper.GetEmpTotalDailyConEH(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")))
            If vDailyConEH = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            'Update Total Weekly Contracted Earn Hours
            If UpdateTotalWeeklyConEH(vEmpId, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vDailyConEH) = False Then
                Return False
            End If
            'Delete Contracted hours earn hours daily
            Dim vDelDate As DateTime = vProcessDate.Date
            ' Zeroes every date from the start date through the week end inclusive. The loop stops
            ' when the date reaches the day after the week end; both sides are date-only, so
            ' Equals matches exactly.
            Do Until vDelDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vDelDate.ToString("yyyy-MM-dd")), 0)
                If rt = False Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
                vDelDate = vDelDate.AddDays(1)
            Loop

            'Get Contracted hours for the given employee
            Dim vConHours As Integer = objFenrotoDataHalper.GetConHoursById(vConId)
            If vConHours = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            'Get Branch Contract hour when employee contract hour are not configured
            Dim vBrContractHour As Integer = 0
            ' The branch contract is read only when the employee has none, so vBrContractHour
            ' stays 0 whenever vConHours is above 0.
            If vConHours = 0 Then
                vBrContractHour = objFenrotoDataHalper.GetBranchContractHour(vBranchId)
                If vBrContractHour = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            If vConHours > 0 Then
                ' Example: 37 contracted hours is 2220 minutes; CalcEarnHour gives 3.985 for the
                ' week and dividing by 7 gives 0.569 for each day.
                Dim vTotalHour As Integer = vConHours * 60
                Dim vEarnHour As Double = CalcEarnHour(vTotalHour, vELPersentage)
                Dim vDayEarn As Double = Math.Round(vEarnHour / 7, 3)
                Dim dtDOJ As New Date(1900, 1, 1)
                ' A Nothing result without a helper error leaves the date of joining at
                ' 1900-01-01, which is then passed on. A table with no rows makes Rows(0) throw,
                ' and the catch below records it.
                Dim dtDOJE As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
                If dtDOJE Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                Else
                    dtDOJ = Convert.ToDateTime(dtDOJE.Rows(0).Item(0).ToString).Date
                End If

                Do Until vProcessDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                    ' Dates after today are passed over but the loop still runs to the week end.
                    If vProcessDate.Date <= Now.Date Then
                        ' When Check47WeekWithDate answers False without an error, the date is
                        ' skipped and keeps the 0 written above.
                        Dim vWeekE As Boolean = objFenrotoDataHalper.Check47WeekWithDate(CDate(vProcessDate.ToString("yyyy-MM-dd")), CDate(dtDOJ.ToString("yyyy-MM-dd")), vEmpId)
                        If vWeekE = True Then
                            'Store Contracted Earn Hours
                            Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vDayEarn, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                            If rtCE = False Then
                                Return False
                            End If
                        Else
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If

                    End If
                    vProcessDate = vProcessDate.AddDays(1)
                Loop

            Else
                ' Branch contract path. The week's allowance is spread over the branch's day count
                ' from GetBranchDOO rather than over 7. Each day's earned hours are then credited
                ' until the allowance is used up.
                If vBrContractHour > 0 Then
                    Dim vTotalHour As Integer = vBrContractHour * 60
                    Dim vEarnHour As Double = CalcEarnHour(vTotalHour, vELPersentage)
                    Dim vDOOBr As Integer = objFenrotoDataHalper.GetBranchDOO(vBranchId)
                    If vDOOBr = 0 Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    ' Example: 40 branch hours is 2400 minutes; CalcEarnHour gives 4.308, and with
                    ' vDOOBr 5 the daily amount is 0.862.
                    Dim vDayEarn As Double = Math.Round(vEarnHour / vDOOBr, 3)
                    ' Days from the start date to the week end inclusive. Example: starting on the
                    ' Thursday of a Monday-to-Sunday week gives 3 + 1 = 4 days, so with 0.862 a
                    ' day the cap is 3.448.
                    Dim vDayDiff As Integer = vTotalWeekEnd.Date.Subtract(vProcDateStart.Date).Days + 1
                    Dim vTotalWeekly As Double = Math.Round(vDayEarn * vDayDiff, 3)
                    Do Until vProcessDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                        If vProcessDate.Date <= Now.Date Then
                            'Find whether contracted earn hours already store in tblEmployeeEarnHours

                            Dim vTCEarnHour As Double = 0
                            ' Contracted earned hours already stored from the start date to the
                            ' day before. On the first date there is none, and it stays 0.
                            If vStartDate.Date <> vProcessDate.Date Then
                                vTCEarnHour = objFenrotoDataHalper.GetEmpTotalDailyConEH(vEmpId, CDate(vStartDate.ToString("yyyy-MM-dd")), CDate(vProcessDate.AddDays(-1).ToString("yyyy-MM-dd")))
                                If vTCEarnHour = 0 Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If
                            End If
                            ' The day's earned hours, counting the first row per AttDate, are the
                            ' most that can be credited as contracted earned hours for this date.
                            Dim dtCE As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                            If dtCE Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            Dim vExConEH As Double = 0
                            If dtCE.Rows.Count > 0 Then
                                Dim TvATdate As New Date(1900, 1, 1)
                                For Each drCE As DataRow In dtCE.Rows
                                    If TvATdate.Date <> Convert.ToDateTime(drCE("AttDate")).Date Then
                                        Dim vEH As Double = IIf(IsDBNull(drCE("EarnedHour")), 0, drCE("EarnedHour"))
                                        vExConEH = vExConEH + vEH
                                        TvATdate = Convert.ToDateTime(drCE("AttDate")).Date
                                    End If
                                Next
                            End If
                            ' Cap already reached by earlier days: this date and every later date
                            ' of the week are zeroed. Later passes of the outer loop repeat the
                            ' zeroing, since the stored total stays at or above the cap.
                            If vTCEarnHour >= vTotalWeekly Then
                                'Delete new contracted earn hours
                                Dim vProcessDate1 As DateTime = vProcessDate.Date
                                Do Until vProcessDate1.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                                    Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcessDate1.ToString("yyyy-MM-dd")), 0)
                                    If rt = False Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                    vProcessDate1 = vProcessDate1.AddDays(1)
                                Loop

                            ElseIf vTCEarnHour + vExConEH >= vTotalWeekly Then
                                Dim vConHour As Double = Math.Round(vTotalWeekly - vTCEarnHour, 3)
                                If vConHour > 0 Then
                                    'Store Contracted Earn Hours
                                    Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vConHour, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                                    If rtCE = False Then
                                        Return False
                                    End If
                                    Dim vProcessDate1 As DateTime = vProcessDate.Date.AddDays(1)
                                    Do Until vProcessDate1.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                                        Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcessDate1.ToString("yyyy-MM-dd")), 0)
                                        If rt = False Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        vProcessDate1 = vProcessDate1.AddDays(1)
                                    Loop
                                End If

                            ElseIf vTCEarnHour + vExConEH < vTotalWeekly Then
                                'Store Contracted Earn Hours
                                Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vExConEH, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                                ' Below the cap: the whole of the day's earned hours is stored as
                                ' contracted earned hours, again only into an existing row.
                                If rtCE = False Then
                                    Return False
                                End If
                            End If
                        End If
                        vProcessDate = vProcessDate.AddDays(1)
                    Loop
                Else
                    ' No employee or branch contract: each date up to today gets its own earned
                    ' hours as contracted earned hours, with no cap.
                    Do Until vProcessDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                        If vProcessDate.Date <= Now.Date Then
                            'Find if employee have exsisting Contracted Earn hours to that date
                            Dim dtCE As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                            If dtCE Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            Dim vExConEH As Double = 0
                            If dtCE.Rows.Count > 0 Then
                                Dim vAtdate As New Date(1900, 1, 1)
                                For Each drCE As DataRow In dtCE.Rows
                                    If vAtdate.Date <> Convert.ToDateTime(drCE("AttDate")).Date Then
                                        Dim vEH As Double = IIf(IsDBNull(drCE("EarnedHour")), 0, drCE("EarnedHour"))
                                        vExConEH = vExConEH + vEH
                                        vAtdate = Convert.ToDateTime(drCE("AttDate")).Date
                                    End If
                                Next
                            End If
                            'Store Contracted Earn Hours
                            Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vExConEH, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                            If rtCE = False Then
                                Return False
                            End If
                        End If
                        vProcessDate = vProcessDate.AddDays(1)
                    Loop

                End If
            End If
            'Take Next Total Week As Process Date
            ReprocessEarnHoliday(vEmpId, vConId, CDate(vTotalWeekEnd.AddDays(1).ToString("yyyy-MM-dd")), vBranchId)
            ' Reached once the chain of later weeks has run. Each week begins the day after the
            ' previous vTotalWeekEnd.
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ReprocessEarnHoliday :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Converts minutes to hours per week, rounding each step to three decimals: minutes times 5.6,
    ''' then divided by 60, then by 52. Example: 2220 minutes gives 12432, then 207.2, then 3.985.
    ''' The result depends only on vTotalHM.
    ''' </summary>
    Private Function CalcEarnHour(ByVal vTotalHM As Integer, ByVal vELPersentage As Double) As Double
        Dim vMultHour As Double = Math.Round((vTotalHM) * 5.6, 3)
        Dim vTotalHours = Math.Round(vMultHour / 60, 3)
        Dim vWeeklyHours = Math.Round(vTotalHours / 52, 3)
        Return vWeeklyHours
    End Function
    ''' <summary>
    ''' Sets the contracted earned hours of one date and adds the same amount to the week ending
    ''' vEndDate and to the employee balance. An existing earn-hour row is overwritten. When there
    ''' is none, a row is inserted only if vConHour is above 0 and the date is not in the future;
    ''' otherwise nothing is written and True is returned. Because the date is overwritten while the
    ''' totals are added to, callers zero the date and reduce the totals first.
    ''' </summary>
    Public Function StoreEmpConEHDateWise(ByVal EmpId As Int32, ByVal vProcessDate As DateTime, ByVal vTotalConEH As Double, ByVal vEndDate As DateTime, ByVal vConHour As Integer) As Boolean
        Dim vReturn As Boolean = False
        Try
            ClearErrors()
            Dim dteh As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
            If dteh Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dteh.Rows.Count > 0 Then
                ' The whole amount is added to the totals below even if the row already held a
                ' value, which is why ReprocessEarnHoliday subtracts and zeroes the week before
                ' calling this.
                Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalConEH)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                If StoreTotalWeeklyConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then
                    Return False
                End If
            Else

                If vConHour > 0 Then
                    If vProcessDate.Date <= Now.Date Then
                        'Store Contracted Earn Hour 
                        Dim vatt As New Date(1900, 1, 1, 0, 0, 0)
                        ' New rows carry 0 for the two leading numeric values and 1900-01-01
                        ' 00:00:00 as the time value, with the amount as the contracted earned
                        ' hours.
                        Dim rt As Boolean = objFenrotoDataHalper.InsertEmpConEH(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), 0, 0, CDate(vatt.ToString("yyyy-MM-dd HH:mm:ss")), vTotalConEH)
                        If rt = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        If StoreTotalWeeklyConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then
                            Return False
                        End If
                    End If
                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpConEHDateWise :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds contracted earned hours to ConEarnHours of the weekly row ending vEndDate, inserting
    ''' the row when there is none. It then adds the same amount to the employee balance through
    ''' StoreEmpConEarnHour. A DBNull weekly value counts as 0.
    ''' </summary>
    Private Function StoreTotalWeeklyConEH(ByVal EmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalConEH As Double) As Boolean
        Try
            ClearErrors()
            Dim dtWeekly As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If dtWeekly Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            If dtWeekly.Rows.Count > 0 Then
                Dim wFigure As Double = vTotalConEH
                For Each drWTH As DataRow In dtWeekly.Rows
                    Dim VConEarnHour As Double = IIf(IsDBNull(drWTH("ConEarnHours")), 0, drWTH("ConEarnHours"))
                    ' Example: a stored 2.1 plus 0.569 writes 2.669. Unlike
                    ' StoreContractedEarnHours, the weekly figure is not rounded here.
                    wFigure = wFigure + VConEarnHour
                    Dim rtT As Boolean = objFenrotoDataHalper.UpdateEmpWeekConEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), wFigure)
                    If rtT = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                Next
            Else
                ' A new weekly row gets 0 for the two values before the contracted earned hours.
                Dim rtT As Boolean = objFenrotoDataHalper.InsertEmpWeekConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), 0, 0, vTotalConEH)
                If rtT = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If
            'Store Total Contracted Earn Hours
            If StoreEmpConEarnHour(EmpId, vTotalConEH) = False Then Return False
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreTotalWeeklyConEH :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds contracted earned hours to the employee's contracted balance (third column of the leave
    ''' row), rounded to three decimals. With no row, one is created holding 0, 0 and the amount.
    ''' </summary>
    Private Function StoreEmpConEarnHour(ByVal vEmpId As Integer, ByVal vConEarnHour As Double) As Boolean
        Try
            ClearErrors()
            Dim dtEmpEarnLeave As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
            If dtEmpEarnLeave Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            If dtEmpEarnLeave.Rows.Count > 0 Then
                Dim vCEL As Double = Convert.ToDouble(dtEmpEarnLeave.Rows(0).Item(2).ToString)
                ' Example: 3.431 plus 0.569 writes 4.000.
                Dim vUpCEH As Double = Math.Round(vCEL + vConEarnHour, 3)
                'Update Employee contracted earned leave
                Dim rtE As Boolean = objFenrotoDataHalper.UpdateEmpConEL(vEmpId, vUpCEH)
                If rtE = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Else
                'Insert Employee contracted earned leave
                Dim rtE As Boolean = objFenrotoDataHalper.InsertConEarnHour(vEmpId, 0, 0, vConEarnHour)
                If rtE = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpConEarnHour :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Credits one day's share of the employee's weekly contracted earned hours to a date. It
    ''' writes the date row, the weekly ConEarnHours of the date's week (split at the year start)
    ''' and, for weeks after the previous year end, the employee's contracted balance. Employees
    ''' with no contracted hours on the date are left alone and True is returned. Callers in this
    ''' class pass mode "" or rely on ReCalc; the existing comment below explains how each treats a
    ''' rerun.
    ''' </summary>
    Public Function StoreContractedEarnHours(ByVal vEmpId As Integer, ByVal vProcessDate As DateTime, ByVal vBranchId As Integer, ByVal vReMode As String) As Boolean
        Try
            'Get employee Contracted Hours 
            Dim dtConH As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
            If dtConH Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Dim vConHour As Integer = 0
            If dtConH.Rows.Count > 0 Then
                vConHour = Convert.ToDouble(dtConH.Rows(0).Item(0).ToString)
            Else
                vConHour = 0
            End If
            ' With 0 contracted hours nothing is stored; branch-contract crediting is done by
            ' other methods.
            If vConHour > 0 Then
                'Get Day of the week from tblControl 
                Dim vDayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
                If vDayOfWeek = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
                'Find 7 Day period
                Dim WeekStartDate As New Date(1900, 1, 1, 0, 0, 0)
                Dim WeekEndDate As New Date(1900, 1, 1, 0, 0, 0)
                Dim vDayName As String = vProcessDate.ToString("dddd")
                If vDayName = vDayOfWeek Then
                    WeekStartDate = vProcessDate.Date
                    WeekEndDate = vProcessDate.Date.AddDays(6)
                Else
                    Dim vDayIndex As Integer = GetDayIndex(vDayOfWeek)
                    WeekStartDate = GetEndDateOfWeek(vDayIndex, vProcessDate.Date)
                    WeekEndDate = WeekStartDate.AddDays(6)
                End If
                ' Reloads the year start into the shared field each call, so a change in the
                ' stored setting takes effect on the next call.
                vYearSDate = objFenrotoDataHalper.GetYearStartDate
                If vYearSDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
                'Split the week that contains the start of the year
                Dim vPrevYearEnd As DateTime = vYearSDate.AddDays(-1).Date
                ' The week containing the day before the year start is found with the same rule as
                ' any other week and then cut in two. The first part runs to the last day of the
                ' old year, the second starts on the year start. Example: with weeks starting
                ' Monday and a year starting on a Friday, that week splits into Monday to Thursday
                ' and Friday to Sunday.
                Dim vSplitWeekStart As New Date(1900, 1, 1, 0, 0, 0)
                Dim vSplitWeekEnd As New Date(1900, 1, 1, 0, 0, 0)
                Dim vPrevDayName As String = vPrevYearEnd.ToString("dddd")
                If vPrevDayName = vDayOfWeek Then
                    vSplitWeekStart = vPrevYearEnd.Date
                    vSplitWeekEnd = vPrevYearEnd.Date.AddDays(6)
                Else
                    Dim vDayIndexP As Integer = GetDayIndex(vDayOfWeek)
                    vSplitWeekStart = GetEndDateOfWeek(vDayIndexP, vPrevYearEnd.Date)
                    vSplitWeekEnd = vSplitWeekStart.AddDays(6)
                End If
                Dim vFirstPartStart As DateTime = vSplitWeekStart.Date
                Dim vFirstPartEnd As DateTime = vPrevYearEnd.Date
                Dim vSecondPartStart As DateTime = vYearSDate.Date
                Dim vSecondPartEnd As DateTime = vSplitWeekEnd.Date
                ' The dates are compared as "yyyy-MM-dd" strings, which sort in date order. A date
                ' in either part gets that part's bounds, so its weekly figures are stored under
                ' the part's last day rather than the normal week end.
                If vProcessDate.ToString("yyyy-MM-dd") >= vFirstPartStart.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= vFirstPartEnd.ToString("yyyy-MM-dd") Then
                    WeekStartDate = CDate(vFirstPartStart.ToString("yyyy-MM-dd"))
                    WeekEndDate = CDate(vFirstPartEnd.ToString("yyyy-MM-dd"))
                End If
                If vProcessDate.ToString("yyyy-MM-dd") >= vSecondPartStart.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= vSecondPartEnd.ToString("yyyy-MM-dd") Then
                    WeekStartDate = CDate(vSecondPartStart.ToString("yyyy-MM-dd"))
                    WeekEndDate = CDate(vSecondPartEnd.ToString("yyyy-MM-dd"))
                End If
                Dim vELPersentage As Double = 0
                ' The last row's percentage wins, as in ReprocessEarnHoliday; it is only passed on
                ' to CalcEarnHour.
                Dim dtELS As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(vBranchId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                If dtELS Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
                For Each drE As DataRow In dtELS.Rows
                    vELPersentage = Convert.ToDouble(drE("EarnLeavePersentage"))
                Next
                ' Example: 37 hours gives 2220 minutes, a weekly 3.985 and a daily 0.569. The
                ' daily figure stays 7ths of the week even for a shortened split week.
                Dim vTotalHour As Integer = vConHour * 60
                Dim vEarnHour As Double = CalcEarnHour(vTotalHour, vELPersentage)
                Dim vDayEarn As Double = Math.Round(vEarnHour / 7, 3)
                Dim vStored As Boolean = False
                Dim dtEH As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                If dtEH Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                ' No row for the date: a new row is inserted with 1900-01-01 00:00:00 as its time
                ' value. A failed insert without a helper error leaves vStored False, so no total
                ' is touched.
                If dtEH.Rows.Count = 0 Then
                    'Store Contracted Earn Hour 
                    Dim vatt As New Date(1900, 1, 1, 0, 0, 0)
                    Dim rt As Boolean = objFenrotoDataHalper.InsertEmpConEH(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), 0, 0, CDate(vatt.ToString("yyyy-MM-dd HH:mm:ss")), vDayEarn)
                    If rt = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Else
                        vStored = True
                    End If
                Else
                    Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHEIdADate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vDayEarn)
                    If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    ' An existing row is overwritten with vDayEarn, and the totals are increased
                    ' only in ReCalc mode. In any other mode a rerun for the same date leaves the
                    ' totals unchanged. In ReCalc mode the old value was subtracted beforehand by
                    ' DeductEarnHours, which DeductTotalHoursEarnHour runs in that mode.
                    If vReMode = "ReCalc" Then vStored = True
                End If
                ' Totals change only when the date's value was newly stored, or rewritten in
                ' ReCalc.
                If vStored Then
                    'Store Total Weekly Contracted Earn Hours
                    Dim dtWeekly As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")))
                    If dtWeekly Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                    If dtWeekly.Rows.Count > 0 Then
                        ' Adds the day's amount to the stored weekly figure and rounds to three
                        ' decimals. Example: 2.276 plus 0.569 writes 2.845.
                        Dim wFigure As Double = vDayEarn
                        For Each drWTH As DataRow In dtWeekly.Rows
                            Dim VConEarnHour As Double = IIf(IsDBNull(drWTH("ConEarnHours")), 0, drWTH("ConEarnHours"))
                            wFigure = Math.Round(wFigure + VConEarnHour, 3)
                            Dim rtT As Boolean = objFenrotoDataHalper.UpdateEmpWeekConEarnTH(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")), wFigure)
                            If rtT = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                End If
                                Return False
                            End If
                        Next
                    Else
                        Dim rtT As Boolean = objFenrotoDataHalper.InsertEmpWeekConEH(vEmpId, CDate(WeekEndDate.ToString("yyyy-MM-dd")), 0, 0, vDayEarn)
                        If rtT = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                    End If
                    'Store Total Contracted Earn Hours for weeks of the current year
                    If WeekEndDate.ToString("yyyy-MM-dd") > vPrevYearEnd.ToString("yyyy-MM-dd") Then
                        Dim dtEmpEarnLeave As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
                        If dtEmpEarnLeave Is Nothing Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                            End If
                            Return False
                        End If
                        If dtEmpEarnLeave.Rows.Count > 0 Then
                            ' DBNull is read as 0, and a missing row is created holding 0, 0 and
                            ' the day's amount.
                            Dim vCEL As Double = IIf(IsDBNull(dtEmpEarnLeave.Rows(0).Item(2)), 0, dtEmpEarnLeave.Rows(0).Item(2))
                            Dim vUpCEH As Double = Math.Round(vCEL + vDayEarn, 3)
                            Dim rtE As Boolean = objFenrotoDataHalper.UpdateEmpConEL(vEmpId, vUpCEH)
                            If rtE = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                End If
                                Return False
                            End If
                        Else
                            Dim rtE As Boolean = objFenrotoDataHalper.InsertConEarnHour(vEmpId, 0, 0, vDayEarn)
                            If rtE = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                End If
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreContractedEarnHours :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Credits earned hours for a date with a leave record. For leave types 5, 7 and 9 the earned
    ''' hours come from the branch working hours, and contracted earned hours follow the employee
    ''' contract, the branch cap, or neither. Any other leave, and dates with no valid leave, go to
    ''' StoreContractedEarnHours with mode "" when Check47Week passes. Storing the leave-type
    ''' results is left to a clsShiftTotalHoursProcess instance for the same account.
    ''' </summary>
    Public Function StoreEarnHoursOnLeave(ByVal vEmpId As Integer, ByVal vProcessDate As DateTime, ByVal BranchId As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtLeave As DataTable = objFenrotoDataHalper.GetValidLeave(CDate(vProcessDate.ToString("yyyy-MM-dd")), vEmpId)
            If dtLeave Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtLeave.Rows.Count > 0 Then
                ' The leave type is read from the second column of the first valid leave row.
                Dim vLeaveType As Integer = Convert.ToInt32(dtLeave.Rows(0).Item(1).ToString)
                If vLeaveType = 5 Or vLeaveType = 7 Or vLeaveType = 9 Then
                    Dim dtELS As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(BranchId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                    If dtELS Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                    Dim vEarnPerce As Double = 0
                    Dim vWorkingHours As Double = 0
                    ' The last row's percentage and working hours win; with no rows both stay 0
                    ' and the earned hours computed below are 0.
                    For Each drE As DataRow In dtELS.Rows
                        vEarnPerce = Convert.ToDouble(drE("EarnLeavePersentage"))
                        vWorkingHours = Convert.ToDouble(drE("WorkingHours"))
                    Next
                    Dim vConMM As Integer = 0
                    Dim vbrConHour As Integer = 0
                    'Get employee Contracted Hours 
                    Dim dtConHour As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                    If dtConHour Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Dim vConHour As Integer = 0
                    If dtConHour.Rows.Count > 0 Then
                        vConHour = Convert.ToDouble(dtConHour.Rows(0).Item(0).ToString)
                    Else
                        vConHour = 0
                    End If
                    Dim vBRConMin As Integer = 0
                    ' The branch contract is read only when the employee has none. A 0 from the
                    ' helper with its error flag set ends the method with False.
                    If vConHour = 0 Then
                        vBRConMin = objFenrotoDataHalper.GetBranchContractHour(BranchId)
                        If vBRConMin = 0 Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                Return False
                            End If
                        End If
                    End If
                    ' Despite the names, vbrConHour and vConMM both hold minutes: branch hours
                    ' times 60 or employee hours times 60. At most one of them is non-zero.
                    If vConHour = 0 Then
                        vbrConHour = vBRConMin * 60
                    Else
                        vConMM = vConHour * 60
                    End If
                    'Get Day of the week from tblControl 
                    Dim vDayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
                    If vDayOfWeek = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                    'Find 7 Day period
                    Dim WeekStartDate As New Date(1900, 1, 1, 0, 0, 0)
                    Dim WeekEndDate As New Date(1900, 1, 1, 0, 0, 0)
                    Dim vDayName As String = vProcessDate.ToString("dddd")
                    If vDayName = vDayOfWeek Then
                        WeekStartDate = vProcessDate.Date
                        WeekEndDate = vProcessDate.Date.AddDays(6)
                    Else
                        Dim vDayIndex As Integer = GetDayIndex(vDayOfWeek)
                        WeekStartDate = GetEndDateOfWeek(vDayIndex, vProcessDate.Date)
                        WeekEndDate = WeekStartDate.AddDays(6)
                    End If
                    ' Year start and split-week rules are the same as in StoreContractedEarnHours,
                    ' so leave days in the split week are filed under the part's last day.
                    vYearSDate = objFenrotoDataHalper.GetYearStartDate
                    If vYearSDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    'Split the week that contains the start of the year
                    Dim vPrevYearEnd As DateTime = vYearSDate.AddDays(-1).Date
                    Dim vSplitWeekStart As New Date(1900, 1, 1, 0, 0, 0)
                    Dim vSplitWeekEnd As New Date(1900, 1, 1, 0, 0, 0)
                    Dim vPrevDayName As String = vPrevYearEnd.ToString("dddd")
                    If vPrevDayName = vDayOfWeek Then
                        vSplitWeekStart = vPrevYearEnd.Date
                        vSplitWeekEnd = vPrevYearEnd.Date.AddDays(6)
                    Else
                        Dim vDayIndexP As Integer = GetDayIndex(vDayOfWeek)
                        vSplitWeekStart = GetEndDateOfWeek(vDayIndexP, vPrevYearEnd.Date)
                        vSplitWeekEnd = vSplitWeekStart.AddDays(6)
                    End If
                    Dim vFirstPartStart As DateTime = vSplitWeekStart.Date
                    Dim vFirstPartEnd As DateTime = vPrevYearEnd.Date
                    Dim vSecondPartStart As DateTime = vYearSDate.Date
                    Dim vSecondPartEnd As DateTime = vSplitWeekEnd.Date
                    If vProcessDate.ToString("yyyy-MM-dd") >= vFirstPartStart.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= vFirstPartEnd.ToString("yyyy-MM-dd") Then
                        WeekStartDate = CDate(vFirstPartStart.ToString("yyyy-MM-dd"))
                        WeekEndDate = CDate(vFirstPartEnd.ToString("yyyy-MM-dd"))
                    End If
                    If vProcessDate.ToString("yyyy-MM-dd") >= vSecondPartStart.ToString("yyyy-MM-dd") And vProcessDate.ToString("yyyy-MM-dd") <= vSecondPartEnd.ToString("yyyy-MM-dd") Then
                        WeekStartDate = CDate(vSecondPartStart.ToString("yyyy-MM-dd"))
                        WeekEndDate = CDate(vSecondPartEnd.ToString("yyyy-MM-dd"))
                    End If
                    ' Example: 7.5 working hours is 450 minutes, and CalcEarnHour gives 450 times
                    ' 5.6 = 2520, 42 hours, 0.808 for the day. The Double times 60 is assigned to
                    ' an Integer, so fractional minutes round half to even.
                    Dim vWorkMin As Integer = vWorkingHours * 60
                    Dim vEarnHour As Double = CalcEarnHour(vWorkMin, vEarnPerce)
                    'Store Employee Earn Hours
                    Dim vatt As New Date(1900, 1, 1, 0, 0, 0)
                    Dim objShiftTH As New clsShiftTotalHoursProcess(vAccountId)
                    ' The earned hours are written before any contracted hours. A failure is
                    ' rethrown with the other object's ErrorLog, so ErrorLog then names this
                    ' method followed by that text.
                    Dim rt As Boolean = objShiftTH.StoreEmpEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vEarnHour, CDate(vatt.ToString("yyyy-MM-dd HH:mm:ss")), "", CDate(WeekEndDate.ToString("yyyy-MM-dd")))
                    If rt = False Then Throw New Exception(objShiftTH.ErrorLog)
                    ' Employee contract: the daily share is a seventh of the weekly figure, as in
                    ' StoreContractedEarnHours, stored only when Check47Week passes.
                    If vConHour > 0 Then
                        Dim vCEarnHour As Double = CalcEarnHour(vConMM, vEarnPerce)
                        Dim vDayEarn As Double = Math.Round(vCEarnHour / 7, 3)
                        Dim dtDOJ As New Date(1900, 1, 1)
                        Dim dtDOJE As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
                        If dtDOJE Is Nothing Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Else
                            dtDOJ = Convert.ToDateTime(dtDOJE.Rows(0).Item(0).ToString).Date
                        End If
                        ' Check47Week answering False without an error skips the contracted part;
                        ' the earned hours above stay stored.
                        If objFenrotoDataHalper.Check47Week(CDate(dtDOJ.ToString("yyyy-MM-dd")), vEmpId) Then
                            Dim rtC As Boolean = objShiftTH.StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vDayEarn, "", CDate(WeekEndDate.ToString("yyyy-MM-dd")), vConMM)
                            If rtC = False Then Throw New Exception(objShiftTH.ErrorLog)
                        Else
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    ElseIf vbrConHour > 0 Then
                        ' Branch contract: the contracted earned hours already stored for the
                        ' whole week are compared with the branch's weekly figure. Today's earned
                        ' hours then fill the gap up to that figure.
                        Dim vTotalConEH As Double = objFenrotoDataHalper.GetEmpTotalDailyConEH(vEmpId, CDate(WeekStartDate.ToString("yyyy-MM-dd")), CDate(WeekEndDate.ToString("yyyy-MM-dd")))
                        If vTotalConEH = 0 Then
                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        Dim vBrEarnHour As Double = CalcEarnHour(vbrConHour, vEarnPerce)
                        ' Cap already met: the date is written with 0. Example: branch 40 hours
                        ' gives a cap of 4.308; with 4.5 stored the date gets 0.
                        If vTotalConEH >= vBrEarnHour Then
                            Dim rtC As Boolean = objShiftTH.StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), 0, "", CDate(WeekEndDate.ToString("yyyy-MM-dd")), vConMM)
                            If rtC = False Then Throw New Exception(objShiftTH.ErrorLog)
                        ElseIf vTotalConEH + vEarnHour >= vBrEarnHour Then
                            Dim vRemainEH As Double = vBrEarnHour - vTotalConEH
                            Dim rtC As Boolean = objShiftTH.StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vRemainEH, "", CDate(WeekEndDate.ToString("yyyy-MM-dd")), vConMM)
                            If rtC = False Then Throw New Exception(objShiftTH.ErrorLog)
                        ElseIf vTotalConEH + vEarnHour < vBrEarnHour Then
                            Dim rtC As Boolean = objShiftTH.StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vEarnHour, "", CDate(WeekEndDate.ToString("yyyy-MM-dd")), vConMM)
                            If rtC = False Then Throw New Exception(objShiftTH.ErrorLog)
                        End If
                    Else
                        ' No employee or branch contract: the day's full earned hours are stored
                        ' as contracted earned hours.
                        Dim rtC As Boolean = objShiftTH.StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vEarnHour, "", CDate(WeekEndDate.ToString("yyyy-MM-dd")), vConMM)
                        If rtC = False Then Throw New Exception(objShiftTH.ErrorLog)
                    End If
                Else
                    ' Leave types other than 5, 7 and 9 give no leave earned hours; the date is
                    ' credited like a working day through StoreContractedEarnHours.
                    Dim dtDOJ As New Date(1900, 1, 1)
                    Dim dtDOJE As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
                    If dtDOJE Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Else
                        dtDOJ = Convert.ToDateTime(dtDOJE.Rows(0).Item(0).ToString).Date
                    End If
                    If objFenrotoDataHalper.Check47Week(CDate(dtDOJ.ToString("yyyy-MM-dd")), vEmpId) Then
                        If StoreContractedEarnHours(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), BranchId, "") = False Then Return False
                    Else
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            Else
                ' A False answer without a helper error, and a True answer, both lead to the same
                ' contracted-hours step below.
                Dim vValidEL As Boolean = objFenrotoDataHalper.FindValidEarnLeave(CDate(vProcessDate.ToString("yyyy-MM-dd")), vEmpId)
                If vValidEL = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Dim dtDOJ As New Date(1900, 1, 1)
                    Dim dtDOJE As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
                    If dtDOJE Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Else
                        dtDOJ = Convert.ToDateTime(dtDOJE.Rows(0).Item(0).ToString).Date
                    End If
                    If objFenrotoDataHalper.Check47Week(CDate(dtDOJ.ToString("yyyy-MM-dd")), vEmpId) Then
                        If StoreContractedEarnHours(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), BranchId, "") = False Then Return False
                    Else
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                Else
                    Dim dtDOJ As New Date(1900, 1, 1)
                    Dim dtDOJE As DataTable = objFenrotoDataHalper.GetEmpDOJ(vEmpId)
                    If dtDOJE Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Else
                        dtDOJ = Convert.ToDateTime(dtDOJE.Rows(0).Item(0).ToString).Date
                    End If
                    If objFenrotoDataHalper.Check47Week(CDate(dtDOJ.ToString("yyyy-MM-dd")), vEmpId) Then
                        If StoreContractedEarnHours(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), BranchId, "") = False Then Return False
                    Else
                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEarnHoursOnLeave :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest date on or before ProcDate whose weekday number equals vDayIndex, which
    ''' is the first day of ProcDate's week. Example: index 1 (Monday) and a Sunday (0): 0 is less
    ''' than 1, so 7 is added, and 7 - 1 = 6 days back reaches the Monday before. When ProcDate
    ''' already has that weekday the difference is 0 and ProcDate comes back.
    ''' </summary>
    Private Function GetEndDateOfWeek(ByVal vDayIndex As Integer, ByVal ProcDate As DateTime) As DateTime
        Dim DayIndexPDate As Integer = ProcDate.DayOfWeek
        If DayIndexPDate < vDayIndex Then
            DayIndexPDate = DayIndexPDate + 7
        End If
        Dim vHrDiff As Integer = DayIndexPDate - vDayIndex
        'get start date of the week
        Dim vWeekEndDate As DateTime = ProcDate.AddDays(-vHrDiff)
        Return vWeekEndDate
    End Function

    ''' <summary>
    ''' Reprocesses one date of a manually edited shift week and walks forward a day at a time
    ''' through WEndDate. The date's earned hours are reversed and recomputed from its shift
    ''' minutes. Without an employee contract, contracted earned hours are credited until the week's
    ''' minutes reach the branch contract, and the rest of the week is cleared. With an employee
    ''' contract only the date's earned hours are redone and the walk stops.
    ''' </summary>
    Public Function ReporcessManualShiftAttDate(ByVal vEmpId As Integer, ByVal vWProcDate As DateTime, ByVal vMode As String,
                                                ByVal vLastOutTime As DateTime, ByVal WStartDAte As Date, ByVal WEndDate As Date, ByVal BranchId As Integer) As Boolean
        Try
            ClearErrors()
            'Deduct Earn Hours and Update ContractedEarn Hours and Shift Hours Detect
            Dim rt As Boolean = DeductEarnHours(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
            ' DeductEarnHours is given mode "", so the date's contracted earned hours are reversed
            ' only when the employee has no contract for the date. Its failure text is rethrown,
            ' so ErrorLog ends up as this method's name followed by DeductEarnHours's message.
            If rt = False Then Throw New Exception(vErrorLog)

            Dim dtELS As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(BranchId, CDate(vWProcDate.ToString("yyyy-MM-dd")))
            If dtELS Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vEarnPerce As Double = 0
            ' The last row's percentage wins; it is only passed on to CalcEarnHour.
            For Each drE As DataRow In dtELS.Rows
                vEarnPerce = Convert.ToDouble(drE("EarnLeavePersentage"))
            Next
            Dim vConMM As Integer = 0
            Dim vbrConHour As Integer = 0
            'Get employee Contracted Hours 
            Dim dtConHour As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")))
            If dtConHour Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim vConHour As Integer = 0
            If dtConHour.Rows.Count > 0 Then
                ' Rounded to an Integer with halves to even, as in DeductEarnHours.
                vConHour = Convert.ToDouble(dtConHour.Rows(0).Item(0).ToString)
            Else
                vConHour = 0
            End If

            'Check Employee contractes hours solely depends on the branch or not
            Dim vBRConMin As Integer = 0
            If vConHour = 0 Then
                vBRConMin = objFenrotoDataHalper.GetBranchContractHour(BranchId)
                If vBRConMin = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        Return False
                    End If
                End If
            End If

            If vConHour = 0 Then
                ' Branch hours are turned into minutes so they can be compared with the shift
                ' minutes summed below. Example: 37 branch hours becomes 2220.
                vbrConHour = vBRConMin * 60
            Else
                vConMM = vConHour * 60
            End If

            Dim vTotalMin As Integer = 0
            ' Minutes already worked in the week before this date. On the week's first day the
            ' range would be empty, so the query is skipped and the total stays 0.
            If Not WStartDAte.Date = vWProcDate.Date Then
                'Get total Earn Hours for the week start date to proc date
                Dim dtTH As DataTable = GetShiftTotalHoursManual(CDate(WStartDAte.ToString("yyyy-MM-dd")), CDate(vWProcDate.AddDays(-1).ToString("yyyy-MM-dd")), vEmpId)
                ' A Nothing result ends the method with False; the error fields hold what
                ' GetShiftTotalHoursManual copied from the helper.
                If dtTH Is Nothing Then
                    Return False
                End If
                For Each dr As DataRow In dtTH.Rows
                    Dim vwActualHours As Integer = Convert.ToInt32(dr("ActulaHours"))
                    Dim vwEarlyDeHours As Integer = Convert.ToInt32(dr("EarlyDeHours"))
                    Dim vwLateDeHours As Integer = Convert.ToInt32(dr("LateDeHours"))
                    Dim vwDeductedHour As Integer = Convert.ToInt32(dr("DeductedHour"))
                    Dim vwBreakHour As Integer = Convert.ToInt32(dr("BreakHour"))
                    Dim vwIsDefault As Integer = Convert.ToInt32(dr("IsDefault"))

                    ' Same counting rule as DeductTotalHoursEarnHour: IsDefault 0 counts
                    ' DeductedHour, otherwise ActulaHours.
                    If vwIsDefault = 0 Then
                        vTotalMin = vTotalMin + vwDeductedHour
                    Else
                        vTotalMin = vTotalMin + vwActualHours
                    End If
                Next
            End If
            'Get Total Min for process date
            Dim dt As DataTable = GetShiftTotalHoursManual(CDate(vWProcDate.ToString("yyyy-MM-dd")), CDate(vWProcDate.ToString("yyyy-MM-dd")), vEmpId)
            ' Minutes for the date alone, counted with the same IsDefault rule; they give the
            ' date's earned hours and its share of the branch contract.
            If dt Is Nothing Then
                Return False
            End If
            Dim vTotalMinP As Integer = 0
            For Each dr As DataRow In dt.Rows
                Dim vActualHours As Integer = Convert.ToInt32(dr("ActulaHours"))
                Dim vEarlyDeHours As Integer = Convert.ToInt32(dr("EarlyDeHours"))
                Dim vLateDeHours As Integer = Convert.ToInt32(dr("LateDeHours"))
                Dim vDeductedHour As Integer = Convert.ToInt32(dr("DeductedHour"))
                Dim vBreakHour As Integer = Convert.ToInt32(dr("BreakHour"))
                Dim vIsDefault As Integer = Convert.ToInt32(dr("IsDefault"))

                If vIsDefault = 0 Then
                    vTotalMinP = vTotalMinP + vDeductedHour
                Else
                    vTotalMinP = vTotalMinP + vActualHours
                End If
            Next
            ' Example: 600 minutes gives 3360, 56 hours, then 1.077 earned hours for the date.
            Dim vEarnHour As Double = CalcEarnHour(vTotalMinP, vEarnPerce)

            'Store Employee Earn Hours
            Dim vtt As New Date(1900, 1, 1, 0, 0, 0)
            ' The time value passed is 1900-01-01 00:00:00, not vLastOutTime. With vMode
            ' "Reprocess" the date is overwritten, which is consistent because DeductEarnHours
            ' above zeroed it and took its old value off the totals.
            Dim rte As Boolean = StoreEmpEHDateWiseManual(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vEarnHour, CDate(vtt.ToString("yyyy-MM-dd HH:mm:ss")), vMode, CDate(WEndDate.ToString("yyyy-MM-dd")))
            If rte = False Then
                Return False
            End If
            ' Only employees without their own contract reach the branch rules and the day-by-day
            ' walk. With a contract the method ends at the final Return after one date.
            If vConHour = 0 Then
                ' Earlier days already cover the branch minutes: every day from this date to the
                ' week end has its contracted earned hours reversed, and the walk ends here.
                If vTotalMin >= vbrConHour Then
                    'Delete Contracted hours daily
                    Dim vDelDate As DateTime = vWProcDate.Date
                    Do Until vDelDate.Date.Equals(WEndDate.AddDays(1).Date)
                        rt = DeductConEarnHours(vEmpId, CDate(vDelDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                        If rt = False Then Throw New Exception(vErrorLog)
                        vDelDate = vDelDate.AddDays(1).Date
                    Loop
                    Return True
                ElseIf vTotalMin + vTotalMinP >= vbrConHour Then

                    ' Always above 0 on this branch, since the previous test already caught
                    ' vTotalMin at or above the branch figure.
                    Dim vOLessC As Integer = vbrConHour - vTotalMin
                    If vOLessC > 0 Then
                        Dim vCEHour As Double = CalcEarnHour(vOLessC, vEarnPerce)
                        ' vConMM is 0 on every path that reaches this call, because it is set only
                        ' when the employee has a contract. StoreEmpConEHDateWiseManual therefore
                        ' adds to or overwrites the stored value without the equality test.
                        Dim rteC As Boolean = StoreEmpConEHDateWiseManual(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vCEHour, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vConMM)
                        If rteC = False Then
                            Return False
                        End If
                        'Delete Contracted hours daily
                        Dim vDelDate As DateTime = vWProcDate.AddDays(1).Date
                        Do Until vDelDate.Date.Equals(WEndDate.AddDays(1).Date)
                            rt = DeductConEarnHours(vEmpId, CDate(vDelDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                            If rt = False Then Throw New Exception(vErrorLog)
                            vDelDate = vDelDate.AddDays(1).Date
                        Loop
                    End If
                    Return True
                ElseIf vTotalMin + vTotalMinP < vbrConHour Then
                    ' Still below the branch figure: all of today's minutes count towards
                    ' contracted earned hours.
                    Dim vCEHour As Double = CalcEarnHour(vTotalMinP, vEarnPerce)
                    Dim rteC As Boolean = StoreEmpConEHDateWiseManual(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vCEHour, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vConMM)
                    If rteC = False Then
                        Return False
                    End If
                End If

                ' Moves to the next day only on the below-the-figure path. The walk ends after
                ' WEndDate, adding one call-stack frame per remaining day.
                vWProcDate = vWProcDate.AddDays(1).Date
                If vWProcDate.Date > WEndDate.Date Then
                    Return True
                Else
                    'Get Shift Total Hours for processdate
                    ReporcessManualShiftAttDate(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vMode, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")), CDate(WStartDAte.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), BranchId)
                    ' The recursive call records its own failures in ErrorLog; this call answers
                    ' True either way.
                    Return True
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ReporcessManualShiftAttDate :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same walk as ReporcessManualShiftAttDate for variable-hour attendance. Minutes are the plain
    ''' sum of ActulaHours from GetManualVariTotalHours, with no IsDefault rule.
    ''' </summary>
    Public Function ReporcessManualVariAttDate(ByVal vEmpId As Integer, ByVal vWProcDate As DateTime, ByVal vMode As String,
                                               ByVal vLastOutTime As DateTime, ByVal WStartDAte As Date, ByVal WEndDate As Date, ByVal BranchId As Integer) As Boolean
        Try
            ClearErrors()
            'Deduct Earn Hours and Update ContractedEarn Hours and Shift Hours Detect
            Dim rt As Boolean = DeductEarnHours(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
            ' As in the shift version, DeductEarnHours gets mode "", so contracted earned hours
            ' are reversed only for employees without a contract on the date.
            If rt = False Then Throw New Exception(vErrorLog)

            Dim dtELS As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(BranchId, CDate(vWProcDate.ToString("yyyy-MM-dd")))
            If dtELS Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vEarnPerce As Double = 0
            For Each drE As DataRow In dtELS.Rows
                vEarnPerce = Convert.ToDouble(drE("EarnLeavePersentage"))
            Next

            Dim vConMM As Integer = 0
            Dim vbrConHour As Integer = 0
            'Get employee Contracted Hours 
            Dim dtConHour As DataTable = objFenrotoDataHalper.GetConHourByEmpIdPDate(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")))
            If dtConHour Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim vConHour As Integer = 0
            If dtConHour.Rows.Count > 0 Then
                vConHour = Convert.ToDouble(dtConHour.Rows(0).Item(0).ToString)
            Else
                vConHour = 0
            End If

            'Check Employee contractes hours solely depends on the branch or not
            Dim vBRConMin As Integer = 0
            If vConHour = 0 Then
                vBRConMin = objFenrotoDataHalper.GetBranchContractHour(BranchId)
                If vBRConMin = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        Return False
                    End If
                End If
            End If

            If vConHour = 0 Then
                ' Branch hours become minutes for the comparison with the summed ActulaHours.
                vbrConHour = vBRConMin * 60
            Else
                vConMM = vConHour * 60
            End If

            Dim vTotalMin As Integer = 0
            ' On the week's first day there are no earlier days, so the week-to-date total stays
            ' 0.
            If Not WStartDAte.Date = vWProcDate.Date Then

                'Get total Earn Hours for the week start date to proc date
                Dim dtTH As DataTable = GetManualVariTotalHours(CDate(WStartDAte.ToString("yyyy-MM-dd")), CDate(vWProcDate.AddDays(-1).ToString("yyyy-MM-dd")), vEmpId)
                If dtTH Is Nothing Then
                    Return False
                End If
                For Each dr As DataRow In dtTH.Rows
                    Dim vActualHours As Integer = Convert.ToInt32(dr("ActulaHours"))
                    Dim vBreakHour As Integer = Convert.ToInt32(dr("BreakHour"))
                    vTotalMin = vTotalMin + vActualHours
                Next
            End If
            'Get Total Min for process date
            Dim dt As DataTable = GetManualVariTotalHours(CDate(vWProcDate.ToString("yyyy-MM-dd")), CDate(vWProcDate.ToString("yyyy-MM-dd")), vEmpId)
            If dt Is Nothing Then
                Return False
            End If
            Dim vTotalMinP As Integer = 0
            For Each dr As DataRow In dt.Rows
                Dim vActualHours As Integer = Convert.ToInt32(dr("ActulaHours"))
                Dim vBreakHour As Integer = Convert.ToInt32(dr("BreakHour"))
                vTotalMinP = vTotalMinP + vActualHours
            Next
            ' Earned hours for the date from its minutes alone, stored before any contracted hours
            ' are considered.
            Dim vEarnHour As Double = CalcEarnHour(vTotalMinP, vEarnPerce)

            'Store Employee Earn Hours
            Dim vtt As New Date(1900, 1, 1, 0, 0, 0)
            Dim rte As Boolean = StoreEmpEHDateWiseManual(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vEarnHour, CDate(vtt.ToString("yyyy-MM-dd HH:mm:ss")), vMode, CDate(WEndDate.ToString("yyyy-MM-dd")))
            If rte = False Then
                Return False
            End If
            ' Branch rules and the forward walk apply only when the employee has no contract.
            ' vConMM passed below is therefore 0.
            If vConHour = 0 Then
                If vTotalMin >= vbrConHour Then
                    'Delete Contracted hours daily
                    Dim vDelDate As DateTime = vWProcDate.Date
                    Do Until vDelDate.Date.Equals(WEndDate.AddDays(1).Date)
                        rt = DeductConEarnHours(vEmpId, CDate(vDelDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                        If rt = False Then Throw New Exception(vErrorLog)
                        vDelDate = vDelDate.AddDays(1).Date
                    Loop
                    Return True
                ElseIf vTotalMin + vTotalMinP >= vbrConHour Then

                    ' Always above 0 here, since the branch above already handled vTotalMin at or
                    ' above the branch figure.
                    Dim vOLessC As Integer = vbrConHour - vTotalMin
                    If vOLessC > 0 Then
                        Dim vCEHour As Double = CalcEarnHour(vOLessC, vEarnPerce)
                        Dim rteC As Boolean = StoreEmpConEHDateWiseManual(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vCEHour, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vConMM)
                        If rteC = False Then
                            Return False
                        End If
                        'Delete Contracted hours daily
                        Dim vDelDate As DateTime = vWProcDate.AddDays(1).Date
                        Do Until vDelDate.Date.Equals(WEndDate.AddDays(1).Date)
                            rt = DeductConEarnHours(vEmpId, CDate(vDelDate.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), "")
                            If rt = False Then Throw New Exception(vErrorLog)
                            vDelDate = vDelDate.AddDays(1).Date
                        Loop
                    End If
                    Return True
                ElseIf vTotalMin + vTotalMinP < vbrConHour Then
                    Dim vCEHour As Double = CalcEarnHour(vTotalMinP, vEarnPerce)
                    Dim rteC As Boolean = StoreEmpConEHDateWiseManual(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vCEHour, vMode, CDate(WEndDate.ToString("yyyy-MM-dd")), vConMM)
                    If rteC = False Then
                        Return False
                    End If
                End If
                ' Only the below-the-figure path steps to the next day; the other two branches
                ' cleared the rest of the week and returned.
                vWProcDate = vWProcDate.AddDays(1).Date
                If vWProcDate.Date > WEndDate.Date Then
                    Return True
                Else
                    'Get Shift Total Hours for processdate
                    ReporcessManualVariAttDate(vEmpId, CDate(vWProcDate.ToString("yyyy-MM-dd")), vMode, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")), CDate(WStartDAte.ToString("yyyy-MM-dd")), CDate(WEndDate.ToString("yyyy-MM-dd")), BranchId)
                    Return True
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ReporcessManualVariAttDate :" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Thin wrapper over the helper. Nothing is returned on failure after the helper's error, if
    ''' flagged, is copied; the catch text uses the helper method's name.
    ''' </summary>
    Private Function GetManualVariTotalHours(ByVal StartDate As Date, ByVal EndDate As Date, ByVal EmpId As Integer) As DataTable
        Try
            ClearErrors()
            Dim dt As DataTable = objFenrotoDataHalper.GetVariTotalHours(CDate(StartDate.ToString("yyyy-MM-dd")), CDate(EndDate.ToString("yyyy-MM-dd")), EmpId)
            If dt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            End If
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetVariTotalHours :" & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes contracted earned hours for a date that already has an earn-hour row; a date with no
    ''' row gets nothing. Outside "Reprocess" mode, with vConMin 0, the amount is added to the
    ''' stored value. With vConMin above 0 the amount replaces it, and the totals are skipped when
    ''' the stored value already equals the amount. In "Reprocess" mode the value is overwritten
    ''' (only when vConMin is 0), and the totals always get the amount.
    ''' </summary>
    Public Function StoreEmpConEHDateWiseManual(ByVal EmpId As Int32, ByVal vProcessDate As DateTime, ByVal vTotalConEH As Double, ByVal vMode As String, ByVal vEndDate As DateTime, ByVal vConMin As Integer) As Boolean
        Dim vReturn As Boolean = False
        Try
            ClearErrors()
            Dim dteh As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
            If dteh Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If vMode <> "Reprocess" Then
                ' Starts as the new amount; with vConMin 0 it becomes stored plus new. Example:
                ' stored 0.3 and new 0.5 writes 0.8, and the week and balance then grow by 0.5.
                Dim vCurrentEH = vTotalConEH
                If dteh.Rows.Count > 0 Then
                    For Each dr As DataRow In dteh.Rows
                        Dim vuEEH As Double = IIf(IsDBNull(dr("EmpConEH")), 0, dr("EmpConEH"))
                        ' vReturn records whether the stored value already equals the amount. With
                        ' more than one row the last row decides.
                        If vConMin > 0 Then
                            If vuEEH = vTotalConEH Then
                                vReturn = True
                            Else
                                vReturn = False
                            End If
                        Else
                            vCurrentEH = vTotalConEH + vuEEH
                        End If
                        Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vCurrentEH)
                        If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Next

                    ' vReturn stays False whenever vConMin is 0, so in that case the totals always
                    ' grow by the amount passed in.
                    If vReturn = False Then
                        If StoreTotalWeeklyConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then
                            Return False
                        End If
                    End If

                End If
            Else
                ' A date with no earn-hour row is left alone in this mode too. With vConMin above
                ' 0 the row is not rewritten, yet the totals still grow by the amount.
                If dteh.Rows.Count > 0 Then
                    If vConMin = 0 Then
                        Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalConEH)
                        If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                    If StoreTotalWeeklyConEH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalConEH) = False Then
                        Return False
                    End If

                End If

            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpConEHDateWiseManual :" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Thin wrapper over GetShTotalHours. Nothing is returned on failure, with the helper's error
    ''' copied when flagged.
    ''' </summary>
    Private Function GetShiftTotalHoursManual(ByVal StartDate As Date, ByVal EndDate As Date, ByVal EmpId As Integer) As DataTable
        Try
            ClearErrors()
            Dim dt As DataTable = objFenrotoDataHalper.GetShTotalHours(CDate(StartDate.ToString("yyyy-MM-dd")), CDate(EndDate.ToString("yyyy-MM-dd")), EmpId)
            If dt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return Nothing
            End If
            Return dt
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "GetShiftTotalHoursManual :" & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stores earned hours for a date and adds the amount to the week ending vEndDate and to the
    ''' employee's earned balance. Outside "Reprocess" mode the amount is inserted, or added to the
    ''' stored EarnedHour with vLastOutTime as the time value. In "Reprocess" mode the date is
    ''' overwritten and the time value is 1900-01-01, which assumes a Deduct step already zeroed it.
    ''' </summary>
    Public Function StoreEmpEHDateWiseManual(ByVal EmpId As Int32, ByVal vProcessDate As DateTime, ByVal vTotalEH As Double, ByVal vLastOutTime As DateTime, ByVal vMode As String, ByVal vEndDate As DateTime) As Boolean
        Try
            ClearErrors()
            Dim dteh As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
            If dteh Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If vMode <> "Reprocess" Then
                If dteh.Rows.Count = 0 Then
                    Dim rt As Boolean = objFenrotoDataHalper.InsertEarnHourEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalEH, 0, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")))
                    If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                Else
                    Dim vCurrentEH = vTotalEH
                    For Each dr As DataRow In dteh.Rows
                        Dim vuEH As Double = Convert.ToDouble(dr("EarnedHour"))
                        vCurrentEH = vTotalEH + vuEH
                        Dim rt As Boolean = objFenrotoDataHalper.UpdateEarnHourEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vCurrentEH, 0, CDate(vLastOutTime.ToString("yyyy-MM-dd HH:mm:ss")))
                        If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Next
                End If
            Else
                ' An existing row is overwritten rather than added to. The callers in this class
                ' run DeductEarnHours on the same date first, which zeroed it and took its old
                ' value off the totals.
                If dteh.Rows.Count = 0 Then
                    Dim vatt As New Date(1900, 1, 1, 0, 0, 0)
                    Dim rt As Boolean = objFenrotoDataHalper.InsertEarnHourEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalEH, 0, CDate(vatt.ToString("yyyy-MM-dd HH:mm:ss")))
                    If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                Else
                    Dim rt As Boolean = objFenrotoDataHalper.UpdateEHByEIdADate(EmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vTotalEH)
                    If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' The totals always grow by the new amount, on both the insert and the update paths.
            If StoreTotalWeeklyEarnHoursManual(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalEH) = False Then Return False
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpEHDateWiseManual :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds earned hours to TotalEarnHours of the weekly row ending vEndDate, inserting a row with
    ''' the amount when none exists. It then adds the same amount to the employee's earned balance.
    ''' A DBNull weekly value counts as 0.
    ''' </summary>
    Private Function StoreTotalWeeklyEarnHoursManual(ByVal EmpId As Integer, ByVal vEndDate As DateTime, ByVal vTotalEarnHours As Double) As Boolean
        Try
            ClearErrors()
            Dim dtWeekly As DataTable = objFenrotoDataHalper.CheckEmpWeekTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")))
            If dtWeekly Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            If dtWeekly.Rows.Count = 0 Then
                Dim rtT As Boolean = objFenrotoDataHalper.InsertEmpWeekEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), vTotalEarnHours)
                If rtT = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Else
                Dim wFigure As Double = vTotalEarnHours
                For Each drWTH As DataRow In dtWeekly.Rows
                    Dim WEarnHour As Double = IIf(IsDBNull(drWTH("TotalEarnHours")), 0, drWTH("TotalEarnHours"))
                    wFigure = wFigure + WEarnHour
                    Dim rtT As Boolean = objFenrotoDataHalper.UpdateEmpWeekEarnTH(EmpId, CDate(vEndDate.ToString("yyyy-MM-dd")), wFigure)
                    If rtT = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If
                Next
            End If
            'Update Total Earn hours available for employee

            If StoreEmpEarnHourManual(EmpId, vTotalEarnHours) = False Then Return False
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreTotalWeeklyEarnHoursManual :" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds earned hours to the employee's earned balance (second column of the leave row), rounded
    ''' to three decimals. With no row, one is created through StoreEmployeeEarnLeave holding the
    ''' amount and 0.
    ''' </summary>
    Private Function StoreEmpEarnHourManual(ByVal vEmpId As Integer, ByVal vEarnHour As Double) As Boolean
        Try
            ClearErrors()
            Dim dtEmpEarnLeave As DataTable = objFenrotoDataHalper.GetEmployeeAvailableLeave(vEmpId)
            If dtEmpEarnLeave Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            If dtEmpEarnLeave.Rows.Count = 0 Then
                Dim rtE As Boolean = objFenrotoDataHalper.StoreEmployeeEarnLeave(vEmpId, vEarnHour, 0)
                If rtE = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            Else
                Dim vEEH As Double = Convert.ToDouble(dtEmpEarnLeave.Rows(0).Item(1).ToString)
                ' Example: 11.538 plus 1.077 writes 12.615.
                Dim vUpEH As Double = Math.Round(vEEH + vEarnHour, 3)
                Dim rtE As Boolean = objFenrotoDataHalper.UpdateEmployeeEarnLeave(vEmpId, vUpEH)
                If rtE = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "StoreEmpEarnHourManual :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Variant of ReprocessEarnHoliday for a given date of joining. It does not subtract or zero
    ''' the week's existing values first. It writes only dates on or before the fixed cutoff held in
    ''' vCDate, and tests eligibility with Check47WeekWithDateDOJ against vDOJ. Like the original,
    ''' it recurses week by week until a week starts after today, even though dates after the cutoff
    ''' are never written.
    ''' </summary>
    Public Function ReprocessEarnHolidayWithDOJ(ByVal vEmpId As Integer, ByVal vConId As Integer, ByVal vStartDate As Date, ByVal vBranchId As Integer, ByVal vDOJ As Date) As Boolean
        Try
            ClearErrors()
            Dim dtEarnLeaveSys As DataTable = objFenrotoDataHalper.GetEarnLeaveSysByBrId(vBranchId, CDate(vStartDate.ToString("yyyy-MM-dd")))
            If dtEarnLeaveSys Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vELPersentage As Double = 0
            For Each drEL As DataRow In dtEarnLeaveSys.Rows
                vELPersentage = Convert.ToDouble(drEL("EarnLeavePersentage"))
            Next
            Dim vProcDateStart As DateTime = vStartDate.Date
            Dim vProcessDate As DateTime = CDate(vProcDateStart.ToString("yyyy-MM-dd"))


            Dim vTotalWeekStart As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vTotalWeekEnd As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vDayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
            If vDayOfWeek = String.Empty Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                End If
                Return False
            End If
            Dim vWeekStartDate As New DateTime(1900, 1, 1, 0, 0, 0)
            Dim vDayNameVE As String = vProcessDate.ToString("dddd")
            If vDayNameVE = vDayOfWeek Then
                vWeekStartDate = vProcessDate.Date
                vTotalWeekStart = vProcDateStart.Date
                vTotalWeekEnd = vProcDateStart.Date.AddDays(6)
            Else
                Dim vDayIndex As Integer = GetDayIndex(vDayOfWeek)
                vWeekStartDate = GetEndDateOfWeek(vDayIndex, vProcessDate.Date)
                vTotalWeekStart = vWeekStartDate.Date
                vTotalWeekEnd = vTotalWeekStart.AddDays(6)
            End If
            'Don't do future dates
            If vStartDate.Date > Now.Date Then
                Return True
            End If

            'Get Contracted hours for the given employee
            Dim vConHours As Double = objFenrotoDataHalper.GetConHoursById(vConId)
            ' Held as Double here, so fractional contract hours survive the conversion to minutes.
            If vConHours = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            'Get Branch Contract hour when employee contract hour are not configured
            Dim vBrContractHour As Integer = 0
            If vConHours = 0 Then
                vBrContractHour = objFenrotoDataHalper.GetBranchContractHour(vBranchId)
                If vBrContractHour = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            If vConHours > 0 Then
                ' Example: 37.5 hours gives exactly 2250 minutes. Passing vConHours to
                ' StoreEmpConEHDateWise's Integer parameter rounds it again, but only whether it
                ' is above 0 matters there.
                Dim vTotalHour As Integer = vConHours * 60
                Dim vEarnHour As Double = CalcEarnHour(vTotalHour, vELPersentage)
                Dim vDayEarn As Double = Math.Round(vEarnHour / 7, 3)
                Do Until vProcessDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                    ' Only dates up to vCDate are written. Later dates in the loop are stepped
                    ' over while the walk still moves to the week end.
                    Dim vCDate As New Date(2015, 3, 15)
                    'Store Contracted Earn Hours
                    If vProcessDate.Date <= vCDate.Date Then
                        ' A False answer without a helper error skips the date; unlike
                        ' ReprocessEarnHoliday, no earlier zeroing gave it a known value.
                        Dim vWeekE As Boolean = objFenrotoDataHalper.Check47WeekWithDateDOJ(CDate(vProcessDate.ToString("yyyy-MM-dd")), CDate(vDOJ.ToString("yyyy-MM-dd")), vEmpId)
                        If vWeekE = True Then
                            Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vDayEarn, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                            If rtCE = False Then
                                Return False
                            End If
                        Else
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If

                        End If
                    End If
                    vProcessDate = vProcessDate.AddDays(1)
                Loop
            Else
                ' Branch path: same cap logic as in ReprocessEarnHoliday, with the cutoff test in
                ' place of the not-after-today test.
                If vBrContractHour > 0 Then
                    Dim vTotalHour As Integer = vBrContractHour * 60
                    Dim vEarnHour As Double = CalcEarnHour(vTotalHour, vELPersentage)
                    Dim vDOOBr As Integer = objFenrotoDataHalper.GetBranchDOO(vBranchId)
                    If vDOOBr = 0 Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    Dim vDayEarn As Double = Math.Round(vEarnHour / vDOOBr, 3)
                    ' Inclusive day count from the start date to the week end, used to scale the
                    ' daily amount into the cap for a part week.
                    Dim vDayDiff As Integer = vTotalWeekEnd.Date.Subtract(vProcDateStart.Date).Days + 1
                    Dim vTotalWeekly As Double = Math.Round(vDayEarn * vDayDiff, 3)
                    Do Until vProcessDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                        'Store Contracted Earn Hours
                        Dim vCDate As New Date(2015, 3, 15)
                        If vProcessDate.Date <= vCDate.Date Then
                            Dim vTCEarnHour As Double = 0
                            If vStartDate.Date <> vProcessDate.Date Then
                                ' Because the week's values were not zeroed first, this sum
                                ' includes whatever was stored before the call.
                                vTCEarnHour = objFenrotoDataHalper.GetEmpTotalDailyConEH(vEmpId, CDate(vStartDate.ToString("yyyy-MM-dd")), CDate(vProcessDate.AddDays(-1).ToString("yyyy-MM-dd")))
                                If vTCEarnHour = 0 Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If
                            End If
                            Dim dtCE As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                            If dtCE Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            Dim vExConEH As Double = 0
                            If dtCE.Rows.Count > 0 Then
                                Dim TvATdate As New Date(1900, 1, 1)
                                For Each drCE As DataRow In dtCE.Rows
                                    If TvATdate.Date <> Convert.ToDateTime(drCE("AttDate")).Date Then
                                        Dim vEH As Double = IIf(IsDBNull(drCE("EarnedHour")), 0, drCE("EarnedHour"))
                                        vExConEH = vExConEH + vEH
                                        TvATdate = Convert.ToDateTime(drCE("AttDate")).Date
                                    End If
                                Next
                            End If
                            ' Cap already reached: this date and the rest of the week are set to
                            ' 0, overwriting any earlier values.
                            If vTCEarnHour >= vTotalWeekly Then
                                'Delete new contracted earn hours
                                Dim vProcessDate1 As DateTime = vProcessDate.Date
                                Do Until vProcessDate1.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                                    Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcessDate1.ToString("yyyy-MM-dd")), 0)
                                    If rt = False Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                    vProcessDate1 = vProcessDate1.AddDays(1)
                                Loop

                            ElseIf vTCEarnHour + vExConEH >= vTotalWeekly Then
                                ' Remainder up to the cap, rounded to three decimals; with
                                ' vConHours 0 it is written only into an existing row.
                                Dim vConHour As Double = Math.Round(vTotalWeekly - vTCEarnHour, 3)
                                If vConHour > 0 Then
                                    Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vConHour, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                                    If rtCE = False Then
                                        Return False
                                    End If
                                    Dim vProcessDate1 As DateTime = vProcessDate.Date.AddDays(1)
                                    Do Until vProcessDate1.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                                        Dim rt As Boolean = objFenrotoDataHalper.UpdateConEHByEIDADate(vEmpId, CDate(vProcessDate1.ToString("yyyy-MM-dd")), 0)
                                        If rt = False Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        vProcessDate1 = vProcessDate1.AddDays(1)
                                    Loop
                                End If

                            ElseIf vTCEarnHour + vExConEH < vTotalWeekly Then
                                Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vExConEH, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                                If rtCE = False Then
                                    Return False
                                End If
                            End If
                        End If
                        vProcessDate = vProcessDate.AddDays(1)
                    Loop
                Else
                    ' No employee or branch contract: each date up to the cutoff gets its own
                    ' earned hours as contracted earned hours.
                    Do Until vProcessDate.Date.Equals(vTotalWeekEnd.Date.AddDays(1))
                        'Store Contracted Earn Hours
                        Dim vCDate As New Date(2015, 3, 15)
                        If vProcessDate.Date <= vCDate.Date Then
                            'Find if employee have exsisting Contracted Earn hours to that date
                            Dim dtCE As DataTable = objFenrotoDataHalper.CheckEarnHourByEIdADate(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")))
                            If dtCE Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            Dim vExConEH As Double = 0
                            If dtCE.Rows.Count > 0 Then
                                Dim vAtdate As New Date(1900, 1, 1)
                                For Each drCE As DataRow In dtCE.Rows
                                    If vAtdate.Date <> Convert.ToDateTime(drCE("AttDate")).Date Then
                                        Dim vEH As Double = IIf(IsDBNull(drCE("EarnedHour")), 0, drCE("EarnedHour"))
                                        vExConEH = vExConEH + vEH
                                        vAtdate = Convert.ToDateTime(drCE("AttDate")).Date
                                    End If
                                Next
                            End If

                            Dim rtCE As Boolean = StoreEmpConEHDateWise(vEmpId, CDate(vProcessDate.ToString("yyyy-MM-dd")), vExConEH, CDate(vTotalWeekEnd.ToString("yyyy-MM-dd")), vConHours)
                            If rtCE = False Then
                                Return False
                            End If
                        End If
                        vProcessDate = vProcessDate.AddDays(1)
                    Loop

                End If
            End If
            'Take Next Total Week As Process Date
            ReprocessEarnHolidayWithDOJ(vEmpId, vConId, CDate(vTotalWeekEnd.AddDays(1).ToString("yyyy-MM-dd")), vBranchId, vDOJ.Date)
            ' The recursive call for the following week passes vDOJ unchanged.
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ReprocessEarnHolidayWithDOJ :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Credits leave days for one attendance date. For each of the employee's leaves that has a
    ''' calculation percentage, a fraction of a day is added to the date row, the week ending
    ''' vWeekEnd and the leave total. Leaves without a percentage row are skipped. With no leaves,
    ''' or no percentages at all, nothing is written and True is returned.
    ''' </summary>
    Public Function DayCalculation(ByVal vEmpId As Integer, ByVal vAttDate As DateTime, ByVal vWeekEnd As DateTime) As Boolean
        Try
            ClearErrors()
            Dim dtELeave As DataTable = objFenrotoDataHalper.GetEmployeeLeave(vEmpId)
            If dtELeave Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim dtCalcP As DataTable = objFenrotoDataHalper.GetLeaveCalulation()
            If dtCalcP Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtELeave.Rows.Count > 0 Then
                If dtCalcP.Rows.Count > 0 Then
                    For Each drEmpLeave As DataRow In dtELeave.Rows
                        Dim vLeaveId As Integer = Convert.ToInt32(drEmpLeave("LeaveId"))
                        Dim vAlDay As Double = Convert.ToDouble(drEmpLeave("AllocatedDays"))
                        ' The percentage rows for the leave are picked with a DataTable filter.
                        ' When several match, the last one's CalcPercen is used.
                        Dim drCalLeave() As DataRow = dtCalcP.Select("LeaveId='" & vLeaveId & "'")
                        If drCalLeave.Length > 0 Then
                            Dim vCalcPercen As Double = 0
                            For Each drC As DataRow In drCalLeave
                                vCalcPercen = Convert.ToDouble(drC("CalcPercen"))
                            Next
                            ' A False answer without ErrorFlag is ignored and the loop goes on to
                            ' the next leave.
                            Dim rt As Boolean = AddDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)
                            If rt = False Then
                                If vErrorFlag = True Then Throw New Exception(vErrorLog)
                            End If

                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DayCalculation :" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Turns a percentage into the fraction of a day credited per attendance date, rounded to two
    ''' decimals. Example: 12.07 gives 0.1207, stored as 0.12; 0 gives 0.
    ''' </summary>
    Private Function DayPercenCalc(ByVal vCalcPercentage As Double) As Double
        Try
            ClearErrors()
            'AllocatedDays * Auto Calc percentage of holiday / 100
            Dim vDayPercentage As Double = Math.Round((1 * vCalcPercentage) / 100, 2)
            Return vDayPercentage
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DayPercenCalc :" & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Credits the fraction for one leave and date. The date row is inserted or overwritten with
    ''' the fraction. The week row ending vWeekEnd and the employee's leave total are inserted with
    ''' it, or increased by it. A repeat call for the same date therefore leaves the date row at one
    ''' day's value but adds again to the week and the total.
    ''' </summary>
    Private Function AddDayCalculation(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAttDate As DateTime, ByVal vWeekEnd As DateTime, ByVal vCalcPercen As Double) As Boolean
        Try
            ClearErrors()
            Dim vPercentageDay As Double
            vPercentageDay = DayPercenCalc(vCalcPercen)
            ' A 0 fraction is treated as a failure only when DayPercenCalc raised the flag;
            ' otherwise 0 is written through every level.
            If vPercentageDay = 0 Then
                If vErrorFlag = True Then Throw New Exception(vErrorLog)
            End If
            'Check whether row exists for the date in tblEmployeeDayCalc table
            Dim dtEmpD As DataTable = objFenrotoDataHalper.CheckDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")))
            If dtEmpD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            ' Missing date row: a failed insert throws only when the helper flags an error,
            ' otherwise the method carries on to the week level.
            If dtEmpD.Rows.Count = 0 Then
                'Insert tblEmployeeDayCalc
                Dim rt As Boolean = objFenrotoDataHalper.InsertDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), vPercentageDay)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            Else
                'Update tblEmployeeDayCalc
                Dim rt As Boolean = objFenrotoDataHalper.UpdateDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), vPercentageDay)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            'Check whether row exists for the week in tblEmployeeWeekDayCalc table
            Dim dtEmpWD As DataTable = objFenrotoDataHalper.GetWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEnd.ToString("yyyy-MM-dd")))
            If dtEmpWD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            ' With several week rows the last WeekValue read is the one increased. Example: 0.48
            ' plus 0.12 writes 0.6, not rounded.
            If dtEmpWD.Rows.Count = 0 Then
                'Insert tblEmployeeWeekDayCalc
                Dim rt As Boolean = objFenrotoDataHalper.InsertWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEnd.ToString("yyyy-MM-dd")), vPercentageDay)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Else
                Dim vAlDay As Double = 0
                For Each dr1 As DataRow In dtEmpWD.Rows
                    vAlDay = Convert.ToDouble(dr1("WeekValue"))
                Next
                'Update tblEmployeeWeekDayCalc
                vAlDay = vAlDay + vPercentageDay
                Dim rt As Boolean = objFenrotoDataHalper.UpdateWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEnd.ToString("yyyy-MM-dd")), vAlDay)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            'Check whether row exists Total for the week for Employee in tblEmployeeLeave table
            Dim dtTDay As DataTable = objFenrotoDataHalper.GetEmployeeLeaveEmpIdLId(vEmpId, vLeaveId)
            If dtTDay Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            ' Leave total: AvailDays grows by the fraction, or a new row starts at it. Example:
            ' 10.4 plus 0.12 writes 10.52.
            If dtTDay.Rows.Count = 0 Then
                'Insert row in tblEmployeeLeave
                Dim rt As Boolean = objFenrotoDataHalper.InsertEmpTotalDayCalc(vEmpId, vLeaveId, vPercentageDay)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Else
                Dim vATDay As Double = 0
                For Each dr2 As DataRow In dtTDay.Rows
                    vATDay = Convert.ToDouble(dr2("AvailDays"))
                Next
                vATDay = vATDay + vPercentageDay
                'Update Tota Day Calc
                Dim rt As Boolean = objFenrotoDataHalper.UpdateEmpTotalDayCalc(vEmpId, vLeaveId, vATDay)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "AddDayCalculation :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the date holds a DayValue above 0, zeroes it, then subtracts the day value from the week
    ''' and the leave total, clamping both at 0. The value subtracted is worked out from the current
    ''' percentage, not the DayValue stored for the date; DeductDayCalculation subtracts the stored
    ''' DayValue instead.
    ''' </summary>
    Private Function SubtractDayCalculation(ByVal vEmpId As Integer, ByVal vLeaveId As Integer, ByVal vAttDate As DateTime, ByVal vWeekEnd As DateTime, ByVal vCalcPercen As Double) As Boolean
        Try
            ClearErrors()
            Dim vPercentageDay As Double
            ' The fraction to take back comes from the current percentage, so a percentage changed
            ' since crediting removes a different amount than was added.
            vPercentageDay = DayPercenCalc(vCalcPercen)
            If vPercentageDay = 0 Then
                If vErrorFlag = True Then Throw New Exception(vErrorLog)
            End If
            'Check whether row exists for the date in tblEmployeeDayCalc table
            Dim dtEmpD As DataTable = objFenrotoDataHalper.CheckDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")))
            If dtEmpD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            ' Without a date row holding a DayValue above 0 nothing was credited, so nothing is taken back.
            If dtEmpD.Rows.Count = 0 OrElse Convert.ToDouble(dtEmpD.Rows(0)("DayValue")) <= 0 Then Return True
            If dtEmpD.Rows.Count > 0 Then
                'Update tblEmployeeDayCalc
                Dim rt As Boolean = objFenrotoDataHalper.UpdateDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), 0)
                If rt = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            'Check whether row exists for the week in tblEmployeeWeekDayCalc table
            Dim dtEmpWD As DataTable = objFenrotoDataHalper.GetWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEnd.ToString("yyyy-MM-dd")))
            If dtEmpWD Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtEmpWD.Rows.Count > 0 Then
                Dim vWeekValue As Double = 0
                For Each dr1 As DataRow In dtEmpWD.Rows
                    vWeekValue = Convert.ToDouble(dr1("WeekValue"))
                Next
                ' Example: a week value of 0.1 less 0.12 would be -0.02 and is written as 0. The
                ' week row is not removed.
                vWeekValue = vWeekValue - vPercentageDay
                If vWeekValue < 0 Then vWeekValue = 0
                'Update tblEmployeeWeekDayCalc
                Dim rt As Boolean = objFenrotoDataHalper.UpdateWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEnd.ToString("yyyy-MM-dd")), vWeekValue)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            'Check whether row exists Total for the week for Employee in tblEmployeeLeave table
            Dim dtTDay As DataTable = objFenrotoDataHalper.GetEmployeeLeaveEmpIdLId(vEmpId, vLeaveId)
            If dtTDay Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtTDay.Rows.Count > 0 Then
                Dim vAvailDay As Double = 0
                For Each dr2 As DataRow In dtTDay.Rows
                    vAvailDay = Convert.ToDouble(dr2("AvailDays"))
                Next
                ' Same clamp for the leave total: an AvailDays of 0.05 less 0.12 is written as 0.
                vAvailDay = vAvailDay - vPercentageDay
                If vAvailDay < 0 Then vAvailDay = 0
                'Update Total Entitled Holidays
                Dim rt As Boolean = objFenrotoDataHalper.UpdateEmpTotalDayCalc(vEmpId, vLeaveId, vAvailDay)
                If rt = False Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "SubtractDayCalculation :" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Re-applies the leave-day credit for one date on each leave that has a calculation
    ''' percentage. vAttStatus 1 adds the day's fraction through AddDayCalculation; any other value
    ''' removes it through SubtractDayCalculation. With no leaves or no percentages nothing is
    ''' written.
    ''' </summary>
    Public Function ReprocessDayCalculation(ByVal vEmpId As Integer, ByVal vAttDate As DateTime, ByVal vWeekEnd As DateTime, ByVal vAttStatus As Integer) As Boolean
        Try
            ClearErrors()
            Dim dtELeave As DataTable = objFenrotoDataHalper.GetEmployeeLeave(vEmpId)
            If dtELeave Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim dtCalcP As DataTable = objFenrotoDataHalper.GetLeaveCalulation()
            If dtCalcP Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtELeave.Rows.Count > 0 Then
                If dtCalcP.Rows.Count > 0 Then
                    For Each drEmpLeave As DataRow In dtELeave.Rows
                        Dim vLeaveId As Integer = Convert.ToInt32(drEmpLeave("LeaveId"))
                        Dim vAlDay As Double = Convert.ToDouble(drEmpLeave("AllocatedDays"))
                        ' As in DayCalculation, the last matching percentage row wins.
                        Dim drCalLeave() As DataRow = dtCalcP.Select("LeaveId='" & vLeaveId & "'")
                        If drCalLeave.Length > 0 Then
                            Dim vCalcPercen As Double = 0
                            Dim vFirstDayC As New Date(1900, 1, 1)
                            For Each drC As DataRow In drCalLeave
                                vCalcPercen = Convert.ToDouble(drC("CalcPercen"))
                            Next
                            'Check Already reprocessed date
                            If vFirstDayC.ToString("yyyy-MM-dd") = "1900-01-01" Then
                                ' Status 1 credits the date; since AddDayCalculation overwrites
                                ' the date row but adds to the week and total, rerunning with
                                ' status 1 for the same date adds those again.
                                If vAttStatus = 1 Then
                                    Dim rt As Boolean = AddDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)

                                    If rt = False Then
                                        If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                    End If
                                Else
                                    ' Any other status takes the credit back;
                                    ' SubtractDayCalculation returns early when the date holds no
                                    ' value above 0, so a second removal changes nothing.
                                    Dim rt As Boolean = SubtractDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)
                                    If rt = False Then
                                        If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                    End If
                                End If
                            Else
                                If vFirstDayC.Date <= vAttDate Then
                                    If vAttStatus = 1 Then
                                        Dim rt As Boolean = AddDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)

                                        If rt = False Then
                                            If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                        End If
                                    Else
                                        Dim rt As Boolean = SubtractDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)
                                        If rt = False Then
                                            If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                        End If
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
            vErrorLog = "ReprocessDayCalculation :" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes back what was credited for one date on each leave. The stored DayValue, when above 0,
    ''' is zeroed on the date and subtracted from the week and the leave total; both results are
    ''' rounded to two decimals and clamped at 0.
    ''' </summary>
    Public Function DeductDayCalculation(ByVal vEmpId As Integer, ByVal vAttDate As DateTime) As Boolean
        Try
            ClearErrors()
            Dim dtELeave As DataTable = objFenrotoDataHalper.GetEmployeeLeave(vEmpId)
            If dtELeave Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtELeave.Rows.Count > 0 Then
                For Each drNELeave As DataRow In dtELeave.Rows
                    Dim vLeaveId As Integer = Convert.ToInt32(drNELeave("LeaveId"))
                    Dim dtDWCal As DataTable = objFenrotoDataHalper.CheckDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")))
                    If dtDWCal Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    If dtDWCal.Rows.Count > 0 Then
                        For Each drDW As DataRow In dtDWCal.Rows
                            Dim vDWCal As Double = Convert.ToDouble(drDW("DayValue"))
                            ' Only dates that hold a credit are reversed, so running this twice
                            ' for the same date changes the totals once.
                            If vDWCal > 0 Then
                                'Update DayCalc to zero
                                Dim rt As Boolean = objFenrotoDataHalper.UpdateDateWiseDayCalc(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), 0)
                                If rt = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If
                                'Find Week End Date
                                Dim vDayOfWeekO As String = objFenrotoDataHalper.GetDayOfWeek
                                If vDayOfWeekO = String.Empty Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    Return False
                                End If
                                Dim vWeekStartDate As New Date(1900, 1, 1, 0, 0, 0)
                                Dim vWeekEndDate As New Date(1900, 1, 1, 0, 0, 0)
                                Dim vDayNameVO As String = vAttDate.ToString("dddd")
                                If vDayNameVO = vDayOfWeekO Then
                                    vWeekStartDate = vAttDate.Date
                                    vWeekEndDate = vAttDate.Date.AddDays(6)
                                Else
                                    Dim vDayIndex As Integer = GetDayIndex(vDayOfWeekO)
                                    vWeekStartDate = GetEndDateOfWeek(vDayIndex, vAttDate.Date)
                                    vWeekEndDate = vWeekStartDate.AddDays(6)
                                End If
                                'Delete the leave day for week end date
                                Dim dtDayCWeek As DataTable = objFenrotoDataHalper.GetWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEndDate.ToString("yyyy-MM-dd")))
                                If dtDayCWeek Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                If dtDayCWeek.Rows.Count > 0 Then
                                    Dim vPursedWDay As Double = 0
                                    For Each drWDC As DataRow In dtDayCWeek.Rows
                                        vPursedWDay = Convert.ToDouble(drWDC("WeekValue"))
                                    Next
                                    Dim vWDay As Double = 0
                                    ' A week value already at 0 or below is set to 0 without
                                    ' subtracting.
                                    If vPursedWDay > 0 Then vWDay = Math.Round(vPursedWDay - vDWCal, 2)
                                    If vWDay < 0 Then vWDay = 0
                                    Dim rtWD As Boolean = objFenrotoDataHalper.UpdateWeekWiseDayCalc(vEmpId, vLeaveId, CDate(vWeekEndDate.ToString("yyyy-MM-dd")), vWDay)
                                    If rtWD = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                    'Update The Total day Calculation
                                    Dim dtEmpDaycalc As DataTable = objFenrotoDataHalper.GetEmployeeLeaveEmpIdLId(vEmpId, vLeaveId)
                                    If dtEmpDaycalc Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    If dtEmpDaycalc.Rows.Count > 0 Then
                                        Dim vATDay As Double = 0
                                        For Each drED As DataRow In dtEmpDaycalc.Rows
                                            vATDay = Convert.ToDouble(drED("AvailDays"))
                                        Next
                                        Dim vTotalD As Double = 0
                                        ' A leave total already at 0 or below is set to 0 without
                                        ' subtracting. Example: AvailDays 10.52 less a stored 0.12
                                        ' writes 10.4.
                                        If vATDay > 0 Then vTotalD = Math.Round(vATDay - vDWCal, 2)
                                        If vTotalD < 0 Then vTotalD = 0

                                        Dim rtTD = objFenrotoDataHalper.UpdateEmpTotalDayCalc(vEmpId, vLeaveId, vTotalD)
                                        If rtTD = False Then
                                            If objFenrotoDataHalper.ErrorFlag = True Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                    End If

                                End If

                            End If
                        Next
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "DeductDayCalculation " & ex.Message
            ' The only method here that also logs through objErr, with the employee id and the
            ' account id as text.
            objErr.GetErrorMessage("Variable Class : Function : DeductDayCalculation :-EmployeeId='" & vEmpId & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Re-credits leave days for a date, using the old percentage where the leave's calculation log
    ''' covers the date. For each of the employee's leaves with a current percentage, log rows whose
    ''' FromDate to ToDate range contains the date decide the value. Each such row with CalcStatus 1
    ''' adds a credit at its OldValue. When no log row covers the date, or the leave has no log, the
    ''' current percentage is used.
    ''' </summary>
    Public Function ReCalculateLeaveDay(ByVal vEmpId As Integer, ByVal vAttDate As DateTime, ByVal vWeekEnd As DateTime) As Boolean
        Try
            ClearErrors()
            Dim dtELeave As DataTable = objFenrotoDataHalper.GetEmployeeLeave(vEmpId)
            If dtELeave Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)

            Dim dtCalcP As DataTable = objFenrotoDataHalper.GetLeaveCalulation()
            If dtCalcP Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
            If dtELeave.Rows.Count > 0 Then
                If dtCalcP.Rows.Count > 0 Then
                    For Each drEmpLeave As DataRow In dtELeave.Rows
                        Dim vLeaveId As Integer = Convert.ToInt32(drEmpLeave("LeaveId"))
                        Dim vAlDay As Double = Convert.ToDouble(drEmpLeave("AllocatedDays"))
                        Dim drCalLeave() As DataRow = dtCalcP.Select("LeaveId='" & vLeaveId & "'")
                        If drCalLeave.Length > 0 Then
                            Dim vCalcPercen As Double = 0
                            For Each drC As DataRow In drCalLeave
                                vCalcPercen = Convert.ToDouble(drC("CalcPercen"))
                            Next

                            'Check already activated leave percentage by this holiday
                            Dim dtLCL As DataTable = objFenrotoDataHalper.GetLeaveCalcLog(vLeaveId)
                            If dtLCL Is Nothing Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            If dtLCL.Rows.Count > 0 Then
                                ' FromDate and ToDate are compared with the date as "yyyy-MM-dd"
                                ' text in the DataTable filter, with both ends inclusive.
                                Dim drCL() As DataRow = dtLCL.Select("FromDate<='" & vAttDate.ToString("yyyy-MM-dd") & "' and ToDate>='" & vAttDate.ToString("yyyy-MM-dd") & "'")
                                If drCL.Length > 0 Then
                                    For Each drLC As DataRow In drCL
                                        Dim vCalcStatus As Integer = Convert.ToInt32(drLC("CalcStatus"))
                                        Dim vOldLCP As Double = Convert.ToDouble(drLC("OldValue"))
                                        ' Rows with any other CalcStatus add nothing. Several
                                        ' covering rows with status 1 each add a credit, and since
                                        ' the week and total are added to each time, they stack.
                                        If vCalcStatus = 1 Then
                                            Dim rt As Boolean = AddDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vOldLCP)
                                            If rt = False Then
                                                If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                            End If
                                        End If
                                    Next
                                Else
                                    ' No log row covers the date, so the current percentage is
                                    ' used, as in DayCalculation.
                                    Dim rt As Boolean = AddDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)
                                    If rt = False Then
                                        If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                    End If
                                End If
                            Else
                                Dim rt As Boolean = AddDayCalculation(vEmpId, vLeaveId, CDate(vAttDate.ToString("yyyy-MM-dd")), CDate(vWeekEnd.ToString("yyyy-MM-dd")), vCalcPercen)
                                If rt = False Then
                                    If vErrorFlag = True Then Throw New Exception(vErrorLog)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = "ReCalculateLeaveDay :" & ex.Message
            Return False
        End Try
    End Function


End Class

''' <summary>The two custom rounding rules of clsShiftTotalHoursProcess; they need no database.</summary>
Public Class RoundingTests
    ''' <summary>
    ''' Every time shares one fixed date, so results compare by clock time alone.
    ''' </summary>
    Private Shared Function T(ByVal hhmm As String) As Date
        Return Date.ParseExact("2026-12-01 " & hhmm, "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Branch 5 expects 09:10 to become 09:15 and count as late; branch 11 expects 06:30 to go to
    ''' 07:00 and a late 09:20 to 09:30, with 15 passed in both.
    ''' </summary>
    <Theory>
    <InlineData(5, "09:02", "09:00", False)>
    <InlineData(5, "08:40", "09:00", False)>
    <InlineData(5, "09:10", "09:15", True)>
    <InlineData(11, "06:10", "06:00", False)>
    <InlineData(11, "06:30", "07:00", False)>
    <InlineData(11, "09:20", "09:30", True)>
    Public Sub RoundInTime_GraceWindowsAndRounding(ByVal branchId As Integer, ByVal punch As String, ByVal expected As String, ByVal expectedLate As Boolean)
        Dim process As New clsShiftTotalHoursProcess(1)
        ' late and lateTime come back through the call; starting them at False and 00:00 lets the
        ' test show they stay untouched for an on-time punch.
        Dim late As Boolean = False
        Dim lateTime As Date = T("00:00")
        Dim result As Date = process.RoundInTime_268_CustomIn2(T(punch), T("09:00"), T("06:00"), T("06:24"), branchId, T("07:00"), 15, "CustomIn2", late, lateTime)
        Assert.Equal(T(expected), result)
        Assert.False(process.ErrorFlag)
        ' A late clock-in is handed back to the caller with its raw time, for the late notice.
        Assert.Equal(expectedLate, late)
        Assert.Equal(If(expectedLate, T(punch), T("00:00")), lateTime)
    End Sub

    ''' <summary>
    ''' Branch 5 keeps a 16:40 out as punched; branch 11 takes 16:58 to the 17:00 end, drops 16:40
    ''' to 16:30 and 17:20 to 17:15, and brings 15:20 back to 15:00.
    ''' </summary>
    <Theory>
    <InlineData(5, "17:00", "16:40", "16:40")>
    <InlineData(11, "17:00", "16:58", "17:00")>
    <InlineData(11, "17:00", "16:40", "16:30")>
    <InlineData(11, "15:00", "15:20", "15:00")>
    <InlineData(11, "15:00", "16:20", "16:00")>
    <InlineData(11, "17:00", "17:20", "17:15")>
    Public Sub RoundOutTime_GraceWindowsAndRounding(ByVal branchId As Integer, ByVal shiftEnd As String, ByVal punch As String, ByVal expected As String)
        Dim process As New clsShiftTotalHoursProcess(1)
        Dim result As Date = process.RoundOutTime_268_Customout2(T(punch), T(shiftEnd), branchId, 15, "CustomOut2")
        Assert.Equal(T(expected), result)
    End Sub
End Class

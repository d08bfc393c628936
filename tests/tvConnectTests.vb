' Jobs that keep the trial record in HKCU\Software\AppSecurity; one class, so they never run at once.
Public Class TrialRecordTests
    Implements IDisposable

    ''' <summary>
    ''' Expected texts; they must match what the code under test returns, character for character.
    ''' </summary>
    Const Unauthorised As String = "You have change some module,you are un-authorised to use the application."
    Const ClockBack As String = "You have change your system Date mannually,you are un-authorised to use the application."

    Public Sub New()
        ' throwOnMissingSubKey False lets each test start with no record, whether or not one
        ' exists.
        Registry.CurrentUser.DeleteSubKeyTree("Software\AppSecurity", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes any record the test wrote, so no test sees another's values.
        Registry.CurrentUser.DeleteSubKeyTree("Software\AppSecurity", False)
    End Sub

    Private Shared Sub SetValue(name As String, value As String)
        ' CreateSubKey opens or creates the key for writing; Using closes it before the code under
        ' test reads it.
        Using key = Registry.CurrentUser.CreateSubKey("Software\AppSecurity")
            key.SetValue(name, value)
        End Using
    End Sub

    Private Shared Function Encoded(connect As tvconnect.tvConnect, value As Date) As String
        ' Formats as dd/MM/yyyy before encoding, the form expected in the stored record.
        Return connect.funcEncrpt_Date(Format(value, "dd/MM/yyyy"))
    End Function

    <Fact>
    Public Sub Regedit_FirstCallWritesRecordAndThirtyDayTrialIsOver()
        Dim connect As New tvconnect.tvConnect()
        Assert.Equal("Sorry,Your trial period is over!!Please purchase this software.", connect.Regedit(30))
        Using key = Registry.CurrentUser.OpenSubKey("Software\AppSecurity")
            ' The start is expected as 14 Oct 2009 and the end 30 days later, joined by a
            ' semicolon; today is past that end.
            Assert.Equal(Encoded(connect, #10/14/2009#) & ";" & Encoded(connect, #11/13/2009#), key.GetValue("System_In"))
            ' 22 is the length of a date-time written like 31/12/2099;11:59:59 PM.
            Assert.Equal(22, CStr(key.GetValue("System_Used")).Length)
            Assert.Equal("AppSecurity", key.GetValue("AppName"))
        End Using
    End Sub

    <Fact>
    Public Sub Regedit_TrialReachingTodayAnswersDaysRemainingFromTheRecord()
        ' If today were 16 Oct 2009, Days is 2 and the period 3, ending 17 Oct with 1 day left.
        Dim trialPeriod As Integer = (Today - #10/14/2009#).Days + 1
        Dim expected As String = "You have 1 days remaining in your free trial period."
        Assert.Equal(expected, New tvconnect.tvConnect().Regedit(trialPeriod))
        ' The second call reads the record the first wrote and must agree.
        Assert.Equal(expected, New tvconnect.tvConnect().Regedit(trialPeriod))
    End Sub

    <Fact>
    Public Sub Regedit_MissingOrDamagedRecordIsUnauthorised()
        Dim connect As New tvconnect.tvConnect()
        ' An empty key lacks System_In.
        Registry.CurrentUser.CreateSubKey("Software\AppSecurity").Close()
        Assert.Equal(Unauthorised, connect.Regedit(30))
        ' A start date with no semicolon and end date is refused as well.
        SetValue("System_In", Encoded(connect, Today))
        Assert.Equal(Unauthorised, connect.Regedit(30))
    End Sub

    <Fact>
    Public Sub LastAccess_SavedNowLogsIn_LaterTimeIsClockSetBack_AndRegeditPassesItOn()
        Dim connect As New tvconnect.tvConnect()
        ' A trial from today to 30 days ahead.
        SetValue("System_In", Encoded(connect, Today) & ";" & Encoded(connect, Today.AddDays(30)))
        connect.SaveLastAceessDateTime()
        Assert.Equal("LogIn", connect.GetLastAccessDateTime())
        Assert.Equal("You have 30 days remaining in your free trial period.", New tvconnect.tvConnect().Regedit(30))
        ' A last access in the future means the clock now reads earlier than the last use.
        SetValue("System_Used", connect.funcEncrpt_Date("31/12/2099;11:59:59 PM"))
        Assert.Equal(ClockBack, connect.GetLastAccessDateTime())
        Assert.Equal(ClockBack, New tvconnect.tvConnect().Regedit(30))
    End Sub

    <Fact>
    Public Sub LastAccess_MissingOrMalformedValueIsUnauthorised()
        Dim connect As New tvconnect.tvConnect()
        Registry.CurrentUser.CreateSubKey("Software\AppSecurity").Close()
        Assert.Equal(Unauthorised, connect.GetLastAccessDateTime())
        ' A date without a time part is refused.
        SetValue("System_Used", Encoded(connect, Today))
        Assert.Equal(Unauthorised, connect.GetLastAccessDateTime())
    End Sub
End Class

Public Class TrialArithmeticTests
    <Fact>
    Public Sub DateEncoding_RoundTripsADateTimeWithOnesAndSixes()
        Dim connect As New tvconnect.tvConnect()
        Assert.Equal("16/12/2026;06:16:36 PM", connect.funcDecrpt_Date(connect.funcEncrpt_Date("16/12/2026;06:16:36 PM")))
    End Sub

    <Fact>
    Public Sub DisplayApplicationStatus_RemainingExpiredAndNegativePeriod()
        Dim connect As New tvconnect.tvConnect()
        Assert.Equal("You have 25 days remaining in your free trial period.", connect.DisplayApplicationStatus(5, 30))
        ' Elapsed days equal to the period count as expired rather than 0 remaining.
        Assert.Equal("Your trial has expired!", connect.DisplayApplicationStatus(30, 30))
        Assert.StartsWith("An error has occurred! The author has alloted you a trial period less than zero days",
                          connect.DisplayApplicationStatus(0, -1))
    End Sub

    <Fact>
    Public Sub DiffDate_CountsDaysToNow_AndZeroForADateThatDoesNotExist()
        Dim start As Date = Today.AddDays(-10)
        Assert.Equal(10, New tvconnect.tvConnect().DiffDate(start.Day.ToString(), start.Month.ToString(), start.Year.ToString()))
        ' 30 February does not exist, so DiffDate gives 0 instead of failing.
        Assert.Equal(0, New tvconnect.tvConnect().DiffDate("30", "02", "2026"))
    End Sub
End Class

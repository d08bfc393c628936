''' <summary>
''' Runs a per-user trial-period check kept in the registry key HKCU\Software\AppSecurity and
''' returns the result as a message string. Regedit is the entry point: on first run it creates the
''' key and WriteValue seeds it, then GetValueFromReg decodes the stored start and end dates and
''' compares them with today. Dates are stored through the character-shift pair funcEncrpt_Date and
''' funcDecrpt_Date. DisplayApplicationStatus fills RemainsDays1 before GetValueFromReg reads it.
''' GetLastAccessDateTime checks the clock against the stamp that SaveLastAceessDateTime writes.
''' </summary>
Public Class tvConnect
    ''' <summary>
    ''' Decoded end date ("dd/MM/yyyy"), taken from the stored value after the separator.
    ''' </summary>
    Private Last As String
    Private First As String
    Private RemainsDays As String
    ''' <summary>
    ''' Remaining trial days as text. It is set only by DisplayApplicationStatus and only while days
    ''' remain, so otherwise it keeps its earlier value.
    ''' </summary>
    Private RemainsDays1 As String
    Private strOldDay As String
    Private strOldMonth As String
    Private strOldYear As String
    Private mintSystem_UsedTrialDays As Integer
    ''' <summary>
    ''' Hold the last plain and encoded values that WriteValue and SaveLastAceessDateTime wrote.
    ''' </summary>
    Public StartDate, LastDate, FinalDate, FinalDateTime As String

    ''' <summary>
    ''' Returns the status message for TrialPeriod days, or "" when an exception escapes.
    ''' </summary>
    Public Function Regedit(ByVal TrialPeriod As Integer) As String
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            Dim mstrApplicationStatus As String = ""
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\AppSecurity", True)
            ' A missing key means first run: the key is created and closed before WriteValue
            ' reopens it to store the initial values.
            If reg Is Nothing Then
                reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
                reg.CreateSubKey("AppSecurity")
                reg.Close()
                If WriteValue(TrialPeriod) = False Then
                    Return "setting fail."
                Else
                    mstrApplicationStatus = GetValueFromReg(TrialPeriod)
                    Return mstrApplicationStatus
                End If
            End If
            mstrApplicationStatus = GetValueFromReg(TrialPeriod)
            Return mstrApplicationStatus
        Catch exp As Exception
            Console.WriteLine(exp.ToString())
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads System_In, which decodes to "start;end", e.g. "dd/MM/yyyy;dd/MM/yyyy" (10+1+10 = 21
    ''' characters), and turns it into one of the status messages.
    ''' </summary>
    Public Function GetValueFromReg(ByVal mintTrialPeriod As Integer) As String
        Dim strResult As String = ""
        Dim reg As Microsoft.Win32.RegistryKey
        reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\AppSecurity", True)
        Dim mstrSystem_In As String = CType(reg.GetValue("System_In"), String)
        ' An empty or absent value is treated as tampering.
        If mstrSystem_In = "" Then
            Return "You have change some module,you are un-authorised to use the application."
        End If

        Dim mstr As String = funcDecrpt_Date(mstrSystem_In)
        ' The encoding maps one character to one character, so a decoded value of any other length
        ' falls through to the tamper message at the end.
        If mstr.Length = "21" Then
            Last = mstr.Substring(11)
            strOldDay = mstr.Substring(0, 2)
            strOldMonth = mstr.Substring(3, 2)
            strOldYear = mstr.Substring(6, 4)

            First = mstr.Substring(0, 10)
            ' The days elapsed since the start date drive DisplayApplicationStatus, which sets
            ' RemainsDays1 as a side effect needed by the checks below. For example, a 30-day
            ' trial with 12 days used gives "18".
            RemainsDays = DisplayApplicationStatus(DiffDate(strOldDay, strOldMonth, strOldYear), mintTrialPeriod)
            mintSystem_UsedTrialDays = DiffDate(strOldDay, strOldMonth, strOldYear)
            Dim Todate, LastMonth, todays_days As String
            'Today's date  
            Todate = Format(Today, "dd/MM/yyyy")
            ' A remaining count of zero ends the trial before any date comparison.
            If RemainsDays1 = 0 Then
                Return "Sorry,Your trial period is over!!Please purchase this software."
            End If
            'LastDate Month  
            LastMonth = Last.Substring(3, 2)
            'Today's date Month  
            todays_days = Todate.Substring(3, 2)
            'Convert Todate  
            Dim DateString As String
            ' Rearranges "dd/MM/yyyy" into "MM/dd/yyyy" before parsing, so Convert.ToDateTime sees
            ' the month first. The same is done for First and Last.
            DateString = Todate.Substring(3, 2) + "/" + Todate.Substring(0, 2) + "/" + Todate.Substring(6, 4)
            Dim ConvertTodate As DateTime = Convert.ToDateTime(DateString)
            Dim ConvertFirstDate As DateTime
            Dim ConvertLastDate As DateTime
            DateString = First.Substring(3, 2) + "/" + First.Substring(0, 2) + "/" + First.Substring(6, 4)
            ConvertFirstDate = Convert.ToDateTime(DateString)
            DateString = Last.Substring(3, 2) + "/" + Last.Substring(0, 2) + "/" + Last.Substring(6, 4)
            ConvertLastDate = Convert.ToDateTime(DateString)
            'access the software  
            If LastMonth > todays_days Then
                If Last = Todate Or First > Todate Then
                    Return "Sorry,Your trial period is over!!Please purchase this software."
                Else
                    ' Today's date is within the trial, so the clock-rollback check decides the
                    ' outcome.
                    strResult = GetLastAccessDateTime()
                    If strResult = "LogIn" Then

                        If RemainsDays1 = Nothing Then
                            Return "Today is your last day in your free trial period."
                        Else
                            Return "You have " + RemainsDays1 + " days remaining in your free trial period."
                        End If

                    Else
                        Return strResult
                    End If
                End If
            Else
                ' Otherwise the parsed DateTime values are compared: today must be on or after the
                ' start date and strictly before the end date.
                If ConvertLastDate = ConvertTodate Or ConvertLastDate < ConvertTodate Or ConvertFirstDate > ConvertTodate Then
                    Return "Sorry,Your trial period is over!! Please purchase this software."
                Else
                    strResult = GetLastAccessDateTime()
                    If strResult = "LogIn" Then
                        If RemainsDays1 = Nothing Then
                            Return "Today is your last day in your free trial period."
                        Else
                            Return "You have " + RemainsDays1 + " days remaining in your free trial period."
                        End If
                    Else
                        Return strResult
                    End If
                End If
            End If
        End If
        ' Reached when the decoded System_In is not 21 characters long.
        Return "You have change some module,you are un-authorised to use the application."
    End Function
    ''' <summary>
    ''' Lowers each character code by 10, except "1", which is lowered by 13 and so becomes "$".
    ''' Every other character maps one for one. If the output contains an apostrophe, one more is
    ''' appended, which makes the result one character longer.
    ''' </summary>
    Public Function funcEncrpt_Date(ByVal mDate As String) As String
        Dim IntLen As Integer = 0
        Dim strEnc_Date As String = ""
        Try
            For IntLen = 1 To Len(mDate)
                If Mid(Trim(mDate), IntLen, 1) = "1" Then
                    strEnc_Date = strEnc_Date + ChrW(Asc(Mid(Trim(mDate), IntLen, 1)) - 13)
                Else
                    strEnc_Date = strEnc_Date + ChrW(Asc(Mid(Trim(mDate), IntLen, 1)) - 10)
                End If
            Next
            If InStr(strEnc_Date, "'") <> 0 Then
                strEnc_Date = strEnc_Date & "'"
            End If
        Catch ex As Exception
        End Try
        Return strEnc_Date
    End Function
    ''' <summary>
    ''' Inverse of funcEncrpt_Date: "$" is raised by 13 back to "1", and every other character is
    ''' raised by 10.
    ''' </summary>
    Public Function funcDecrpt_Date(ByVal mDate As String) As String
        Dim IntLen As Integer = 0
        Dim strDec_Date As String = ""
        Try
            For IntLen = 1 To Len(mDate)
                If Mid(Trim(mDate), IntLen, 1) = "$" Then
                    strDec_Date = strDec_Date + ChrW(Asc(Mid(Trim(mDate), IntLen, 1)) + 13)
                Else
                    strDec_Date = strDec_Date + ChrW(Asc(Mid(Trim(mDate), IntLen, 1)) + 10)
                End If
            Next
        Catch ex As Exception
        End Try
        Return strDec_Date
    End Function
    ''' <summary>
    ''' Seeds System_In with an encoded start and end pair and System_Used with an encoded
    ''' timestamp. It returns False if any registry call throws, for example when the key is
    ''' missing.
    ''' </summary>
    Public Function WriteValue(ByVal TrialPeriod As Integer) As Boolean
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\AppSecurity", True)

            ' The start date is fixed in code rather than taken from today, and the end date is
            ' that start plus TrialPeriod days.
            StartDate = Format(Convert.ToDateTime("10 / 14 / 2009"), "dd/MM/yyyy")
            LastDate = Format(Convert.ToDateTime("10 / 14 / 2009").AddDays(TrialPeriod), "dd/MM/yyyy")
            FinalDate = funcEncrpt_Date(StartDate) + ";" + funcEncrpt_Date(LastDate)
            reg.SetValue("System_In", FinalDate)

            ' The timestamp format "dd/MM/yyyy;hh:mm:ss tt" is 22 characters, which is the length
            ' GetLastAccessDateTime requires.
            Dim strdate As String = Format(Today, "dd/MM/yyyy") & ";" & Format(TimeOfDay, "hh:mm:ss tt")
            reg.SetValue("System_Used", funcEncrpt_Date(strdate))
            reg.SetValue("AppName", "AppSecurity")
            reg.Close()
            Return True
        Catch exp As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns "LogIn" when the clock has not gone behind the stored last access, a message when it
    ''' has, and "" on an exception.
    ''' </summary>
    Public Function GetLastAccessDateTime() As String
        Dim reg As Microsoft.Win32.RegistryKey
        Try
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\AppSecurity", True)
            Dim mstrSystem_Used As String = CType(reg.GetValue("System_Used"), String)
            ' A value that is not exactly 22 characters long cannot be a stamp written by this
            ' class.
            If mstrSystem_Used = "" OrElse mstrSystem_Used.Length <> "22" Then
                Return "You have change some module,you are un-authorised to use the application."
            End If
            Dim strdate As String = Format(Today, "dd/MM/yyyy") & ";" & Format(TimeOfDay, "hh:mm:ss tt")

            ' Both stamps are compared as text, character by character, starting with the day
            ' digits.
            If strdate < funcDecrpt_Date(mstrSystem_Used) Then
                Return "You have change your system Date mannually,you are un-authorised to use the application."
            End If
            Return "LogIn"
        Catch exp As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Overwrites System_Used with the current date and time so later GetLastAccessDateTime calls
    ''' compare against it. Errors are ignored.
    ''' </summary>
    Public Sub SaveLastAceessDateTime()
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
            reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\AppSecurity", True)
            Dim strdate As String = Format(Today, "dd/MM/yyyy") & ";" & Format(TimeOfDay, "hh:mm:ss tt")
            FinalDateTime = funcEncrpt_Date(strdate)
            reg.SetValue("System_Used", FinalDateTime)
            reg.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the expiry message when the days used reach or pass the total. Only otherwise does
    ''' it store the remainder in RemainsDays1.
    ''' </summary>
    Public Function DisplayApplicationStatus(ByVal pDaysSystem_Used As Integer, ByVal pTotalDays As Integer) As String

        If pTotalDays < 0 Then
            Return "An error has occurred! The author has alloted you a trial period less than zero days, which is impossible. Please contact the author and tell him/her of this error."
        End If
        If pDaysSystem_Used >= pTotalDays Then
            Return "Your trial has expired!"
        End If
        RemainsDays1 = pTotalDays - pDaysSystem_Used
        Return "You have " + (pTotalDays - pDaysSystem_Used).ToString() + " days remaining in your free trial period."
    End Function
    ''' <summary>
    ''' Builds the install date from the three text parts and counts whole calendar days to now. It
    ''' returns 0 if any part fails to convert, which reads as no days used.
    ''' </summary>
    Public Function DiffDate(ByVal OrigDay As String, ByVal OrigMonth As String, ByVal OrigYear As String) As Integer
        Try
            Dim InstallDate As New DateTime(Convert.ToInt32(OrigYear), _
                            Convert.ToInt32(OrigMonth), Convert.ToInt32(OrigDay))

            Return Convert.ToInt32(DateDiff(DateInterval.Day, InstallDate, System.DateTime.Now))
        Catch
            Return 0
        End Try
    End Function
End Class

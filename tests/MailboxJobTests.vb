Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Runs the store jobs, free/busy posts and calendar appointments, on the run's copied store
''' folder. It reads back the items the program writes there as XML files, each holding a list of
''' named property elements. Items turns a folder into one dictionary per file, and FreeBusyFolder
''' builds the path of the public free/busy folder for the administrative group; both depend on the
''' StoreFolder of the run at hand. The appointments test starts its job without waiting, polls the
''' calendar folder, and then closes the status window to end the program's wait.
''' </summary>
Public Class MailboxJobTests

    ''' <summary>
    ''' A folder the job never created gives an empty list instead of an exception. Each item maps a
    ''' property's name attribute to its text, so a name that appears twice in one file makes
    ''' ToDictionary throw.
    ''' </summary>
    Private Shared Function Items(ByVal folder As String) As List(Of Dictionary(Of String, String))
        If Not Directory.Exists(folder) Then Return New List(Of Dictionary(Of String, String))
        Return Directory.GetFiles(folder, "*.xml").Select(Function(file) XDocument.Load(file).Root.Elements("property").ToDictionary(Function(p) p.Attribute("name").Value, Function(p) p.Value)).ToList()
    End Function

    ''' <summary>
    ''' The last segment is the administrative group's legacy DN with each slash written as %2F,
    ''' under server EX01.
    ''' </summary>
    Private Shared Function FreeBusyFolder(ByVal run As ProgramRun) As String
        Return Path.Combine(run.StoreFolder, "EX01", "Public Folders", "NON_IPM_SUBTREE", "SCHEDULE+ FREE BUSY", "EX:%2Fo=Example Org%2Fou=First Administrative Group")
    End Function

    <Fact>
    Public Sub FreeBusyPostsAreMadeForEveryUserOfTheOu()
        Using run As New ProgramRun()
            run.SelectOu("DC=example", "OU=TestData")
            run.Start({"chkFBData"})
            ' The seeded root user's post is excluded, and Single fails unless exactly one other
            ' post remains.
            Dim post As Dictionary(Of String, String) = Items(FreeBusyFolder(run)).Single(Function(i) i("PidTagSubject") <> "USER-/CN=RECIPIENTS/CN=ROOT")
            Assert.Equal("IPM.Post", post("PidTagMessageClass"))
            Assert.Equal("USER-/CN=RECIPIENTS/CN=ERIKA.MUSTER", post("PidTagSubject"))
            Assert.Equal("USER-/CN=RECIPIENTS/CN=ERIKA.MUSTER", post("PidTagNormalizedSubject"))
            Assert.Equal("Random Free/Busy data for test users." & vbLf, post("PidTagBody"))
            Assert.Contains("From: Free Busy Generator <freebusy@example.test>", post("PidTagTransportMessageHeaders"))
        End Using
    End Sub

    <Fact>
    Public Sub AUserWithoutMailboxDataIsLoggedAndTheRunGoesOn()
        ' A user entry with no mailbox attributes, placed ahead of the seeded directory inside the
        ' test data OU.
        Dim noMailbox As String = "dn: CN=No.Mailbox,OU=TestData,DC=example,DC=test" & vbLf & "objectClass: user" & vbLf & "objectCategory: person" & vbLf & vbLf
        Using run As New ProgramRun(noMailbox)
            run.SelectOu("DC=example", "OU=TestData")
            Dim log As String = run.Start({"chkFBData"})
            Assert.Contains("] Error creating FreeBusy EML File for CN=No.Mailbox: ", log)
            ' The seeded mailbox user still gets its post, so the failed entry did not stop the
            ' run.
            Assert.Contains(Items(FreeBusyFolder(run)), Function(i) i("PidTagSubject") = "USER-/CN=RECIPIENTS/CN=ERIKA.MUSTER")
        End Using
    End Sub

    <Fact>
    Public Sub AppointmentsFillTheCalendarOfEveryUserOfTheOu()
        Using run As New ProgramRun()
            run.SelectOu("DC=example", "OU=TestData")
            run.PressStart({"chkAppointMents"})
            ' From the 1st of this month to the day before the last day of next month; the program
            ' then waits 16 minutes before it logs off, which closing the status window ends.
            Dim first As New Date(Today.Year, Today.Month, 1, 13, 0, 0)
            ' Counts the appointments as this month's days plus next month's minus one; for
            ' example, 31 + 30 - 1 = 60.
            Dim days As Integer = Date.DaysInMonth(first.Year, first.Month) + Date.DaysInMonth(first.AddMonths(1).Year, first.AddMonths(1).Month) - 1
            Dim calendar As String = Path.Combine(run.StoreFolder, "EX01", "Erika.Muster", "Calendar")
            ' Polls until every appointment file exists, since PressStart does not wait and the
            ' program keeps its thread busy afterwards.
            ProgramRun.WaitUntil(Function() Directory.Exists(calendar) AndAlso Directory.GetFiles(calendar, "*.xml").Length = days)
            ' Every start is written in the same sortable format, so ordering by the text is
            ' ordering by date.
            Dim appointments As List(Of Dictionary(Of String, String)) = Items(calendar).OrderBy(Function(i) i("PidLidAppointmentStartWhole")).ToList()
            Assert.Equal(days, appointments.Count)
            For day As Integer = 0 To days - 1
                ' Status and hour change every 15 days: days 0 to 14 are busy at 14:00, days 15 to
                ' 29 free at 15:00, days 30 to 44 out of office at 16:00, and later days tentative
                ' at 17:00.
                Dim status As String = If(day < 15, "olBusy", If(day < 30, "olFree", If(day < 45, "olOutOfOffice", "olTentative")))
                Dim hours As Integer = If(day < 15, 1, If(day < 30, 2, If(day < 45, 3, 4)))
                Dim appointment As Dictionary(Of String, String) = appointments(day)
                Assert.Equal("IPM.Appointment", appointment("PidTagMessageClass"))
                Assert.Matches("^Meeting with \w+ \w+, ", appointment("PidTagSubject"))
                Assert.Equal("This Appointment has been auto generated for any testing purpose.", appointment("PidTagBody"))
                Assert.Equal("60", appointment("PidLidAppointmentDuration"))
                ' Each start is the 1st at 13:00 plus the day index and 1 to 4 hours; for example,
                ' day 20 gives the 21st at 15:00.
                Assert.Equal(first.AddDays(day).AddHours(hours).ToString("s"), appointment("PidLidAppointmentStartWhole"))
                Assert.Equal(status, appointment("PidLidBusyStatus"))
            Next
            ' The close is queued with BeginInvoke, and WaitForInput then waits for the program to
            ' finish the run.
            run.MainForm.BeginInvoke(New Action(Sub() run.OpenForm("frmStatus").Close()))
            run.WaitForInput()
            Assert.True(run.Ui(Function() run.MainForm.Visible))
            Assert.Contains("Created Appointments for Users in selected OU: " & days, ProgramRun.Log())
        End Using
    End Sub

End Class

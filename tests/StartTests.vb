Imports System.IO
Imports Xunit

''' <summary>
''' Checks the program's start: the main window's visible job boxes, label and buttons, a random
''' person drawn from the Names files, and that Quit ends the process with exit code zero. The first
''' two tests run the program in-process through ProgramRun. The Quit test instead launches
''' nsTDT.exe under mono and clicks it with xdotool, finding its window by comparing the visible
''' top-level windows before and after the launch.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartOpensTheMainWindow()
        Using run As New ProgramRun()
            Dim form As Form = run.MainForm
            Assert.NotNull(form.Icon)
            Dim visibleTexts As New List(Of String)
            ' Takes only the visible check boxes directly inside GroupBox2, read on the program's
            ' thread; their texts are sorted before the compare, so order does not matter.
            run.Ui(Sub() visibleTexts = form.Controls.Find("GroupBox2", False)(0).Controls.Cast(Of Control)().Where(Function(c) c.Visible AndAlso TypeOf c Is CheckBox).Select(Function(c) c.Text).ToList())
            Assert.Equal({"Create Contact-Objects", "Create Random Appointments", "Create Random Free/Busy EML Files", "Create User-Objects"}, visibleTexts.OrderBy(Function(t) t))
            Assert.Equal("Test Data OU", ProgramRun.Find(Of Label)(form, "Label1").Text)
            For Each button As String In {"cmdSelectOU", "cmdStart", "cmdQuit"}
                Assert.True(ProgramRun.Find(Of Button)(form, button).Visible)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ARandomPersonIsMadeFromTheNamesFiles()
        Using run As New ProgramRun()
            Dim person As nsTDT.csRandomPerson = New nsTDT.csNames()._GetRandomPerson()
            Dim names As Func(Of String, String()) = Function(file) IO.File.ReadAllLines(IO.Path.Combine(ProgramRun.Folder, "Names", file & ".csv"))
            Assert.Contains(person.GivenName, names("GivenNames"))
            Assert.Contains(person.SurName, names("SurNames"))
            ' Streets lines are compared with their spaces removed, matching how the person's
            ' Street is formed.
            Assert.Contains(person.Street, names("Streets").Select(Function(s) s.Replace(" ", "")))
            Assert.Contains(person.PostCodeAndCity, names("PostCodes_Cities"))
            Assert.Contains(person.Country, names("Countries"))
        End Using
    End Sub

    <Fact>
    Public Sub QuitEndsTheProgram()
        ' Mono puts no process id on its windows: the program's window is the visible top-level window that its start adds.
        Dim windowsBefore As String() = TopLevelWindows()
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(ProgramRun.Folder, "nsTDT.exe") & """") With {.UseShellExecute = False})
        Try
            Dim window As String = ""
            ProgramRun.WaitUntil(Function()
                                     ' The first visible top-level window that was not there
                                     ' before the launch is taken as the program's.
                                     window = TopLevelWindows().Except(windowsBefore).FirstOrDefault()
                                     Return window IsNot Nothing
                                 End Function)
            ' The middle of Quit (481,164, 75 by 23 on the 559 by 192 form), scaled as the window is.
            Dim size As String() = Xdotool("getwindowgeometry " & window).Split(" "c).Last().Split("x"c)
            ' Scales Quit's centre 518,175 from the 559 by 192 form to the real window; for
            ' example, a 1118 by 384 window gives 1036,350.
            Dim click As String = "mousemove --window " & window & " " & (518 * CInt(size(0)) \ 559) & " " & (175 * CInt(size(1)) \ 192) & " click 1"
            ' Clicks up to 15 times, waiting 2 seconds after each, since the window may not take
            ' input at first.
            For attempt As Integer = 1 To 15
                Xdotool(click)
                If program.WaitForExit(2000) Then Exit For
            Next
            Assert.True(program.HasExited)
            Assert.Equal(0, program.ExitCode)
        Finally
            ' Kills the process if any step failed, so no program is left running.
            If Not program.HasExited Then program.Kill()
        End Try
    End Sub

    Private Shared Function TopLevelWindows() As String()
        ' xdotool prints one window id per line, and empty lines are dropped.
        Return Xdotool("search --onlyvisible --maxdepth 1 --name .").Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Xdotool(ByVal arguments As String) As String
        ' Output is read to the end before waiting for exit, so a full pipe cannot stall the tool.
        Dim command As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = command.StandardOutput.ReadToEnd().Trim()
        command.WaitForExit()
        Return output
    End Function

End Class

Imports System.IO
Imports System.Threading
Imports System.DirectoryServices

''' <summary>
''' Starts nsTDT from its entry point on a thread of its own, as its start command does, on copies of
''' the seeded directory and store, and works its windows as a person would.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Application.StartupPath
    Public Const Domain As String = "LDAP://example.test/"
    Public Const TestDataOu As String = "OU=TestData,DC=example,DC=test"
    Public ReadOnly DirectoryFile As String
    Public ReadOnly StoreFolder As String
    Private ReadOnly mWork As String
    Public ReadOnly MainForm As Form
    Private ReadOnly mThread As Thread
    Private ReadOnly mFormsBefore As New List(Of Form)
    Private ReadOnly mIdle As New ManualResetEventSlim()
    Private mArmed As Boolean

    ''' <param name="extraLdif">Entries put before those of the seeded directory in its copy.</param>
    Public Sub New(Optional ByVal extraLdif As String = "")
        mWork = Path.Combine(Path.GetTempPath(), "nsTDT-" & Guid.NewGuid().ToString("N"))
        DirectoryFile = Path.Combine(mWork, "directory.ldif")
        StoreFolder = Path.Combine(mWork, "Store")
        For Each source As String In Directory.GetFiles(Path.Combine(Folder, "Store"), "*", SearchOption.AllDirectories)
            Dim target As String = StoreFolder & source.Substring(Path.Combine(Folder, "Store").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(source, target)
        Next
        File.WriteAllText(DirectoryFile, extraLdif & File.ReadAllText(Path.Combine(Folder, "directory.ldif")))
        Environment.SetEnvironmentVariable("NSTDT_DIRECTORY_FILE", DirectoryFile)
        Environment.SetEnvironmentVariable("NSTDT_STORE_FOLDER", StoreFolder)
        For Each log As String In Directory.GetFiles(Folder, "Log_*.log")
            File.Delete(log)
        Next
        ' The program adds its windows to OpenForms under this lock.
        SyncLock Application.OpenForms
            mFormsBefore.AddRange(Application.OpenForms.Cast(Of Form)())
        End SyncLock
        AddHandler Application.Idle, AddressOf OnIdle
        mThread = New Thread(Sub() GetType(nsTDT.frmMain).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.IsBackground = True
        mThread.Start()
        Dim main As Form = Nothing
        WaitUntil(Function()
                      SyncLock Application.OpenForms
                          main = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "frmMain" AndAlso f.IsHandleCreated AndAlso Not mFormsBefore.Contains(f))
                      End SyncLock
                      Return main IsNot Nothing
                  End Function)
        MainForm = main
        WaitForInput()
    End Sub

    ''' <summary>On the program's thread, when its message loop or a modal window's has nothing left to do.</summary>
    Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        If mArmed Then
            mArmed = False
            mIdle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Waits until the program waits for the user: all that was posted to its thread before is done,
    ''' and its main window, or the modal window open over it, is idle. Not while a handler runs, since
    ''' DoEvents raises no Idle.
    ''' </summary>
    Public Sub WaitForInput()
        mIdle.Reset()
        MainForm.BeginInvoke(New Action(Sub() mArmed = True))
        If Not mIdle.Wait(TimeSpan.FromSeconds(120)) Then Throw New TimeoutException("The program does not wait for input.")
    End Sub

    ''' <summary>The shown window of this run of that name (any name: Nothing) but the main one.</summary>
    Public Function OpenForm(ByVal name As String) As Form
        Return Ui(Function() Application.OpenForms.Cast(Of Form)().Single(Function(f) (name Is Nothing OrElse f.Name = name) AndAlso f.Visible AndAlso Not mFormsBefore.Contains(f) AndAlso f IsNot MainForm))
    End Function

    Public Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60)
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Runs on the program's thread and waits for it.</summary>
    Public Sub Ui(ByVal action As Action)
        MainForm.Invoke(action)
    End Sub

    Public Function Ui(Of T)(ByVal getter As Func(Of T)) As T
        Return DirectCast(MainForm.Invoke(getter), T)
    End Function

    Public Sub Click(ByVal form As Form, ByVal name As String)
        MainForm.BeginInvoke(New Action(Sub() Find(Of Button)(form, name).PerformClick()))
    End Sub

    ''' <summary>Select, then the node at that path of names in the tree, then OK.</summary>
    Public Sub SelectOu(ParamArray ByVal names As String())
        Click(MainForm, "cmdSelectOU")
        WaitForInput()
        Dim dialog As Form = OpenForm("frmOuIOV")
        Ui(Sub()
               Dim tree As TreeView = Find(Of TreeView)(dialog, "tvOU")
               Dim nodes As TreeNodeCollection = tree.Nodes
               For Each name As String In names
                   tree.SelectedNode = nodes.Cast(Of TreeNode)().First(Function(n) n.Text = name)
                   nodes = tree.SelectedNode.Nodes
               Next
           End Sub)
        Click(dialog, "cmdOK")
        WaitForInput()
    End Sub

    ''' <summary>Ticks the job boxes, fills the count boxes by name and presses Start.</summary>
    Public Sub PressStart(ByVal checks As String(), Optional ByVal counts As Dictionary(Of String, String) = Nothing)
        Ui(Sub()
               For Each check As String In checks
                   Find(Of CheckBox)(MainForm, check).Checked = True
               Next
               If counts IsNot Nothing Then
                   For Each count As KeyValuePair(Of String, String) In counts
                       Find(Of TextBox)(MainForm, count.Key).Text = count.Value
                   Next
               End If
           End Sub)
        Click(MainForm, "cmdStart")
    End Sub

    ''' <summary>PressStart, then waits for the run to end and returns its log.</summary>
    Public Function Start(ByVal checks As String(), Optional ByVal counts As Dictionary(Of String, String) = Nothing) As String
        PressStart(checks, counts)
        WaitForInput()
        Return Log()
    End Function

    ''' <summary>The one log that the program has written since this run began.</summary>
    Public Shared Function Log() As String
        Return File.ReadAllText(Directory.GetFiles(Folder, "Log_*.log").Single())
    End Function

    ''' <summary>The objects of that class right below the test data OU, read from the directory.</summary>
    Public Shared Function Objects(ByVal objectClass As String) As List(Of DirectoryEntry)
        Return New DirectoryEntry(Domain & TestDataOu).Children.Cast(Of DirectoryEntry)().Where(Function(e) e.SchemaClassName.Equals(objectClass, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>LDIF of a contact, or a user with an account name, for every pair of names in the Names files.</summary>
    Public Shared Function EveryName(ByVal objectClass As String, ByVal parentDn As String) As String
        Dim text As New Text.StringBuilder
        For Each given As String In File.ReadAllLines(Path.Combine(Folder, "Names", "GivenNames.csv"))
            For Each surname As String In File.ReadAllLines(Path.Combine(Folder, "Names", "SurNames.csv"))
                Dim name As String = given & "." & surname
                text.AppendLine("dn: CN=" & name & "," & parentDn).AppendLine("objectClass: " & objectClass).AppendLine("cn: " & name)
                If objectClass = "user" Then text.AppendLine("sAMAccountName: " & name)
                text.AppendLine()
            Next
        Next
        Return text.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mThread.IsAlive Then MainForm.BeginInvoke(New Action(AddressOf MainForm.Close))
        ' A run that waits on its thread, as the appointments do, is stopped there. The aborted
        ' thread still runs its Catch blocks, which write to the status window; the next run starts
        ' only after it has ended, since two threads working on windows at once can stall X.
        If Not mThread.Join(5000) Then mThread.Abort()
        If Not mThread.Join(60000) Then Throw New TimeoutException("The program's thread does not end.")
        RemoveHandler Application.Idle, AddressOf OnIdle
        Directory.Delete(mWork, True)
    End Sub

End Class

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
        mFormsBefore.AddRange(Application.OpenForms.Cast(Of Form)())
        mThread = New Thread(Sub() GetType(nsTDT.frmMain).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.IsBackground = True
        mThread.Start()
        MainForm = WaitForForm("frmMain")
    End Sub

    ''' <summary>The open window of this run of that name (any name: Nothing), once it is shown.</summary>
    Public Function WaitForForm(ByVal name As String) As Form
        For attempt As Integer = 1 To 600
            Dim found As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) (name Is Nothing OrElse f.Name = name) AndAlso f.Visible AndAlso Not mFormsBefore.Contains(f) AndAlso f IsNot MainForm)
            If found IsNot Nothing Then Return found
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("No window " & name)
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

    Public Sub Click(ByVal form As Form, ByVal name As String)
        form.BeginInvoke(New Action(Sub() Find(Of Button)(form, name).PerformClick()))
    End Sub

    ''' <summary>Select, then the node at that path of names in the tree, then OK.</summary>
    Public Sub SelectOu(ParamArray ByVal names As String())
        Click(MainForm, "cmdSelectOU")
        Dim dialog As Form = WaitForForm("frmOuIOV")
        dialog.Invoke(New Action(Sub()
                                     Dim tree As TreeView = Find(Of TreeView)(dialog, "tvOU")
                                     Dim nodes As TreeNodeCollection = tree.Nodes
                                     For Each name As String In names
                                         tree.SelectedNode = nodes.Cast(Of TreeNode)().First(Function(n) n.Text = name)
                                         nodes = tree.SelectedNode.Nodes
                                     Next
                                 End Sub))
        Click(dialog, "cmdOK")
        WaitUntil(Function() Find(Of TextBox)(MainForm, "txtOU").Text = names.Last().Split("="c)(1))
    End Sub

    ''' <summary>Waits until the program's thread has done what it was doing.</summary>
    Public Sub Sync()
        MainForm.Invoke(New Action(Sub() Return))
    End Sub

    ''' <summary>Ticks the job boxes, fills the count boxes by name and presses Start; waits for the log.</summary>
    Public Function Start(ByVal checks As String(), Optional ByVal counts As Dictionary(Of String, String) = Nothing) As String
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
        WaitUntil(Function() Directory.GetFiles(Folder, "Log_*.log").Length > 0 AndAlso MainForm.Visible, 120)
        Return File.ReadAllText(Directory.GetFiles(Folder, "Log_*.log")(0))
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
        ' A run that waits on its thread, as the appointments do, is stopped there.
        If Not mThread.Join(5000) Then mThread.Abort()
        Directory.Delete(mWork, True)
    End Sub

End Class

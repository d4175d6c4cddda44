Imports System.DirectoryServices
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Drives the program's directory jobs and checks what they leave behind: objects under the test
''' data OU, the LDIF text of the directory file, and the log. Each test opens its own ProgramRun in
''' a Using block, so it works on fresh copies of the directory and store and starts with no log. A
''' test chooses the OU through the tree dialog with SelectOu before Start, because starting without
''' an OU only shows a message. Some tests seed extra LDIF through the constructor to make name
''' clashes happen.
''' </summary>
Public Class DirectoryJobTests

    ''' <summary>
    ''' Builds the one-entry map from count box name to typed text that PressStart fills in; the
    ''' count stays a string so that text which is no number can be typed.
    ''' </summary>
    Private Shared Function Counts(ByVal box As String, ByVal count As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{box, count}}
    End Function

    ''' <summary>
    ''' Reads every value of an attribute as strings in stored order, so whole multi-valued lists
    ''' such as proxyAddresses or showInAddressBook can be compared with one Assert.Equal.
    ''' </summary>
    Private Shared Function Values(ByVal entry As DirectoryEntry, ByVal name As String) As String()
        Return entry.Properties(name).Cast(Of Object)().Select(Function(v) CStr(v)).ToArray()
    End Function

    <Fact>
    Public Sub SelectPutsTheChosenUnitIntoTheBox()
        Using run As New ProgramRun()
            Dim box As TextBox = ProgramRun.Find(Of TextBox)(run.MainForm, "txtOU")
            run.Click(run.MainForm, "cmdSelectOU")
            run.WaitForInput()
            Dim dialog As Form = run.OpenForm("frmOuIOV")
            Dim tree As TreeView = ProgramRun.Find(Of TreeView)(dialog, "tvOU")
            ' Runs on the program's thread. It selects the root's second child and then returns
            ' the dialog title, the root text, and each child's text followed by its children
            ' joined by slashes; a child with no children ends in a bare slash, as CN=Users/ does.
            Dim shown As List(Of String) = run.Ui(Function()
                                                      Dim root As TreeNode = tree.Nodes(0)
                                                      tree.SelectedNode = root.Nodes(1)
                                                      Return {dialog.Text, root.Text}.Concat(root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text & "/" & String.Join("/", n.Nodes.Cast(Of TreeNode)().Select(Function(c) c.Text)))).ToList()
                                                  End Function)
            Assert.Equal({"Choose Test Data OU choose structure", "DC=example", "CN=Users/", "OU=TestData/OU=Sales"}, shown)
            run.Click(dialog, "cmdOK")
            run.WaitForInput()
            ' OK puts the chosen node's name into the box without its OU= prefix: OU=TestData
            ' shows as TestData.
            Assert.Equal("TestData", run.Ui(Function() box.Text))

            ' A double-click chooses too; the dialog builds its tree anew each time it opens.
            run.Click(run.MainForm, "cmdSelectOU")
            run.WaitForInput()
            run.Ui(Sub()
                       ' tree and dialog are the objects found at the first opening and are reused
                       ' here; by the order shown above, Nodes(0).Nodes(1).Nodes(0) is OU=Sales
                       ' under OU=TestData.
                       tree.SelectedNode = tree.Nodes(0).Nodes(1).Nodes(0)
                       ' OnDoubleClick is protected, so it is invoked through reflection on
                       ' Control to raise the tree's DoubleClick handlers as a real double-click
                       ' would.
                       GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tree, {EventArgs.Empty})
                   End Sub)
            run.WaitForInput()
            Assert.Equal("Sales", run.Ui(Function() box.Text))

            ' Cancel leaves the box as it was.
            run.Click(run.MainForm, "cmdSelectOU")
            run.WaitForInput()
            ' Selecting CN=Users makes a different choice than the box holds, so an unchanged box
            ' after Cancel shows the choice was dropped.
            run.Ui(Sub() tree.SelectedNode = tree.Nodes(0).Nodes(0))
            run.Click(dialog, "cmdAbbrechen")
            run.WaitForInput()
            Assert.False(run.Ui(Function() dialog.Visible))
            Assert.Equal("Sales", run.Ui(Function() box.Text))
            Assert.Equal(ProgramRun.Domain & "OU=Sales," & ProgramRun.TestDataOu, DirectCast(box.Tag, DirectoryEntry).Path)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutOuSaysSelectOuAndCreatesNothing()
        Using run As New ProgramRun()
            ' The file text is kept so the last assert can show that nothing was written to the
            ' directory.
            Dim before As String = File.ReadAllText(run.DirectoryFile)
            run.PressStart({"chkUser"}, Counts("txtNoUser", "1"))
            run.WaitForInput()
            ' Passing Nothing returns the single new visible window whatever its name, which here
            ' is the message box.
            Dim message As Form = run.OpenForm(Nothing)
            ' The message text is read by reflection from the message form's private msgbox_text
            ' field before the form is closed.
            Dim text As Object = message.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(message)
            run.Ui(AddressOf message.Close)
            run.WaitForInput()
            Assert.Equal("Select OU", text)
            Assert.Equal(before, File.ReadAllText(run.DirectoryFile))
        End Using
    End Sub

    <Fact>
    Public Sub CreateUsersMakesMailEnabledUsersInTheOu()
        Using run As New ProgramRun()
            ' SelectOu walks the tree by node text from the root, first DC=example and then
            ' OU=TestData, and then presses OK.
            run.SelectOu("DC=example", "OU=TestData")
            run.Start({"chkUser"}, Counts("txtNoUser", "2"))
            ' CN=root in CN=Users is the template whose Exchange attributes each new user must
            ' carry.
            Dim template As New DirectoryEntry(ProgramRun.Domain & "CN=root,CN=Users,DC=example,DC=test")
            Dim users As List(Of DirectoryEntry) = ProgramRun.Objects("user")
            Assert.Equal(2, users.Count)
            Dim directoryText As String = File.ReadAllText(run.DirectoryFile)
            For Each user As DirectoryEntry In users
                Dim sam As String = CStr(user.Properties("sAMAccountName").Value)
                ' The account name is the given name and surname joined by a dot; for example,
                ' given name X and surname Y give X.Y.
                Assert.Equal(sam, user.Properties("givenName").Value & "." & user.Properties("sn").Value)
                ' The UPN is the account name, then one digit, 1 or 2, then @example.test; the
                ' last assert checks that the two users take one digit each.
                Assert.Matches("^" & Regex.Escape(sam) & "[12]@example\.test$", CStr(user.Properties("userPrincipalName").Value))
                ' Bit 2 of userAccountControl is the account-disabled flag, so a zero result means
                ' each user was created enabled.
                Assert.Equal(0, CInt(user.Properties("userAccountControl").Value) And 2)
                Assert.Equal("123qweQWE", user.Properties("userPassword").Value)
                Assert.Equal(sam, user.Properties("mailNickname").Value)
                Assert.StartsWith(user.Properties("sn").Value & ", " & user.Properties("givenName").Value & " (from ", CStr(user.Properties("displayName").Value))
                ' These attributes must equal the template's value lists exactly, in count and in
                ' order.
                For Each copied As String In {"msExchHomeServerName", "homeMTA", "homeMDB", "showInAddressBook", "msExchVersion", "msExchRecipientDisplayType", "msExchRecipientTypeDetails", "msExchMobileMailboxFlags"}
                    Assert.Equal(Values(template, copied), Values(user, copied))
                Next
                Assert.Equal("/o=Example Org/ou=First Administrative Group/cn=Recipients/cn=" & sam, user.Properties("legacyExchangeDN").Value)
                Assert.Equal(sam & "@example.test", user.Properties("mail").Value)
                ' proxyAddresses holds exactly these two values in this order: the primary SMTP
                ' address, then the X400 address with the account name as S=.
                Assert.Equal({"SMTP:" & sam & "@example.test", "X400:C=DE;A= ;P=Erste Organisati;O=Exchange;S=" & sam & ";"}, Values(user, "proxyAddresses"))
                Assert.Matches("^[A-Za-z]+ \d+$", CStr(user.Properties("streetAddress").Value))
                Assert.Equal("Randomcompany Ltd.", user.Properties("company").Value)
                Assert.Matches("^\d{5}$", CStr(user.Properties("postalCode").Value))
                ' Only the mailbox GUID's 16-byte length is fixed, so its value is not checked.
                Assert.Equal(16, DirectCast(user.Properties("msExchMailboxGUID").Value, Byte()).Length)
                ' The template's descriptor, with the ACE for the running account added.
                Dim descriptor As String = Regex.Match(directoryText, "dn: CN=" & Regex.Escape(sam) & ",[^\n]*\n(?:[^\n]+\n)*?msExchMailboxSecurityDescriptor:: (\S+)").Groups(1).Value
                Assert.Equal("131073;0;2;0;;;NT AUTHORITY\SELF" & vbLf & "131075;0;2;0;;;" & Environment.UserDomainName & "\" & Environment.UserName & vbLf,
                             Encoding.UTF8.GetString(Convert.FromBase64String(descriptor)))
            Next
            ' Takes the last character of each UPN's part before @ and sorts them, so the two
            ' users must carry 1 and 2 once each.
            Assert.Equal({"1", "2"}, users.Select(Function(u) CStr(u.Properties("userPrincipalName").Value).Split("@"c)(0).Last().ToString()).OrderBy(Function(i) i))
        End Using
    End Sub

    <Fact>
    Public Sub ATemplateWithOneAddressListGivesThatListToNewUsers()
        Using run As New ProgramRun()
            ' Deleting the template's showInAddressBook value that begins CN=All Users leaves it
            ' one address list; the file is edited before the job reads it.
            File.WriteAllText(run.DirectoryFile, Regex.Replace(File.ReadAllText(run.DirectoryFile), "showInAddressBook: CN=All Users,[^\n]*\n", ""))
            run.SelectOu("DC=example", "OU=TestData")
            run.Start({"chkUser"}, Counts("txtNoUser", "1"))
            Dim template As New DirectoryEntry(ProgramRun.Domain & "CN=root,CN=Users,DC=example,DC=test")
            ' Confirms the edit left exactly one value, so the next assert tests the single-list
            ' case.
            Assert.Single(Values(template, "showInAddressBook"))
            ' Single also fails unless the job made exactly one user.
            Assert.Equal(Values(template, "showInAddressBook"), Values(ProgramRun.Objects("user").Single(), "showInAddressBook"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateContactsMakesMailContactsInTheOu()
        Using run As New ProgramRun()
            run.SelectOu("DC=example", "OU=TestData")
            Dim log As String = run.Start({"chkContact"}, Counts("txtNoContact", "2"))
            Dim contacts As List(Of DirectoryEntry) = ProgramRun.Objects("contact")
            ' Contacts have no account name to check, so two of them may draw the same name; the
            ' second is then logged as existing.
            Assert.Equal(2, contacts.Count + Regex.Matches(log, "\] Error: The object already exists\.").Count)
            For Each contact As DirectoryEntry In contacts
                Dim nickname As String = CStr(contact.Properties("mailNickname").Value)
                Assert.Equal(nickname, contact.Properties("givenName").Value & "." & contact.Properties("sn").Value)
                ' A contact's RDN is CN= plus its nickname, so two contacts drawing the same names
                ' clash and cause the existing-object error counted above.
                Assert.Equal("CN=" & nickname, contact.Name)
                ' mail and targetAddress use the fixed external domain TestDomain.Nobody.org, not
                ' example.test.
                Assert.Equal(nickname & "@TestDomain.Nobody.org", contact.Properties("mail").Value)
                Assert.Equal("SMTP:" & nickname & "@TestDomain.Nobody.org", contact.Properties("targetAddress").Value)
                Assert.StartsWith(contact.Properties("sn").Value & ", " & contact.Properties("givenName").Value & " (from ", CStr(contact.Properties("displayName").Value))
                Assert.Equal("/o=Example Org/ou=First Administrative Group/cn=Recipients/cn=" & nickname, contact.Properties("legacyExchangeDN").Value)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EachRunWritesItsStatusLinesAndSummaryToALog()
        Using run As New ProgramRun()
            run.SelectOu("DC=example", "OU=TestData")
            Dim log As String = run.Start({"chkUser", "chkContact"}, New Dictionary(Of String, String) From {{"txtNoUser", "1"}, {"txtNoContact", "1"}})
            ' Exactly one log exists, because ProgramRun deleted the earlier ones. Its name holds
            ' the year, month and day, then the hour, minute and second, with h before .log; every
            ' part after the year may have one or two digits.
            Assert.Matches("^Log_\d{4}-\d{1,2}-\d{1,2}@\d{1,2}-\d{1,2}-\d{1,2}h\.log$", Path.GetFileName(Directory.GetFiles(ProgramRun.Folder, "Log_*.log").Single()))
            ' The log must begin with a bracketed stamp and Creating User followed by two names.
            ' The contact line comes later, after a newline.
            Assert.Matches("^\[[^\]]+\] Creating User \w+ \w+, ", log)
            Assert.Matches("\n\[[^\]]+\] Creating Contact \w+ \w+, ", log)
            ' The summary lines end in CRLF and come in this order: users, then contacts.
            Assert.Contains("Summary:" & vbCrLf & "Created User: 1" & vbCrLf & "Created Contacts: 1" & vbCrLf, log)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheStatusWindowStopsTheRun()
        Using run As New ProgramRun()
            run.SelectOu("DC=example", "OU=TestData")
            ' 500 users keep the run busy long enough to close its status window partway through;
            ' PressStart does not wait for the run to end.
            run.PressStart({"chkUser"}, Counts("txtNoUser", "500"))
            ' Polls the directory file until a user entry appears under the test data OU, which
            ' shows the run has begun creating.
            ProgramRun.WaitUntil(Function() File.ReadAllText(run.DirectoryFile).Contains("," & ProgramRun.TestDataOu & vbLf & "objectClass: top" & vbLf & "objectClass: User"))
            ' The window closes in the run's DoEvents before its next user. That user is finished;
            ' no other is begun.
            Dim status As Form = run.OpenForm("frmStatus")
            ' Close and the count run in one call on the program's thread, inside the run's
            ' DoEvents, so the run is paused between them and the count is exact.
            Dim createdBeforeClose As Integer = run.Ui(Function()
                                                           status.Close()
                                                           Return ProgramRun.Objects("user").Count
                                                       End Function)
            run.WaitForInput()
            Assert.True(run.Ui(Function() run.MainForm.Visible))
            ' Exactly one user is added after the close, and the main window is visible again.
            Assert.Equal(createdBeforeClose + 1, ProgramRun.Objects("user").Count)
            ' The stopped run still writes its summary.
            Assert.Contains("Created User: " & (createdBeforeClose + 1) & vbCrLf, ProgramRun.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ACnThatExistsIsLoggedAsAnErrorAndTheRunGoesOn()
        ' Seeds a contact for every given name and surname pair under the test data OU, so every
        ' CN a new user can draw is already taken.
        Using run As New ProgramRun(ProgramRun.EveryName("contact", ProgramRun.TestDataOu))
            run.SelectOu("DC=example", "OU=TestData")
            Dim log As String = run.Start({"chkUser"}, Counts("txtNoUser", "2"))
            ' Both users fail with the existing-object error, and the run still reaches its
            ' summary, showing zero created.
            Assert.Equal(2, Regex.Matches(log, "\] Error: The object already exists\.").Count)
            Assert.Contains("Created User: 0", log)
            Assert.Empty(ProgramRun.Objects("user"))
        End Using
    End Sub

    <Fact>
    Public Sub ACountThatIsNoNumberSkipsToTheLog()
        Using run As New ProgramRun()
            run.SelectOu("DC=example", "OU=TestData")
            ' The bad user count stops the run before the contact job, although the contact count
            ' is valid: no contact is made and the summary shows zero.
            Dim log As String = run.Start({"chkUser", "chkContact"}, New Dictionary(Of String, String) From {{"txtNoUser", "two"}, {"txtNoContact", "1"}})
            Assert.Matches("\] Error: .*two", log)
            Assert.Contains("Created Contacts: 0", log)
            Assert.Empty(ProgramRun.Objects("contact"))
        End Using
    End Sub

    <Fact>
    Public Sub ANameThatTheDirectoryHoldsIsNotDrawn()
        ' Seeds a user with an account name for every name pair in CN=Users, so every pair the
        ' names can form already exists in the directory.
        Using run As New ProgramRun(ProgramRun.EveryName("user", "CN=Users,DC=example,DC=test"))
            ' With every pair taken, the draw returns Nothing instead of a person.
            Assert.Null(New nsTDT.csNames()._GetRandomPerson())
        End Using
    End Sub

End Class

' Fills a chosen directory OU with test data and writes a summary log: mail-enabled users,
' contacts, groups, dynamic distribution lists, free/busy post items and calendar appointments.
' cmdSelectOU stores the chosen OU entry in txtOU.Tag. cmdStart then copies mailbox-related
' attributes and address-book values from the signed-in user's entry and runs each checked step in
' a fixed order. State shared across methods: myNames supplies random people, bCancel stops work
' between items, iFBCreated counts appointments, and deCurrentUser is kept for a retry.
' _getFBtargetfolder finds a public-folder target through Redemption, and _createFBforUser fills
' one user's calendar; progress goes to frmStatus.txtStatus, which becomes the log.
Imports Redemption
Imports System.DirectoryServices

''' <summary>
''' The form is hidden while a run is in progress and shown again after the log is written. Its
''' check boxes and count boxes decide which creation steps cmdStart runs.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Source of random people for user, contact and appointment names. cmdStart replaces it at
    ''' every run, and _createFBforUser reads it, so appointments only work after cmdStart has
    ''' assigned it.
    ''' </summary>
    Public myNames As csNames
    ''' <summary>
    ''' Incremented once per calendar item added in _createFBforUser, reset at the start of each run
    ''' and reported in the log summary.
    ''' </summary>
    Public iFBCreated As Integer = 0
    ''' <summary>
    ''' Signed-in user's entry from the start of the run. The free/busy loop reassigns its local
    ''' deUser to each search result, so this field keeps the original for the retry path.
    ''' </summary>
    Public deCurrentUser As DirectoryEntry


    ''' <summary>
    ''' frmOuIOV.strReturnPath works both ways: it is set to the dialog caption before showing and
    ''' read back as the chosen entry path after OK. The entry goes into txtOU.Tag, where every
    ''' creation step binds to it. Only txtOU.Text is tested in cmdStart. On an error the message
    ''' box appears and the previous selection stays, because Text and Tag are set only after the
    ''' bind and name read succeed.
    ''' </summary>
    Private Sub cmdSelectOU_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectOU.Click
        Try
            frmOuIOV.strReturnPath = "Choose Test Data OU"
            If frmOuIOV.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim myNewDirEntry As New DirectoryEntry(frmOuIOV.strReturnPath)
                txtOU.Text = myNewDirEntry.Properties("name").Value.ToString
                txtOU.Tag = myNewDirEntry
            End If
        Catch ex As Exception
            MsgBox("Error selecting OU: " & ex.Message)
        End Try

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim newNames As New csNames
    End Sub

    ''' <summary>
    ''' Derives the mail domain and legacy DN prefix from the signed-in user, then runs users,
    ''' free/busy items, appointments, contacts, groups and dynamic lists in that order, each only
    ''' if checked. Per-item failures are logged and the loop moves on. A failure outside the
    ''' per-item handlers, such as a non-numeric user count, skips every later step, and the log is
    ''' still written.
    ''' </summary>
    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click
        ' bCancel is checked between items, so a cancel takes effect only after the current object
        ' is finished. The remaining steps are then skipped and the log is still written.
        bCancel = False

        Dim i As Integer
        ' Each counter is incremented right after the first successful commit of its object, so an
        ' object counts as created even if later attribute writes on it fail.
        Dim numGroupCreated As Integer = 0
 
        Dim numDDLCreated As Integer = 0
        Dim numContactsCreated As Integer = 0

        Dim numUsersCreated As Integer = 0
        iFBCreated = 0

        Dim homeServer As String, homeMta As String, homeMdb As String

        homeServer = ""
        homeMta = ""
        homeMdb = ""

        ' These hold values copied from the signed-in user to each new user and dynamic list.
        ' Their empty defaults remain when a source value cannot be read, and the later writes of
        ' them sit in their own Try blocks.
        Dim mobileMailboxFlags As String, rcptDisplayType As String, rcptTypeDetails As Object
        Dim exchVersion As Object
        exchVersion = Nothing
        mobileMailboxFlags = ""
        rcptDisplayType = ""
        rcptTypeDetails = Nothing
        Dim myLegacyExchangeDn As String = ""
        Dim mySmtpAddress As String = ""

        ' Only the name text is checked; the creation steps rely on txtOU.Tag holding the entry
        ' set by cmdSelectOU.
        If txtOU.Text <> "" Then
            Dim myAppPath As String = Application.StartupPath
            ' Use friends for creating other things
            myNames = New csNames
            ' Tag is typed Object, so Path is resolved late-bound.
            Dim strScratch As String = txtOU.Tag.Path
            Dim strDNSName As String = "@"
            strScratch = Microsoft.VisualBasic.Strings.Right(strScratch, Microsoft.VisualBasic.Strings.Len(strScratch) - (InStr(strScratch, "DC=") - 2))

            ' Seed strings
            For i = 1 To chrCount(strScratch, "=")

                ' The loop runs once per "=" in the trimmed text, which is one per DC part. Split
                ' element 0 is the empty text before the leading comma, so parts start at 1. The
                ' first part follows "@" directly and later ones get a dot, giving
                ' "@corp.example.com" for the example above.
                If strDNSName = "@" Then
                    strDNSName = strDNSName & Split(strScratch, ",DC=")(i)
                Else
                    strDNSName = strDNSName & "." & Split(strScratch, ",DC=")(i)
                End If

            Next

            Dim curuser As String
            curuser = Environment.UserName
            ' Drops a "DOMAIN\" prefix if the name carries one, keeping the account part only.
            If InStr(curuser, "\") > 0 Then
                curuser = curuser.Split("\")(1)
            End If

            ' The entry found for this account is the template for every copied attribute below;
            ' all the property reads assume it is bound.
            Dim deUser As DirectoryEntry = getUser(curuser, True)

            deCurrentUser = deUser


            ' Copied verbatim to each new user, so new users point at the same home server, MTA
            ' and database as the signed-in user.
            homeServer = deUser.Properties("msExchHomeServerName").Value
            homeMta = deUser.Properties("homeMTA").Value
            homeMdb = deUser.Properties("homeMDB").Value

            exchVersion = Nothing
            mobileMailboxFlags = ""
            rcptDisplayType = ""
            rcptTypeDetails = Nothing
            myLegacyExchangeDn = ""
            mySmtpAddress = ""

            ' Each optional attribute is read in its own Try, so one unreadable value leaves only
            ' that variable at its empty default.
            Try
                exchVersion = deUser.Properties("msExchVersion").Value
            Catch ex As Exception
            End Try

            Try
                mobileMailboxFlags = deUser.Properties("msExchMobileMailboxFlags").Value
            Catch ex As Exception
            End Try
            Try
                rcptDisplayType = deUser.Properties("msExchRecipientDisplayType").Value
            Catch ex As Exception
            End Try
            Try
                rcptTypeDetails = deUser.Properties("msExchRecipientTypeDetails").Value
            Catch ex As Exception
            End Try

            ' Read without a Try, unlike the optional attributes above.
            myLegacyExchangeDn = deUser.Properties("legacyExchangeDN").Value

            mySmtpAddress = deUser.Properties("mail").Value.ToString
            If mySmtpAddress <> "" Then
                mySmtpAddress = mySmtpAddress.Split("@")(1)
                mySmtpAddress = "@" & mySmtpAddress
            End If

            ' Cuts off the text after the last "=": "/o=Org/ou=Grp/cn=Recipients/cn=jdoe" loses
            ' "jdoe" (4 characters) and becomes "/o=Org/ou=Grp/cn=Recipients/cn=", and each new
            ' nickname is appended to it.
            If myLegacyExchangeDn <> "" Then
                myLegacyExchangeDn = Microsoft.VisualBasic.Left(myLegacyExchangeDn, myLegacyExchangeDn.Length - myLegacyExchangeDn.Split("=")(myLegacyExchangeDn.Split("=").Length - 1).Length)
            End If

            Dim aAddresses As New List(Of String)

            Try
                ' Get all TDT-Groups
                For Each v As Object In deUser.Properties("showinaddressbook")
                    ' The values are later written, in this order, to each new user, group and
                    ' dynamic list after their own values are cleared; if the read fails the list
                    ' stays empty.
                    aAddresses.Add(CStr(v))
                Next
            Catch ex As Exception
            End Try
            ' Declared outside the Try so the user loop can write it. If the descriptor read
            ' fails, the empty Catch leaves it Nothing.
            Dim dacl As ActiveDs.IADsSecurityDescriptor
            Try

                dacl = deUser.Properties("msExchMailboxSecurityDescriptor").Value


                ' The ACL is edited only on the descriptor object. deUser is never committed in
                ' this method, so the added entry reaches the directory only through the copies
                ' written to new users.
                Dim DACL_object As Object

                'Addace vars
                Dim Trusteename As String
                ' Trustee is written as "DOMAIN\account" for the account running the program.
                Trusteename = System.Environment.UserDomainName & "\" & System.Environment.UserName


                'Get the DACL
                DACL_object = dacl.DiscretionaryAcl

                ' The mask is 0x20000 + 0x2 + 0x1 = 0x20003. The three trailing zeros leave
                ' ObjectType and InheritedObjectType unset, because AddAce skips them when their
                ' text is "0".
                AddAce(DACL_object, Trusteename, &H20000 + &H2 + &H1, ActiveDs.ADS_ACETYPE_ENUM.ADS_ACETYPE_ACCESS_ALLOWED, ActiveDs.ADS_ACEFLAG_ENUM.ADS_ACEFLAG_INHERIT_ACE, 0, 0, 0)

                'Set Descriptor
                dacl.DiscretionaryAcl = DACL_object
            Catch ex As Exception

            End Try

            ' Every "Exit Try" in the user, group and dynamic-list loops lands after this block,
            ' so a cancel jumps straight to writing the log.
            Try
                ' Disable Form and Start TDT                                             
                Me.Hide()
                ' The status form is shown modeless; the DoEvents calls in the loops keep it
                ' painted while the run blocks the UI thread.
                frmStatus.Show()

                If chkUser.Checked = True Then
                    ' CInt is not guarded here; empty or non-numeric text throws to the outer
                    ' Catch and no later step runs.
                    For idx As Integer = 1 To CInt(txtNoUser.Text)

                        If bCancel Then
                            Exit Try
                        End If

                        Try
                            Dim myOE As DirectoryEntry = txtOU.Tag
                            Dim myPerson As csRandomPerson = myNames._GetRandomPerson()
                            Dim myNewMailAddress As String = myPerson.SamAccountName & idx & strDNSName

                            frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Creating User " & myPerson.ToString & vbCrLf)

                            My.Application.DoEvents()

                            ' The CN comes from SamAccountName, so a name that already exists
                            ' fails at the first commit. That error is logged, the counter is not
                            ' raised, and idx still advances.
                            Dim myDE As DirectoryEntry = myOE.Children.Add("CN=" & myPerson.SamAccountName, "User")
                            myDE.Properties("samaccountname").Value = myPerson.SamAccountName
                            myDE.Properties("userPrincipalName").Value = myNewMailAddress
                            ' This first commit creates the object, which the GetObject bind below
                            ' needs before it can set the password.
                            myDE.CommitChanges()
                            numUsersCreated += 1

                            ' A late-bound ADSI object on the same path is used to enable the
                            ' account and set the password, which the DirectoryEntry property
                            ' writes do not do here.
                            Dim iadsDE As ActiveDs.IADs = GetObject(myDE.Path)

                            iadsDE.AccountDisabled = False
                            ' Enable account ' / add password
                            iadsDE.SetPassword(My.Settings.NewUserPassword)
                            ' The password comes from the application setting NewUserPassword, so
                            ' all generated users share it.
                            iadsDE.SetInfo()

                            myDE.Properties("mailnickname").Value = myPerson.SamAccountName
                            myDE.Properties("displayname").Value = myPerson.DisplayName
                            myDE.CommitChanges()

                            myDE.Properties("msExchHomeServerName").Value = homeServer
                            myDE.Properties("homeMTA").Value = homeMta
                            myDE.Properties("homeMDB").Value = homeMdb

                            myDE.CommitChanges()


                            ' Prefix from the signed-in user plus this user's nickname, for
                            ' example "/o=Org/ou=Grp/cn=Recipients/cn=jdoe".
                            myDE.Properties("legacyExchangeDN").Value = myLegacyExchangeDn & myDE.Properties("mailnickname").Value.ToString

                            myDE.Properties("mail").Value = myPerson.SamAccountName & mySmtpAddress

                            ' Both proxy entries are keyed on SamAccountName, and the SMTP one
                            ' uses the signed-in user's mail domain.
                            myDE.Properties("proxyAddresses").Add("SMTP:" & myPerson.SamAccountName & mySmtpAddress)
                            myDE.Properties("proxyAddresses").Add("X400:C=DE;A= ;P=Erste Organisati;O=Exchange;S=" & myPerson.SamAccountName & ";")
                            myDE.Properties("givenname").Value = myPerson.GivenName
                            myDE.Properties("sn").Value = myPerson.SurName

                            Dim tmpRND As New Random

                            ' Random.Next has an exclusive upper bound, so the house number runs
                            ' from 1 to 998.
                            myDE.Properties("streetAddress").Value = myPerson.Street & " " & CStr(tmpRND.Next(1, 999))
                            myDE.Properties("company").Value = "Randomcompany Ltd."
                            ' Takes the text before the first space: "12345 Town" gives "12345".
                            myDE.Properties("postalCode").Value = myPerson.PostCodeAndCity.Split(" ")(0)


                            myDE.CommitChanges()

                            ' Each user gets a fresh 16-byte GUID.
                            myDE.Properties("msExchMailboxGUID").Value = Guid.NewGuid.ToByteArray

                            myDE.CommitChanges()

                            ' The property is cleared and then set to the edited copy of the
                            ' signed-in user's descriptor, in a commit of its own.
                            myDE.Properties("msExchMailboxSecurityDescriptor").Clear()

                            myDE.Properties("msExchMailboxSecurityDescriptor").Value = dacl

                            myDE.CommitChanges()

                            ' The new user's values are replaced by the list copied from the
                            ' signed-in user.
                            myDE.Properties("showinaddressbook").Clear()
                            For Each sAdress As String In aAddresses
                                myDE.Properties("showinaddressbook").Add(sAdress)
                            Next

                            myDE.CommitChanges()
                            ' The path is kept because myDE is disposed. Each copied attribute is
                            ' then written through a fresh entry in its own Try, so a rejected or
                            ' empty value fails only that attribute and leaves the others and the
                            ' count untouched.
                            Dim myDEPath As String = myDE.Path

                            myDE.Dispose()

                            Try
                                Dim mobileMailboxFlagsDE As New DirectoryEntry(myDEPath)
                                mobileMailboxFlagsDE.Properties("msExchMobileMailboxFlags").Value = mobileMailboxFlags
                                mobileMailboxFlagsDE.CommitChanges()
                                mobileMailboxFlagsDE.Dispose()
                            Catch ex As Exception
                            End Try

                            Try
                                Dim rcptDisplayTypeDE As New DirectoryEntry(myDEPath)
                                rcptDisplayTypeDE.Properties("msExchRecipientDisplayType").Value = rcptDisplayType
                                rcptDisplayTypeDE.CommitChanges()
                                rcptDisplayTypeDE.Dispose()
                            Catch ex As Exception
                            End Try

                            Try
                                Dim rcptTypeDetailsDE As New DirectoryEntry(myDEPath)
                                rcptTypeDetailsDE.Properties("msExchRecipientTypeDetails").Value = rcptTypeDetails
                                rcptTypeDetailsDE.CommitChanges()
                                rcptTypeDetailsDE.Dispose()
                            Catch ex As Exception
                            End Try
                            Try
                                Dim exchVersionDE As New DirectoryEntry(myDEPath)
                                exchVersionDE.Properties("msExchVersion").Value = exchVersion
                                exchVersionDE.CommitChanges()
                                exchVersionDE.Dispose()
                            Catch ex As Exception
                            End Try

                        Catch ex As Exception
                            ' Errors are logged per user and the loop continues with the next
                            ' index.
                            frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error: " & ex.Message & vbCrLf)
                        End Try

                    Next
                End If

                ' Create FreeBusy Data?
                If chkFBData.Checked = True Then
                    ' Retrieve Random Messages from \Names folder
                    ' Create Data only on Server where CurrentUser is located


                    Dim myOE As DirectoryEntry = txtOU.Tag

                    ' Matches every person-user in the OU subtree, including users that existed
                    ' before this run. A nonzero PageSize turns on paged retrieval, so results
                    ' beyond a single server page are still returned.
                    Dim mySearcher As New DirectorySearcher(myOE)
                    mySearcher.Filter = "(&(objectclass=user)(objectcategory=person))"
                    mySearcher.SearchScope = DirectoryServices.SearchScope.Subtree
                    mySearcher.PageSize = 1000000

                    Dim mytargetfolder As Redemption.RDOFolder
                    mytargetfolder = Nothing
                    ' The folder is passed ByRef and stays Nothing if the lookup fails. The first
                    ' Items.Add then throws, which leads to the retry path in the Catch below.
                    Me._getFBtargetfolder(deUser, mytargetfolder)

                    For Each mySearchResult As SearchResult In mySearcher.FindAll
                        If bCancel Then
                            Exit Try
                        End If

                        Try
                            ' Overwrites the local deUser; after this block it holds the last
                            ' search result rather than the signed-in user.
                            deUser = mySearchResult.GetDirectoryEntry

                            Try
                                frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Creating FreeBusy EML File for " & deUser.Name & vbCrLf)
                                ' EML- FILE
                                Dim myItem As Redemption.RDOMail = mytargetfolder.Items.Add("IPM.Post")
                                Application.DoEvents()
                                ' Every post item is imported from the same template file in the
                                ' Names folder under the startup path.
                                myItem.Import(Application.StartupPath & "\Names\randomfb.EML", 3)

                                ' Both subject fields get the nickname in upper case: nickname
                                ' "jdoe" gives "USER-/CN=RECIPIENTS/CN=JDOE".
                                myItem.Subject = "USER-/CN=RECIPIENTS/CN=" & deUser.Properties("mailnickname").Value.ToString.ToUpper
                                myItem.Fields("PidTagNormalizedSubject") = "USER-/CN=RECIPIENTS/CN=" & deUser.Properties("mailnickname").Value.ToString.ToUpper
                                myItem.Save()


                            Catch ex As Exception
                                ' Perform Logoff&Logon if Server could not be found (because CurrentUser is on different server
                                Try
                                    ' If the folder is still Nothing this call throws, and the
                                    ' empty Catch ignores it.
                                    mytargetfolder.Session.Logoff()

                                Catch exnew As Exception

                                End Try

                                Try
                                    ' Retries the lookup with the signed-in user's entry. If no
                                    ' folder matches, the previous value of mytargetfolder is
                                    ' kept.
                                    Me._getFBtargetfolder(deCurrentUser, mytargetfolder)
                                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Creating FreeBusy EML File for " & deUser.Name & vbCrLf)
                                    ' EML- FILE
                                    Dim myItem As Redemption.RDOMail = mytargetfolder.Items.Add("IPM.Post")
                                    Application.DoEvents()
                                    myItem.Import(Application.StartupPath & "\Names\randomfb.EML", 3)

                                    myItem.Subject = "USER-/CN=RECIPIENTS/CN=" & deUser.Properties("mailnickname").Value.ToString.ToUpper
                                    myItem.Fields("PidTagNormalizedSubject") = "USER-/CN=RECIPIENTS/CN=" & deUser.Properties("mailnickname").Value.ToString.ToUpper
                                    myItem.Save()
                                Catch ex2 As Exception
                                    ' A second failure is logged for this user and the loop moves
                                    ' to the next search result.
                                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error creating FreeBusy EML File for " & deUser.Name & ": " & ex2.Message & vbCrLf)
                                End Try


                            Finally
                                ' Nop

                            End Try
                        Catch ex As Exception
                            ' Reached when the entry or a property read fails outside the inner
                            ' handlers; the message box blocks the run until dismissed.
                            MsgBox("Error creating Free/Busy Data: " & ex.Message)
                        End Try


                    Next
                End If

                ' Create Appointments for users?
                If chkAppointMents.Checked = True Then

                    Dim myOE As DirectoryEntry = txtOU.Tag

                    Dim mySearcher As New DirectorySearcher(myOE)
                    mySearcher.Filter = "(&(objectclass=user)(objectcategory=person))"
                    mySearcher.SearchScope = DirectoryServices.SearchScope.Subtree
                    mySearcher.PageSize = 1000000


                    ' Schedule+ fb_ex
                    Dim mytargetfolder As Redemption.RDOFolder
                    mytargetfolder = Nothing
                    ' deUser here is the last entry assigned in the free/busy loop if that loop
                    ' ran, otherwise the signed-in user.
                    Me._getFBtargetfolder(deUser, mytargetfolder)


                    ' Each found user gets a full calendar and a timed wait in _createFBforUser.
                    ' Errors are swallowed without a log line.
                    For Each mySearchResult As SearchResult In mySearcher.FindAll
                        Try


                            If bCancel Then
                                ' Exit For leaves only this loop; the contact, group and list
                                ' steps then stop at their own cancel checks.
                                Exit For
                            End If
                            Me._createFBforUser(mySearchResult.GetDirectoryEntry)

                        Catch ex As Exception

                        End Try
                    Next
                End If

                Try
                    If chkContact.Checked = True Then
                        If txtNoContact.Text <> "" Then
                            ' A non-numeric count throws here and is logged by the Catch below,
                            ' and the group step still runs.
                            If CInt(txtNoContact.Text) > 0 Then
                                Dim myOE As DirectoryEntry = txtOU.Tag

                                For i = 1 To CInt(txtNoContact.Text)
                                    If bCancel Then
                                        ' This Exit Try leaves only the contact block's Try, so
                                        ' control continues at the group step, which checks
                                        ' bCancel itself.
                                        Exit Try
                                    End If

                                    Try
                                        Dim myPerson As csRandomPerson = myNames._GetRandomPerson()

                                        frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Creating Contact " & myPerson.ToString & vbCrLf)

                                        My.Application.DoEvents()

                                        Dim myDE As DirectoryEntry = myOE.Children.Add("CN=" & myPerson.SamAccountName, "contact")

                                        ' Contacts get an address in a fixed external test domain
                                        ' rather than the signed-in user's mail domain, matched by
                                        ' the targetaddress entry below.
                                        myDE.Properties("mail").Value = myPerson.SamAccountName & "@TestDomain.Nobody.org"
                                        myDE.Properties("targetaddress").Add("SMTP:" & myPerson.SamAccountName & "@TestDomain.Nobody.org")
                                        myDE.Properties("givenname").Value = myPerson.GivenName
                                        myDE.Properties("sn").Value = myPerson.SurName
                                        myDE.Properties("mailnickname").Value = myPerson.SamAccountName
                                        myDE.Properties("displayname").Value = myPerson.DisplayName

                                        myDE.CommitChanges()
                                        numContactsCreated += 1

                                        ' Same prefix rule as for users, committed after the first
                                        ' commit has created the contact.
                                        myDE.Properties("legacyExchangeDN").Value = myLegacyExchangeDn & myDE.Properties("mailnickname").Value.ToString
                                        myDE.CommitChanges()

                                    Catch ex As Exception
                                        frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error: " & ex.Message & vbCrLf)
                                    End Try
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception
                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error: " & ex.Message & vbCrLf)
                End Try
                ' This block has no Try of its own, so a non-numeric count goes to the outer Catch
                ' and skips the dynamic lists.
                If chkGroup.Checked = True Then
                    If txtNoGroup.Text <> "" Then
                        If CInt(txtNoGroup.Text) > 0 Then
                            Dim myOE As DirectoryEntry = txtOU.Tag
                            For i = 1 To CInt(txtNoGroup.Text)

                                If bCancel Then
                                    ' Leaves the outer Try, so control jumps straight to writing
                                    ' the log.
                                    Exit Try
                                End If

                                Try
                                    ' The name is the prefix plus a six-digit number, for example
                                    ' "TestGroupNo123456". A repeated number makes the commit
                                    ' fail, and that error is logged.
                                    Dim myRandomGroup As String = "TestGroupNo" & _getNo()

                                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Creating Group " & myRandomGroup & vbCrLf)

                                    Application.DoEvents()

                                    ' The CN repeats the prefix. For 123456 the entry is
                                    ' "CN=TestGroupNoTestGroupNo123456", while samAccountName,
                                    ' display name and nickname are "TestGroupNo123456".
                                    Dim myDE As DirectoryEntry = myOE.Children.Add("CN=TestGroupNo" & myRandomGroup, "group")
                                    ' The group is created with only its CN before its other
                                    ' attributes are set.
                                    myDE.CommitChanges()
                                    numGroupCreated += 1

                                    myDE.Properties("SAMACcountname").Value = myRandomGroup

                                    myDE.CommitChanges()
                                    ' The two flags are combined with Or into one groupType value:
                                    ' universal scope, security enabled.
                                    myDE.Properties("groupType").Value = ActiveDs.ADS_GROUP_TYPE_ENUM.ADS_GROUP_TYPE_UNIVERSAL_GROUP Or ActiveDs.ADS_GROUP_TYPE_ENUM.ADS_GROUP_TYPE_SECURITY_ENABLED
                                    myDE.Properties("displayname").Value = myRandomGroup
                                    myDE.Properties("mailnickname").Value = myRandomGroup
                                    myDE.Properties("mail").Value = myRandomGroup & mySmtpAddress
                                    ' Cleared so the list holds exactly the two addresses added
                                    ' next.
                                    myDE.Properties("proxyAddresses").Clear()

                                    myDE.Properties("proxyAddresses").Add("SMTP:" & myRandomGroup & mySmtpAddress)
                                    myDE.Properties("proxyAddresses").Add("X400:C=DE;A= ;P=Erste Organisati;O=Exchange;S=" & myRandomGroup & ";")

                                    myDE.Properties("showinaddressbook").Clear()

                                    For Each sAdress As String In aAddresses
                                        myDE.Properties("showinaddressbook").Add(sAdress)
                                    Next
                                    myDE.CommitChanges()

                                Catch ex As Exception
                                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error: " & ex.Message & vbCrLf)

                                End Try

                            Next


                        End If
                    End If
                End If

                If chkDDL.Checked = True Then
                    If txtNoDDL.Text <> "" Then
                        If CInt(txtNoDDL.Text) > 0 Then
                            Dim myOE As DirectoryEntry = txtOU.Tag
                            For i = 1 To CInt(txtNoDDL.Text)
                                If bCancel Then
                                    Exit Try
                                End If

                                Try
                                    Dim myRandomDDL As String = "TestDDLNo" & _getNo()

                                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Creating Query Based Group " & myRandomDDL & vbCrLf)

                                    Application.DoEvents()


                                    ' Created with only its CN first; the counter rises as soon as
                                    ' this commit succeeds.
                                    Dim myDE As DirectoryEntry = myOE.Children.Add("CN=" & myRandomDDL, "msExchDynamicDistributionList")
                                    myDE.CommitChanges()
                                    numDDLCreated += 1
                                    myDE.Properties("displayname").Value = myRandomDDL

                                    myDE.Properties("mailNickname").Value = myRandomDDL
                                    myDE.Properties("mail").Value = myRandomDDL & mySmtpAddress

                                    myDE.CommitChanges()

                                    ' Committed together with the base DN and filters at the next
                                    ' CommitChanges.
                                    myDE.Properties("legacyExchangeDN").Value = myLegacyExchangeDn & myDE.Properties("mailnickname").Value.ToString
                                    ' Multiple Targets for query based distributionlists

                                    Dim dom As System.DirectoryServices.ActiveDirectory.Domain = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain()
                                    Dim tmporg As String
                                    tmporg = dom.GetDirectoryEntry().Path

                                    ' Keeps the text after the last "/", which is the domain DN
                                    ' "DC=corp,DC=example,DC=com", even when the path names a
                                    ' server.
                                    tmporg = Split(tmporg, "/")(Split(tmporg, "/").Length - 1)

                                    myDE.Properties("msExchDynamicDLBaseDN").Value = tmporg
                                    ' The LDAP filter matches any entry with a mailNickname except
                                    ' names starting "SystemMailbox{" or "CAS_{".
                                    myDE.Properties("msExchDynamicDLFilter").Value = "(&(mailNickname=*)(!(name=SystemMailbox{*))(!(name=CAS_{*)))"

                                    ' The query text adds the Department 'Facility Management'
                                    ' condition, which the LDAP filter above does not contain.
                                    myDE.Properties("msExchQueryFilter").Value = "((Department -eq 'Facility Management' -and Alias -ne $null) -and -not(Name -like 'SystemMailbox{*') -and -not(Name -like 'CAS_{*'))"
                                    myDE.CommitChanges()

                                    Try

                                        ' This value is replaced below whenever writing the
                                        ' copied display type succeeds.
                                        myDE.Properties("msExchRecipientDisplayType").Value = 3
                                        myDE.CommitChanges()
                                    Catch ex As Exception

                                    End Try


                                    ' Multiple Targets for query based distributionlists
                                    myDE.Properties("proxyAddresses").Clear()
                                    myDE.Properties("proxyAddresses").Add("SMTP:" & myRandomDDL & mySmtpAddress)
                                    myDE.Properties("proxyAddresses").Add("X400:C=DE;A= ;P=Erste Organisati;O=Exchange;S=" & myRandomDDL & ";")

                                    myDE.Properties("showinaddressbook").Clear()

                                    For Each sAdress As String In aAddresses
                                        myDE.Properties("showinaddressbook").Add(sAdress)
                                    Next

                                    myDE.CommitChanges()

                                    ' Same pattern as for users: the entry is disposed and each
                                    ' copied attribute is written through a fresh entry in its own
                                    ' Try.
                                    Dim myDEPath As String = myDE.Path
                                    myDE.Dispose()

                                    Try
                                        Dim mobileMailboxFlagsDE As New DirectoryEntry(myDEPath)
                                        mobileMailboxFlagsDE.Properties("msExchMobileMailboxFlags").Value = mobileMailboxFlags
                                        mobileMailboxFlagsDE.CommitChanges()
                                        mobileMailboxFlagsDE.Dispose()
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        Dim rcptDisplayTypeDE As New DirectoryEntry(myDEPath)
                                        rcptDisplayTypeDE.Properties("msExchRecipientDisplayType").Value = rcptDisplayType
                                        rcptDisplayTypeDE.CommitChanges()
                                        rcptDisplayTypeDE.Dispose()
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        Dim rcptTypeDetailsDE As New DirectoryEntry(myDEPath)
                                        rcptTypeDetailsDE.Properties("msExchRecipientTypeDetails").Value = rcptTypeDetails
                                        rcptTypeDetailsDE.CommitChanges()
                                        rcptTypeDetailsDE.Dispose()
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        Dim exchVersionDE As New DirectoryEntry(myDEPath)
                                        exchVersionDE.Properties("msExchVersion").Value = exchVersion
                                        exchVersionDE.CommitChanges()
                                        exchVersionDE.Dispose()
                                    Catch ex As Exception
                                    End Try

                                Catch ex As Exception
                                    frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error: " & ex.Message & vbCrLf)

                                End Try

                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Catches failures outside the per-item handlers; those skip every remaining step,
                ' and the log below is still written.
                frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error: " & ex.Message & vbCrLf)
            End Try

            Try
                ' The whole status text becomes the log body, and the box is emptied before its
                ' form is closed.
                Dim mytxt As String = frmStatus.txtStatus.Text
                frmStatus.txtStatus.Text = ""
                mytxt = mytxt & vbCrLf & vbCrLf & "-------------------------------------------------------------------------" & vbCrLf & "Summary:" & vbCrLf & "Created User: " & numUsersCreated & vbCrLf & "Created Contacts: " & numContactsCreated & vbCrLf & "Created Groups: " & numGroupCreated & vbCrLf & "Created Dynamic Distribution Lists: " & numDDLCreated & vbCrLf & "Created Appointments for Users in selected OU: " & iFBCreated


                ' Date and time parts are not zero-padded, so names do not sort by time.
                Dim MyFilename As String = "Log_" & Now.Year & "-" & Now.Month & "-" & Now.Day & "@" & Now.TimeOfDay.Hours & "-" & Now.TimeOfDay.Minutes & "-" & Now.TimeOfDay.Seconds & "h.log"

                ' Written to the application folder. The StreamWriter overwrites, so a second run
                ' within the same second replaces the earlier log.
                Dim myWriter As New System.IO.StreamWriter(myAppPath & "\" & MyFilename)
                myWriter.Write(mytxt)
                myWriter.Flush()
                myWriter.Close()
            Catch ex As Exception
                MsgBox("Error writing Logfile: " & ex.Message)

            End Try


            ' The status form closes and the main form returns even if some steps failed.
            frmStatus.Close()
            Me.Show()
        Else
            ' Shown when no OU has been chosen; no step runs.
            MsgBox("Select OU")
        End If

    End Sub
    ''' <summary>
    ''' Builds one ADSI access-control entry through late binding and appends it to the given ACL
    ''' object. Every argument is Object, so type mismatches show up only at run time.
    ''' </summary>
    Public Sub AddAce(ByVal dacl As Object, ByVal TrusteeName As Object, ByVal gAccessMask As Object, ByVal gAceType As Object, ByVal gAceFlags As Object, ByVal gFlags As Object, ByVal gObjectType As Object, ByVal gInheritedObjectType As Object)
        'Make an empty entry
        Dim OneACE As Object
        OneACE = CreateObject("AccessControlEntry")
        'Set up the ACE
        OneACE.AccessMask = gAccessMask
        OneACE.AceType = gAceType
        OneACE.AceFlags = gAceFlags
        OneACE.Flags = gFlags
        OneACE.Trustee = TrusteeName


        ' Zero passed for either GUID argument becomes the text "0", which leaves that property
        ' unset.
        If CStr(gObjectType) <> "0" Then
            OneACE.ObjectType = gObjectType
        End If
        If CStr(gInheritedObjectType) <> "0" Then
            OneACE.InheritedObjectType = gInheritedObjectType
        End If

        ' The caller must write the ACL back into its descriptor for the new entry to take effect
        ' there.
        dacl.AddAce(OneACE)
        OneACE = Nothing
    End Sub

    ''' <summary>
    ''' Returns a six-digit number as text, used to name groups and dynamic lists.
    ''' </summary>
    Private Function _getNo() As String

        Dim tmpRandomNo As String = ""
        ' Static keeps one Random for all calls, so repeated calls in quick succession still give
        ' different numbers. Next excludes its upper bound, so values run from 100000 to 999998.
        Static tmpRND As New Random
        Try
            tmpRandomNo = tmpRND.Next(100000, 999999).ToString
        Catch ex As Exception
            ' Nop

        End Try

        ' Stays empty only if Next throws.
        Return tmpRandomNo

    End Function

    ''' <summary>
    ''' Logs on to one user's mailbox and adds one appointment per day from the 1st of this month
    ''' into next month, then waits before logging off. Exceptions propagate to the caller.
    ''' </summary>
    Private Sub _createFBforUser(ByVal deUser As System.DirectoryServices.DirectoryEntry)
        Dim myServerName As String
        myServerName = deUser.Properties("msExchHomeServerName").Value.ToString()
        ' Keeps the text after the last "=": "/o=Org/ou=Grp/cn=Configuration/cn=Servers/cn=MAIL01"
        ' gives "MAIL01".
        myServerName = myServerName.Split("=")(myServerName.Split("=").Length - 1)

        Dim mySession As New RDOSession()

        mySession.LogonExchangeMailbox(deUser.Properties("mailnickname").Value.ToString, myServerName)

        ' Starts at 13:00 on the 1st of the current month.
        Dim tmpDateStart As New DateTime(Now.Year, Now.Month, 1, 13, 0, 0, DateTimeKind.Local)

        ' Ends at 11:00 on the last day of next month.
        Dim tmpDateEnd As New Date(Now.AddMonths(1).Year, Now.AddMonths(1).Month, Date.DaysInMonth(Now.AddMonths(1).Year, Now.AddMonths(1).Month), 11, 0, 0, DateTimeKind.Local)
        Dim bBreak As Boolean = False

        Dim countStart As Integer = 0
        Dim tmpBusy As Integer = 0

        While bBreak = False

            If bCancel Then Exit While
            Dim tmpBusyStatus As RDOBusyStatus = RDOBusyStatus.olBusy

            ' Bands by day offset: 0 to 14 Busy at +1 hour, 15 to 29 Free at +2, 30 to 44
            ' OutOfOffice at +3, 45 and up Tentative at +4. At offset 15 both the first two tests
            ' match, and the later one wins, so that day is Free.
            If countStart >= 0 And countStart < 16 Then
                tmpBusyStatus = RDOBusyStatus.olBusy
                tmpBusy = 1
            End If

            If countStart >= 15 And countStart < 30 Then
                tmpBusyStatus = RDOBusyStatus.olFree
                tmpBusy = 2
            End If

            If countStart >= 30 And countStart < 45 Then
                tmpBusyStatus = RDOBusyStatus.olOutOfOffice
                tmpBusy = 3
            End If
            If countStart >= 45 Then
                tmpBusyStatus = RDOBusyStatus.olTentative
                tmpBusy = 4
            End If

            ' Offset 20 gives the 21st of this month at 13:00 plus 2 hours, which is 15:00, marked
            ' Free.
            Dim tmpStartTime As Date = tmpDateStart.AddDays(countStart)
            tmpStartTime = tmpStartTime.AddHours(tmpBusy)

            Dim tmpText As String
            tmpText = "Meeting with " & myNames._GetRandomPerson.ToString
            frmStatus.txtStatus.AppendText(vbCrLf & "Creating Appointment for " & deUser.Properties("name").Value.ToString & ": " & tmpStartTime.ToString & ", " & tmpText)
            My.Application.DoEvents()


            ' Added to the default calendar of the mailbox opened above; the counter rises once
            ' Add has returned.
            Dim objCal As RDOAppointmentItem = mySession.GetDefaultFolder(RDODefaultFolders.olFolderCalendar).Items.Add()
            iFBCreated = iFBCreated + 1

            With objCal
                .SendAsICal = False
                .Subject = tmpText
                .Body = "This Appointment has been auto generated for any testing purpose."
                .Duration = 60
                .Start = tmpStartTime
                .BusyStatus = tmpBusyStatus
                .Save()
            End With
            objCal = Nothing

            countStart = countStart + 1

            ' The check runs after each item, so at least one is made. With a 30-day month
            ' followed by a 31-day month, the end falls 60 days and 11 hours later in the run,
            ' offsets 0 to 59 pass, and 60 appointments result.
            If tmpDateStart.AddDays(countStart) >= tmpDateEnd Then
                bBreak = True
            End If

        End While

        ' 960000 ms is 16 minutes of waiting for every user before logoff. The appointment loop pays
        ' this once per user found. The windows stay live meanwhile, and a cancel ends the wait.
        Dim waitEnd As Date = Now.AddMilliseconds(960000)
        Do While Now < waitEnd And Not bCancel
            My.Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        ' Logs off only after the wait has run out or been cancelled.
        mySession.Logoff()


    End Sub

    ''' <summary>
    ''' Finds the subfolder of "SCHEDULE+ FREE BUSY" in the public store whose name matches the
    ''' user's administrative group, and returns it through mytargetFolder. On any failure it shows
    ''' a box or logs a line and leaves mytargetFolder unchanged.
    ''' </summary>
    Public Sub _getFBtargetfolder(ByVal deUser As DirectoryEntry, ByRef mytargetFolder As Redemption.RDOFolder)
        frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Retrieving Schedule+ Free Busy Folder..." & vbCrLf)

        Try

            Dim mySession As New RDOSession
            Dim homeString As String = deUser.Properties("msExchHomeServerName").Value.ToString()
            ' Same server-name rule as _createFBforUser: the text after the last "=".
            homeString = homeString.Split("=")(homeString.Split("=").Length - 1)
            mySession.LogonExchangeMailbox(deUser.Properties("mailnickname").Value.ToString, homeString)

            ' The user's mailbox logon is closed again, and the plain Logon that follows opens the
            ' session used for the store search.
            mySession.Logoff()

            mySession.Logon()

            Dim mypflStore As Redemption.RDOStore = Nothing

            For Each tmpStore As RDOStore In mySession.Stores


                ' The store kind is compared as enum text; if several stores match, the last one
                ' wins.
                If tmpStore.StoreKind.ToString = "skPublicFolders" Then
                    mypflStore = tmpStore
                End If

            Next

            If IsNothing(mypflStore) Then
                MsgBox("Error retrieving Public Folders Store!")
                Exit Sub
            End If

            Dim mynipFolder As Redemption.RDOFolder = Nothing
            For Each tmpFolder As RDOFolder In mypflStore.RootFolder.Folders
                ' The name match is exact and case-sensitive.
                If tmpFolder.Name.ToString = "NON_IPM_SUBTREE" Then
                    mynipFolder = tmpFolder
                End If

            Next

            If IsNothing(mynipFolder) Then
                MsgBox("Error retrieving NON_IPM_SUBTREE Folder")
                Exit Sub

            End If

            Dim mysfrFolder As Redemption.RDOFolder = Nothing


            For Each tmpFolder As RDOFolder In mynipFolder.Folders

                Try
                    Debug.Print(tmpFolder.Name)
                    If tmpFolder.Name.ToString = "SCHEDULE+ FREE BUSY" Then
                        mysfrFolder = tmpFolder
                    End If
                Catch ex As Exception
                End Try

            Next

            If IsNothing(mysfrFolder) Then
                MsgBox("Error retrieving Schedule+ Free Busy folder")
                Exit Sub
            End If

            Dim admGroup As String = deUser.Properties("legacyexchangedn").Value.ToString
            ' IndexOf is case-sensitive: "/o=Org/ou=Grp/cn=Recipients/cn=jdoe" gives
            ' "EX:/o=Org/ou=Grp". Without that exact text, Left gets -1 and throws, and the Catch
            ' logs it.
            admGroup = Microsoft.VisualBasic.Left(admGroup, admGroup.IndexOf("/cn=Recipients"))
            admGroup = "EX:" & admGroup
            For Each tmpFolder As RDOFolder In mysfrFolder.Folders

                ' Folder names are compared upper-cased; if several match, the last one is kept.
                If tmpFolder.Name.ToString.ToUpper = admGroup.ToUpper Then
                    mytargetFolder = tmpFolder
                End If

            Next

            ' This test relies on the caller passing Nothing. A folder passed in from an earlier
            ' call survives a failed match and this message is skipped.
            If IsNothing(mytargetFolder) = True Then
                MsgBox("Error retrieving targetfolder for administrative group " & admGroup)
                Exit Sub
                ' If the mailbox' server is right, the administrativ groups should (also) match. if not, it's faulty
            End If
            frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Successfully retrieved Schedule+ Free Busy Folder" & vbCrLf)

        Catch ex As Exception
            frmStatus.txtStatus.AppendText("[" & Now.ToString & "] Error retrieving Schedule+ Free Busy Folder: " & ex.Message & vbCrLf)
        End Try

    End Sub
    ''' <summary>
    ''' Counts positions equal to pstrCntChar. Only a single-character argument can match; empty
    ''' input gives 0.
    ''' </summary>
    Public Function chrCount(ByVal pstrCntString As String, ByVal pstrCntChar As String) As Integer
        Dim intCounter As Integer = 0
        For idx As Integer = 0 To pstrCntString.Length - 1

            If CStr(pstrCntString(idx)) = pstrCntChar Then
                intCounter += 1
            End If

        Next

        Return intCounter
    End Function

    ''' <summary>
    ''' End stops the process at once, without running the other forms' closing events.
    ''' </summary>
    Private Sub cmdQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit.Click
        End
    End Sub

End Class

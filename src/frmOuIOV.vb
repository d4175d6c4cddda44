' Lets the user pick an organizational unit or container in the current Active Directory domain
' and returns its LDAP path. On load, the domain DNS name from ADSystemInfo becomes the root.
' setDE then fills the tree, and buildNode recurses through it, storing each node's path in its
' Tag. OK or a double-click copies the selected Tag into strReturnPath.
Imports System.DirectoryServices
Imports ActiveDs


Public Class frmOuIOV
    ''' <summary>
    ''' The caller's value is used as a caption prefix on load. After OK with a selection, it is
    ''' overwritten with the chosen LDAP path.
    ''' </summary>
    Public strReturnPath As String

    Private Sub frmOuIOV_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Cursor = Cursors.WaitCursor

        Dim adsysinfo As ADSystemInfo = CreateObject("ADSystemInfo")

        Me.Text = strReturnPath & " choose structure"
        setDE("LDAP://" & adsysinfo.DomainDNSName)
        Me.Cursor = Cursors.Default
    End Sub
    Public Sub setDE(ByVal pstrRootPath As String)
        '--DirectoryEntry-Objekt anlegen--
        Dim de As New DirectoryEntry(pstrRootPath)
        '--TreeView initialisieren--
        Me.tvOU.Nodes.Clear()

        '--Einen TreeNode hinzufügen und die LADP-Root-URL übergeben--
        Dim node As TreeNode = Me.tvOU.Nodes.Add(de.Name)
        node.Tag = de.Path

        '--TreeNode aufbauen--
        buildNode(de, node)
        de.Dispose()
    End Sub

    Private Sub buildNode(ByVal deSub As DirectoryEntry, ByVal node As TreeNode)
        Dim deSubSub As DirectoryEntry
        Dim newNode As TreeNode
        For Each deSubSub In deSub.Children
            ' Only these two classes are added and descended into, so leaf objects such as users
            ' are left out, and the whole tree is built eagerly on load.
            If deSubSub.SchemaClassName = "organizationalUnit" Or deSubSub.SchemaClassName = "container" Then
                newNode = node.Nodes.Add(deSubSub.Name)
                newNode.Tag = deSubSub.Path

                buildNode(deSubSub, newNode)
            End If
            ' Released after recursion, because nodes keep only the path string in Tag, not the
            ' entry itself.
            deSubSub.Dispose()
        Next
    End Sub
    Public Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Without a selection the form still closes, but DialogResult is not set to OK and
        ' strReturnPath keeps its caller-supplied value.
        If Not IsNothing(tvOU.SelectedNode) Then
            strReturnPath = tvOU.SelectedNode.Tag
            DialogResult = Windows.Forms.DialogResult.OK
        End If
        Me.Close()
    End Sub

    Private Sub cmdAbbrechen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbbrechen.Click
        Me.Close()
    End Sub

    Private Sub tvOU_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvOU.DoubleClick
        cmdOK_Click(Nothing, Nothing)
    End Sub
End Class

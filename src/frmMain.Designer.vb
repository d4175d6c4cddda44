<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmdQuit = New System.Windows.Forms.Button
        Me.cmdStart = New System.Windows.Forms.Button
        Me.chkUser = New System.Windows.Forms.CheckBox
        Me.txtOU = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdSelectOU = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.chkAppointMents = New System.Windows.Forms.CheckBox
        Me.txtNoDDL = New System.Windows.Forms.TextBox
        Me.txtNoUser = New System.Windows.Forms.TextBox
        Me.txtNoGroup = New System.Windows.Forms.TextBox
        Me.txtNoContact = New System.Windows.Forms.TextBox
        Me.chkFBData = New System.Windows.Forms.CheckBox
        Me.chkDDL = New System.Windows.Forms.CheckBox
        Me.chkContact = New System.Windows.Forms.CheckBox
        Me.chkGroup = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdQuit
        '
        Me.cmdQuit.Location = New System.Drawing.Point(481, 164)
        Me.cmdQuit.Name = "cmdQuit"
        Me.cmdQuit.Size = New System.Drawing.Size(75, 23)
        Me.cmdQuit.TabIndex = 0
        Me.cmdQuit.Text = "Quit"
        Me.cmdQuit.UseVisualStyleBackColor = True
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(400, 164)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(75, 23)
        Me.cmdStart.TabIndex = 1
        Me.cmdStart.Text = "Start"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'chkUser
        '
        Me.chkUser.AutoSize = True
        Me.chkUser.Location = New System.Drawing.Point(6, 19)
        Me.chkUser.Name = "chkUser"
        Me.chkUser.Size = New System.Drawing.Size(121, 17)
        Me.chkUser.TabIndex = 2
        Me.chkUser.Text = "Create User-Objects"
        Me.chkUser.UseVisualStyleBackColor = True
        '
        'txtOU
        '
        Me.txtOU.Enabled = False
        Me.txtOU.Location = New System.Drawing.Point(107, 19)
        Me.txtOU.Name = "txtOU"
        Me.txtOU.Size = New System.Drawing.Size(347, 20)
        Me.txtOU.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Test Data OU"
        '
        'cmdSelectOU
        '
        Me.cmdSelectOU.Location = New System.Drawing.Point(460, 19)
        Me.cmdSelectOU.Name = "cmdSelectOU"
        Me.cmdSelectOU.Size = New System.Drawing.Size(75, 23)
        Me.cmdSelectOU.TabIndex = 5
        Me.cmdSelectOU.Text = "Select"
        Me.cmdSelectOU.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtOU)
        Me.GroupBox1.Controls.Add(Me.cmdSelectOU)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(544, 51)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Environment"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkAppointMents)
        Me.GroupBox2.Controls.Add(Me.txtNoUser)
        Me.GroupBox2.Controls.Add(Me.txtNoContact)
        Me.GroupBox2.Controls.Add(Me.chkFBData)
        Me.GroupBox2.Controls.Add(Me.chkDDL)
        Me.GroupBox2.Controls.Add(Me.chkContact)
        Me.GroupBox2.Controls.Add(Me.chkUser)
        Me.GroupBox2.Location = New System.Drawing.Point(13, 69)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(543, 89)
        Me.GroupBox2.TabIndex = 7
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "What to do"
        '
        'chkAppointMents
        '
        Me.chkAppointMents.AutoSize = True
        Me.chkAppointMents.Location = New System.Drawing.Point(255, 42)
        Me.chkAppointMents.Name = "chkAppointMents"
        Me.chkAppointMents.Size = New System.Drawing.Size(167, 17)
        Me.chkAppointMents.TabIndex = 10
        Me.chkAppointMents.Text = "Create Random Appointments"
        Me.chkAppointMents.UseVisualStyleBackColor = True
        '
        'txtNoDDL
        '
        Me.txtNoDDL.Location = New System.Drawing.Point(310, 160)
        Me.txtNoDDL.Name = "txtNoDDL"
        Me.txtNoDDL.Size = New System.Drawing.Size(70, 20)
        Me.txtNoDDL.TabIndex = 9
        Me.txtNoDDL.Visible = False
        '
        'txtNoUser
        '
        Me.txtNoUser.Location = New System.Drawing.Point(148, 16)
        Me.txtNoUser.Name = "txtNoUser"
        Me.txtNoUser.Size = New System.Drawing.Size(70, 20)
        Me.txtNoUser.TabIndex = 8
        '
        'txtNoGroup
        '
        Me.txtNoGroup.Location = New System.Drawing.Point(261, 161)
        Me.txtNoGroup.Name = "txtNoGroup"
        Me.txtNoGroup.Size = New System.Drawing.Size(70, 20)
        Me.txtNoGroup.TabIndex = 7
        Me.txtNoGroup.Visible = False
        '
        'txtNoContact
        '
        Me.txtNoContact.Location = New System.Drawing.Point(148, 39)
        Me.txtNoContact.Name = "txtNoContact"
        Me.txtNoContact.Size = New System.Drawing.Size(70, 20)
        Me.txtNoContact.TabIndex = 6
        '
        'chkFBData
        '
        Me.chkFBData.AutoSize = True
        Me.chkFBData.Location = New System.Drawing.Point(255, 19)
        Me.chkFBData.Name = "chkFBData"
        Me.chkFBData.Size = New System.Drawing.Size(201, 17)
        Me.chkFBData.TabIndex = 6
        Me.chkFBData.Text = "Create Random Free/Busy EML Files"
        Me.chkFBData.UseVisualStyleBackColor = True
        '
        'chkDDL
        '
        Me.chkDDL.AutoSize = True
        Me.chkDDL.Location = New System.Drawing.Point(6, 62)
        Me.chkDDL.Name = "chkDDL"
        Me.chkDDL.Size = New System.Drawing.Size(207, 17)
        Me.chkDDL.TabIndex = 5
        Me.chkDDL.Text = "Create Dynamic-Distributionlist-Objects"
        Me.chkDDL.UseVisualStyleBackColor = True
        Me.chkDDL.Visible = False
        '
        'chkContact
        '
        Me.chkContact.AutoSize = True
        Me.chkContact.Location = New System.Drawing.Point(6, 42)
        Me.chkContact.Name = "chkContact"
        Me.chkContact.Size = New System.Drawing.Size(136, 17)
        Me.chkContact.TabIndex = 4
        Me.chkContact.Text = "Create Contact-Objects"
        Me.chkContact.UseVisualStyleBackColor = True
        '
        'chkGroup
        '
        Me.chkGroup.AutoSize = True
        Me.chkGroup.Location = New System.Drawing.Point(119, 164)
        Me.chkGroup.Name = "chkGroup"
        Me.chkGroup.Size = New System.Drawing.Size(128, 17)
        Me.chkGroup.TabIndex = 3
        Me.chkGroup.Text = "Create Group-Objects"
        Me.chkGroup.UseVisualStyleBackColor = True
        Me.chkGroup.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(559, 192)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.txtNoDDL)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.txtNoGroup)
        Me.Controls.Add(Me.cmdQuit)
        Me.Controls.Add(Me.chkGroup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LannoTia Test Data Tool"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdQuit As System.Windows.Forms.Button
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents chkUser As System.Windows.Forms.CheckBox
    Friend WithEvents txtOU As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdSelectOU As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkFBData As System.Windows.Forms.CheckBox
    Friend WithEvents chkDDL As System.Windows.Forms.CheckBox
    Friend WithEvents chkContact As System.Windows.Forms.CheckBox
    Friend WithEvents chkGroup As System.Windows.Forms.CheckBox
    Friend WithEvents txtNoDDL As System.Windows.Forms.TextBox
    Friend WithEvents txtNoUser As System.Windows.Forms.TextBox
    Friend WithEvents txtNoGroup As System.Windows.Forms.TextBox
    Friend WithEvents txtNoContact As System.Windows.Forms.TextBox
    Friend WithEvents chkAppointMents As System.Windows.Forms.CheckBox
End Class

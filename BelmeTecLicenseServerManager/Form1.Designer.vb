<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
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

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtServerName = New System.Windows.Forms.TextBox
        Me.cmdConnect = New System.Windows.Forms.Button
        Me.txtServerPort = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmdListProducts = New System.Windows.Forms.Button
        Me.cmdListUsers = New System.Windows.Forms.Button
        Me.cmdAddLicense = New System.Windows.Forms.Button
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.cmdRemoveLicense = New System.Windows.Forms.Button
        Me.cmdListSettings = New System.Windows.Forms.Button
        Me.cmdViewSettings = New System.Windows.Forms.Button
        Me.cmdDeleteSettings = New System.Windows.Forms.Button
        Me.txtPublicKey = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.cmdCloneSettings = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Server Name or IP:"
        '
        'txtServerName
        '
        Me.txtServerName.Location = New System.Drawing.Point(116, 9)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(324, 20)
        Me.txtServerName.TabIndex = 1
        '
        'cmdConnect
        '
        Me.cmdConnect.Location = New System.Drawing.Point(446, 7)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(166, 23)
        Me.cmdConnect.TabIndex = 2
        Me.cmdConnect.Text = "Connect"
        Me.cmdConnect.UseVisualStyleBackColor = True
        '
        'txtServerPort
        '
        Me.txtServerPort.Location = New System.Drawing.Point(116, 35)
        Me.txtServerPort.Name = "txtServerPort"
        Me.txtServerPort.Size = New System.Drawing.Size(84, 20)
        Me.txtServerPort.TabIndex = 5
        Me.txtServerPort.Text = "32758"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Port Number:"
        '
        'cmdListProducts
        '
        Me.cmdListProducts.Enabled = False
        Me.cmdListProducts.Location = New System.Drawing.Point(446, 87)
        Me.cmdListProducts.Name = "cmdListProducts"
        Me.cmdListProducts.Size = New System.Drawing.Size(166, 23)
        Me.cmdListProducts.TabIndex = 6
        Me.cmdListProducts.Text = "List Products"
        Me.cmdListProducts.UseVisualStyleBackColor = True
        '
        'cmdListUsers
        '
        Me.cmdListUsers.Enabled = False
        Me.cmdListUsers.Location = New System.Drawing.Point(446, 116)
        Me.cmdListUsers.Name = "cmdListUsers"
        Me.cmdListUsers.Size = New System.Drawing.Size(166, 23)
        Me.cmdListUsers.TabIndex = 7
        Me.cmdListUsers.Text = "List Active Users"
        Me.cmdListUsers.UseVisualStyleBackColor = True
        '
        'cmdAddLicense
        '
        Me.cmdAddLicense.Enabled = False
        Me.cmdAddLicense.Location = New System.Drawing.Point(446, 158)
        Me.cmdAddLicense.Name = "cmdAddLicense"
        Me.cmdAddLicense.Size = New System.Drawing.Size(166, 23)
        Me.cmdAddLicense.TabIndex = 8
        Me.cmdAddLicense.Text = "Add License"
        Me.cmdAddLicense.UseVisualStyleBackColor = True
        '
        'ListView1
        '
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(12, 145)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(428, 255)
        Me.ListView1.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.ListView1.TabIndex = 9
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'cmdRemoveLicense
        '
        Me.cmdRemoveLicense.Enabled = False
        Me.cmdRemoveLicense.Location = New System.Drawing.Point(446, 187)
        Me.cmdRemoveLicense.Name = "cmdRemoveLicense"
        Me.cmdRemoveLicense.Size = New System.Drawing.Size(166, 23)
        Me.cmdRemoveLicense.TabIndex = 10
        Me.cmdRemoveLicense.Text = "Remove License"
        Me.cmdRemoveLicense.UseVisualStyleBackColor = True
        '
        'cmdListSettings
        '
        Me.cmdListSettings.Enabled = False
        Me.cmdListSettings.Location = New System.Drawing.Point(446, 265)
        Me.cmdListSettings.Name = "cmdListSettings"
        Me.cmdListSettings.Size = New System.Drawing.Size(166, 23)
        Me.cmdListSettings.TabIndex = 11
        Me.cmdListSettings.Text = "List Settings"
        Me.cmdListSettings.UseVisualStyleBackColor = True
        '
        'cmdViewSettings
        '
        Me.cmdViewSettings.Enabled = False
        Me.cmdViewSettings.Location = New System.Drawing.Point(446, 294)
        Me.cmdViewSettings.Name = "cmdViewSettings"
        Me.cmdViewSettings.Size = New System.Drawing.Size(166, 23)
        Me.cmdViewSettings.TabIndex = 12
        Me.cmdViewSettings.Text = "View Settings Data"
        Me.cmdViewSettings.UseVisualStyleBackColor = True
        '
        'cmdDeleteSettings
        '
        Me.cmdDeleteSettings.Enabled = False
        Me.cmdDeleteSettings.Location = New System.Drawing.Point(446, 376)
        Me.cmdDeleteSettings.Name = "cmdDeleteSettings"
        Me.cmdDeleteSettings.Size = New System.Drawing.Size(166, 23)
        Me.cmdDeleteSettings.TabIndex = 13
        Me.cmdDeleteSettings.Text = "Delete Settings"
        Me.cmdDeleteSettings.UseVisualStyleBackColor = True
        '
        'txtPublicKey
        '
        Me.txtPublicKey.Location = New System.Drawing.Point(332, 35)
        Me.txtPublicKey.Name = "txtPublicKey"
        Me.txtPublicKey.Size = New System.Drawing.Size(108, 20)
        Me.txtPublicKey.TabIndex = 15
        Me.txtPublicKey.Text = "MyCompanyName"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(242, 38)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Public Key:"
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(12, 63)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(428, 76)
        Me.TextBox1.TabIndex = 16
        Me.TextBox1.WordWrap = False
        '
        'cmdCloneSettings
        '
        Me.cmdCloneSettings.Enabled = False
        Me.cmdCloneSettings.Location = New System.Drawing.Point(446, 323)
        Me.cmdCloneSettings.Name = "cmdCloneSettings"
        Me.cmdCloneSettings.Size = New System.Drawing.Size(166, 23)
        Me.cmdCloneSettings.TabIndex = 17
        Me.cmdCloneSettings.Text = "Clone Settings"
        Me.cmdCloneSettings.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(472, 35)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(107, 23)
        Me.Button1.TabIndex = 18
        Me.Button1.Text = "Save"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(622, 409)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cmdCloneSettings)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.txtPublicKey)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdDeleteSettings)
        Me.Controls.Add(Me.cmdViewSettings)
        Me.Controls.Add(Me.cmdListSettings)
        Me.Controls.Add(Me.cmdRemoveLicense)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.cmdAddLicense)
        Me.Controls.Add(Me.cmdListUsers)
        Me.Controls.Add(Me.cmdListProducts)
        Me.Controls.Add(Me.txtServerPort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdConnect)
        Me.Controls.Add(Me.txtServerName)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "BelmeTec License Server Manager"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents txtServerName As System.Windows.Forms.TextBox
	Friend WithEvents cmdConnect As System.Windows.Forms.Button
	Friend WithEvents txtServerPort As System.Windows.Forms.TextBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents cmdListProducts As System.Windows.Forms.Button
	Friend WithEvents cmdListUsers As System.Windows.Forms.Button
    Friend WithEvents cmdAddLicense As System.Windows.Forms.Button
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
	Friend WithEvents cmdRemoveLicense As System.Windows.Forms.Button
	Friend WithEvents cmdListSettings As System.Windows.Forms.Button
	Friend WithEvents cmdViewSettings As System.Windows.Forms.Button
	Friend WithEvents cmdDeleteSettings As System.Windows.Forms.Button
	Friend WithEvents txtPublicKey As System.Windows.Forms.TextBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents cmdCloneSettings As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class

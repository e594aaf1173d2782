<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmYesNoPrompt
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Public WithEvents lblWindowMessage As System.Windows.Forms.Label
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmYesNoPrompt))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblWindowMessage = New System.Windows.Forms.Label
        Me.cmdYes = New C1.Win.C1Input.C1Button
        Me.cmdYesToAll = New C1.Win.C1Input.C1Button
        Me.cmdNoToAll = New C1.Win.C1Input.C1Button
        Me.cmdNo = New C1.Win.C1Input.C1Button
        Me.chkApplyChangeToAllFutureEmail = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lblWindowMessage
        '
        Me.lblWindowMessage.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblWindowMessage.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblWindowMessage.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWindowMessage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblWindowMessage.Location = New System.Drawing.Point(19, 24)
        Me.lblWindowMessage.Name = "lblWindowMessage"
        Me.lblWindowMessage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblWindowMessage.Size = New System.Drawing.Size(382, 58)
        Me.lblWindowMessage.TabIndex = 0
        Me.lblWindowMessage.Text = "A recurring email was supposed to have gone out.  Would you like to send it now a" & _
            "nyway?"
        '
        'cmdYes
        '
        Me.cmdYes.Location = New System.Drawing.Point(18, 90)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(86, 24)
        Me.cmdYes.TabIndex = 0
        Me.cmdYes.Text = "&Yes"
        Me.cmdYes.UseVisualStyleBackColor = True
        Me.cmdYes.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdYesToAll
        '
        Me.cmdYesToAll.Location = New System.Drawing.Point(114, 90)
        Me.cmdYesToAll.Name = "cmdYesToAll"
        Me.cmdYesToAll.Size = New System.Drawing.Size(86, 24)
        Me.cmdYesToAll.TabIndex = 1
        Me.cmdYesToAll.Text = "Y&es To All"
        Me.cmdYesToAll.UseVisualStyleBackColor = True
        Me.cmdYesToAll.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNoToAll
        '
        Me.cmdNoToAll.Location = New System.Drawing.Point(308, 90)
        Me.cmdNoToAll.Name = "cmdNoToAll"
        Me.cmdNoToAll.Size = New System.Drawing.Size(86, 24)
        Me.cmdNoToAll.TabIndex = 3
        Me.cmdNoToAll.Text = "N&o To All"
        Me.cmdNoToAll.UseVisualStyleBackColor = True
        Me.cmdNoToAll.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNo
        '
        Me.cmdNo.Location = New System.Drawing.Point(212, 90)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(86, 24)
        Me.cmdNo.TabIndex = 2
        Me.cmdNo.Text = "&No"
        Me.cmdNo.UseVisualStyleBackColor = True
        Me.cmdNo.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'chkApplyChangeToAllFutureEmail
        '
        Me.chkApplyChangeToAllFutureEmail.AutoSize = True
        Me.chkApplyChangeToAllFutureEmail.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkApplyChangeToAllFutureEmail.Location = New System.Drawing.Point(34, 126)
        Me.chkApplyChangeToAllFutureEmail.Name = "chkApplyChangeToAllFutureEmail"
        Me.chkApplyChangeToAllFutureEmail.Size = New System.Drawing.Size(353, 18)
        Me.chkApplyChangeToAllFutureEmail.TabIndex = 4
        Me.chkApplyChangeToAllFutureEmail.Text = "Do not prompt anymore and apply this choice to all future late Emails"
        Me.chkApplyChangeToAllFutureEmail.UseVisualStyleBackColor = True
        '
        'frmYesNoPrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(420, 152)
        Me.Controls.Add(Me.chkApplyChangeToAllFutureEmail)
        Me.Controls.Add(Me.cmdNoToAll)
        Me.Controls.Add(Me.cmdNo)
        Me.Controls.Add(Me.cmdYesToAll)
        Me.Controls.Add(Me.cmdYes)
        Me.Controls.Add(Me.lblWindowMessage)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.Name = "frmYesNoPrompt"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Schedule Recurring Email"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdYes As C1.Win.C1Input.C1Button
    Friend WithEvents cmdYesToAll As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNoToAll As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNo As C1.Win.C1Input.C1Button
    Friend WithEvents chkApplyChangeToAllFutureEmail As System.Windows.Forms.CheckBox
#End Region
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmYesNoPrompt
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lblWindowMessage As System.Windows.Forms.Label
    Friend WithEvents cmdYes As C1.Win.C1Input.C1Button
    Friend WithEvents cmdYesToAll As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNo As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNoToAll As C1.Win.C1Input.C1Button
    Friend WithEvents chkPredefinedDeleteOption As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmYesNoPrompt))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblWindowMessage = New System.Windows.Forms.Label
        Me.cmdYes = New C1.Win.C1Input.C1Button
        Me.cmdYesToAll = New C1.Win.C1Input.C1Button
        Me.cmdNo = New C1.Win.C1Input.C1Button
        Me.cmdNoToAll = New C1.Win.C1Input.C1Button
        Me.chkPredefinedDeleteOption = New System.Windows.Forms.CheckBox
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
        Me.lblWindowMessage.Size = New System.Drawing.Size(382, 40)
        Me.lblWindowMessage.TabIndex = 0
        Me.lblWindowMessage.Text = "An attachment was saved from this email.  Would you like to delete that as well?"
        '
        'cmdYes
        '
        Me.cmdYes.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.cmdYes.Location = New System.Drawing.Point(20, 70)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(84, 22)
        Me.cmdYes.TabIndex = 5
        Me.cmdYes.Text = "&Yes"
        Me.cmdYes.UseVisualStyleBackColor = True
        Me.cmdYes.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdYesToAll
        '
        Me.cmdYesToAll.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.cmdYesToAll.Location = New System.Drawing.Point(118, 70)
        Me.cmdYesToAll.Name = "cmdYesToAll"
        Me.cmdYesToAll.Size = New System.Drawing.Size(84, 22)
        Me.cmdYesToAll.TabIndex = 6
        Me.cmdYesToAll.Text = "Yes &to All"
        Me.cmdYesToAll.UseVisualStyleBackColor = True
        Me.cmdYesToAll.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNo
        '
        Me.cmdNo.DialogResult = System.Windows.Forms.DialogResult.No
        Me.cmdNo.Location = New System.Drawing.Point(216, 70)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(84, 22)
        Me.cmdNo.TabIndex = 7
        Me.cmdNo.Text = "&No"
        Me.cmdNo.UseVisualStyleBackColor = True
        Me.cmdNo.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNoToAll
        '
        Me.cmdNoToAll.DialogResult = System.Windows.Forms.DialogResult.No
        Me.cmdNoToAll.Location = New System.Drawing.Point(314, 70)
        Me.cmdNoToAll.Name = "cmdNoToAll"
        Me.cmdNoToAll.Size = New System.Drawing.Size(84, 22)
        Me.cmdNoToAll.TabIndex = 8
        Me.cmdNoToAll.Text = "No to &All"
        Me.cmdNoToAll.UseVisualStyleBackColor = True
        Me.cmdNoToAll.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'chkPredefinedDeleteOption
        '
        Me.chkPredefinedDeleteOption.AutoSize = True
        Me.chkPredefinedDeleteOption.Location = New System.Drawing.Point(32, 116)
        Me.chkPredefinedDeleteOption.Name = "chkPredefinedDeleteOption"
        Me.chkPredefinedDeleteOption.Size = New System.Drawing.Size(275, 17)
        Me.chkPredefinedDeleteOption.TabIndex = 9
        Me.chkPredefinedDeleteOption.Text = "Use this response for all deleted emails going forward"
        Me.chkPredefinedDeleteOption.UseVisualStyleBackColor = True
        '
        'frmYesNoPrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.CancelButton = Me.cmdNoToAll
        Me.ClientSize = New System.Drawing.Size(420, 147)
        Me.Controls.Add(Me.chkPredefinedDeleteOption)
        Me.Controls.Add(Me.cmdNoToAll)
        Me.Controls.Add(Me.cmdNo)
        Me.Controls.Add(Me.cmdYesToAll)
        Me.Controls.Add(Me.cmdYes)
        Me.Controls.Add(Me.lblWindowMessage)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.MaximizeBox = False
        Me.Name = "frmYesNoPrompt"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Delete Saved Attachment?"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

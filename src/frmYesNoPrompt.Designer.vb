<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmYesNoPrompt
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
        Me.lblWindowMessage = New System.Windows.Forms.Label()
        Me.chkApplyToAll = New System.Windows.Forms.CheckBox()
        Me.cmdYes = New C1.Win.C1Input.C1Button()
        Me.cmdNo = New C1.Win.C1Input.C1Button()
        CType(Me.cmdYes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdNo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblWindowMessage
        '
        Me.lblWindowMessage.Location = New System.Drawing.Point(12, 12)
        Me.lblWindowMessage.Name = "lblWindowMessage"
        Me.lblWindowMessage.Size = New System.Drawing.Size(436, 90)
        Me.lblWindowMessage.TabIndex = 0
        '
        'chkApplyToAll
        '
        Me.chkApplyToAll.Location = New System.Drawing.Point(12, 108)
        Me.chkApplyToAll.Name = "chkApplyToAll"
        Me.chkApplyToAll.Size = New System.Drawing.Size(436, 20)
        Me.chkApplyToAll.TabIndex = 1
        Me.chkApplyToAll.Text = "&Apply this selection to all late emails for this period"
        '
        'cmdYes
        '
        Me.cmdYes.Location = New System.Drawing.Point(140, 138)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(80, 26)
        Me.cmdYes.TabIndex = 2
        Me.cmdYes.Text = "&Yes"
        Me.cmdYes.UseVisualStyleBackColor = True
        Me.cmdYes.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'cmdNo
        '
        Me.cmdNo.Location = New System.Drawing.Point(244, 138)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(80, 26)
        Me.cmdNo.TabIndex = 3
        Me.cmdNo.Text = "&No"
        Me.cmdNo.UseVisualStyleBackColor = True
        Me.cmdNo.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
        '
        'frmYesNoPrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 176)
        Me.Controls.Add(Me.lblWindowMessage)
        Me.Controls.Add(Me.chkApplyToAll)
        Me.Controls.Add(Me.cmdYes)
        Me.Controls.Add(Me.cmdNo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmYesNoPrompt"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Schedule Recurring Email Pro"
        CType(Me.cmdYes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdNo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents lblWindowMessage As System.Windows.Forms.Label
    Public WithEvents chkApplyToAll As System.Windows.Forms.CheckBox
    Friend WithEvents cmdYes As C1.Win.C1Input.C1Button
    Friend WithEvents cmdNo As C1.Win.C1Input.C1Button
End Class

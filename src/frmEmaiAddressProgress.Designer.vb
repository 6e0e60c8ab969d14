<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmaiAddressProgress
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
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblProcessing = New System.Windows.Forms.Label()
        Me.lblEmailAddress = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(9, 71)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(446, 15)
        Me.ProgressBar1.TabIndex = 3
        '
        'lblProcessing
        '
        Me.lblProcessing.BackColor = System.Drawing.SystemColors.Control
        Me.lblProcessing.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProcessing.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProcessing.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProcessing.Location = New System.Drawing.Point(12, 18)
        Me.lblProcessing.Name = "lblProcessing"
        Me.lblProcessing.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProcessing.Size = New System.Drawing.Size(431, 19)
        Me.lblProcessing.TabIndex = 2
        Me.lblProcessing.Text = "Processing"
        '
        'lblEmailAddress
        '
        Me.lblEmailAddress.BackColor = System.Drawing.SystemColors.Control
        Me.lblEmailAddress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEmailAddress.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmailAddress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEmailAddress.Location = New System.Drawing.Point(6, 37)
        Me.lblEmailAddress.Name = "lblEmailAddress"
        Me.lblEmailAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEmailAddress.Size = New System.Drawing.Size(431, 19)
        Me.lblEmailAddress.TabIndex = 4
        '
        'frmEmaiAddressProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(472, 107)
        Me.Controls.Add(Me.lblEmailAddress)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblProcessing)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEmaiAddressProgress"
        Me.ShowIcon = False
        Me.Text = "Loading Email Addresses"
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Public WithEvents lblProcessing As System.Windows.Forms.Label
    Public WithEvents lblEmailAddress As System.Windows.Forms.Label
End Class

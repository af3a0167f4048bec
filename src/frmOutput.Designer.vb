<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOutput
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
        Me.tbxOutputArea = New System.Windows.Forms.TextBox
        Me.btnCancelClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'tbxOutputArea
        '
        Me.tbxOutputArea.BackColor = System.Drawing.SystemColors.Window
        Me.tbxOutputArea.Location = New System.Drawing.Point(12, 12)
        Me.tbxOutputArea.Multiline = True
        Me.tbxOutputArea.Name = "tbxOutputArea"
        Me.tbxOutputArea.ReadOnly = True
        Me.tbxOutputArea.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbxOutputArea.Size = New System.Drawing.Size(485, 440)
        Me.tbxOutputArea.TabIndex = 0
        '
        'btnCancelClose
        '
        Me.btnCancelClose.Location = New System.Drawing.Point(217, 465)
        Me.btnCancelClose.Name = "btnCancelClose"
        Me.btnCancelClose.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelClose.TabIndex = 1
        Me.btnCancelClose.Text = "Cancel"
        Me.btnCancelClose.UseVisualStyleBackColor = True
        '
        'frmOutput
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(509, 500)
        Me.Controls.Add(Me.btnCancelClose)
        Me.Controls.Add(Me.tbxOutputArea)
        Me.Name = "frmOutput"
        Me.Text = "AZM Output"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbxOutputArea As System.Windows.Forms.TextBox
    Friend WithEvents btnCancelClose As System.Windows.Forms.Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Main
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
        Me.lblXMLFile = New System.Windows.Forms.Label
        Me.tbxXMLFile = New System.Windows.Forms.TextBox
        Me.lblOutputFile = New System.Windows.Forms.Label
        Me.tbxOutputFile = New System.Windows.Forms.TextBox
        Me.btnRun = New System.Windows.Forms.Button
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.SuspendLayout()
        '
        'lblXMLFile
        '
        Me.lblXMLFile.AutoSize = True
        Me.lblXMLFile.Location = New System.Drawing.Point(12, 15)
        Me.lblXMLFile.Name = "lblXMLFile"
        Me.lblXMLFile.Size = New System.Drawing.Size(80, 13)
        Me.lblXMLFile.TabIndex = 0
        Me.lblXMLFile.Text = "XML config file:"
        '
        'tbxXMLFile
        '
        Me.tbxXMLFile.Location = New System.Drawing.Point(110, 12)
        Me.tbxXMLFile.Name = "tbxXMLFile"
        Me.tbxXMLFile.Size = New System.Drawing.Size(387, 20)
        Me.tbxXMLFile.TabIndex = 1
        '
        'lblOutputFile
        '
        Me.lblOutputFile.AutoSize = True
        Me.lblOutputFile.Location = New System.Drawing.Point(12, 41)
        Me.lblOutputFile.Name = "lblOutputFile"
        Me.lblOutputFile.Size = New System.Drawing.Size(60, 13)
        Me.lblOutputFile.TabIndex = 2
        Me.lblOutputFile.Text = "Output file:"
        '
        'tbxOutputFile
        '
        Me.tbxOutputFile.Location = New System.Drawing.Point(110, 38)
        Me.tbxOutputFile.Name = "tbxOutputFile"
        Me.tbxOutputFile.Size = New System.Drawing.Size(387, 20)
        Me.tbxOutputFile.TabIndex = 3
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(217, 70)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(75, 23)
        Me.btnRun.TabIndex = 4
        Me.btnRun.Text = "Run"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'frm_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(509, 105)
        Me.Controls.Add(Me.lblXMLFile)
        Me.Controls.Add(Me.tbxXMLFile)
        Me.Controls.Add(Me.lblOutputFile)
        Me.Controls.Add(Me.tbxOutputFile)
        Me.Controls.Add(Me.btnRun)
        Me.Name = "frm_Main"
        Me.Text = "AZM"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblXMLFile As System.Windows.Forms.Label
    Friend WithEvents tbxXMLFile As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputFile As System.Windows.Forms.Label
    Friend WithEvents tbxOutputFile As System.Windows.Forms.TextBox
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.components = New System.ComponentModel.Container()
        Me.LoadButton = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.MainPanel = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.MailButton = New System.Windows.Forms.Button()
        Me.MailtoTextBox = New System.Windows.Forms.TextBox()
        Me.CloseMeButton = New System.Windows.Forms.Button()
        Me.ReportRichTextBox = New System.Windows.Forms.RichTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MainPanel.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LoadButton
        '
        Me.LoadButton.Location = New System.Drawing.Point(3, 3)
        Me.LoadButton.Name = "LoadButton"
        Me.LoadButton.Size = New System.Drawing.Size(75, 23)
        Me.LoadButton.TabIndex = 0
        Me.LoadButton.Text = "Load file"
        Me.LoadButton.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(3, 72)
        Me.ProgressBar1.MarqueeAnimationSpeed = 1
        Me.ProgressBar1.Maximum = 10000
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(485, 31)
        Me.ProgressBar1.Step = 1
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 1
        '
        'MainPanel
        '
        Me.MainPanel.Controls.Add(Me.Panel1)
        Me.MainPanel.Controls.Add(Me.ReportRichTextBox)
        Me.MainPanel.Controls.Add(Me.Label3)
        Me.MainPanel.Controls.Add(Me.Label2)
        Me.MainPanel.Controls.Add(Me.Label1)
        Me.MainPanel.Controls.Add(Me.ProgressBar1)
        Me.MainPanel.Controls.Add(Me.LoadButton)
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainPanel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(500, 275)
        Me.MainPanel.TabIndex = 2
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Silver
        Me.Panel1.Controls.Add(Me.MailButton)
        Me.Panel1.Controls.Add(Me.MailtoTextBox)
        Me.Panel1.Controls.Add(Me.CloseMeButton)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 239)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(500, 36)
        Me.Panel1.TabIndex = 7
        '
        'MailButton
        '
        Me.MailButton.Location = New System.Drawing.Point(377, 10)
        Me.MailButton.Name = "MailButton"
        Me.MailButton.Size = New System.Drawing.Size(100, 23)
        Me.MailButton.TabIndex = 7
        Me.MailButton.Text = "Send Mail"
        Me.MailButton.UseVisualStyleBackColor = True
        Me.MailButton.Visible = False
        '
        'MailtoTextBox
        '
        Me.MailtoTextBox.Location = New System.Drawing.Point(151, 10)
        Me.MailtoTextBox.Name = "MailtoTextBox"
        Me.MailtoTextBox.Size = New System.Drawing.Size(209, 23)
        Me.MailtoTextBox.TabIndex = 6
        Me.MailtoTextBox.Visible = False
        '
        'CloseMeButton
        '
        Me.CloseMeButton.Location = New System.Drawing.Point(3, 10)
        Me.CloseMeButton.Name = "CloseMeButton"
        Me.CloseMeButton.Size = New System.Drawing.Size(100, 23)
        Me.CloseMeButton.TabIndex = 5
        Me.CloseMeButton.Text = "Close"
        Me.CloseMeButton.UseVisualStyleBackColor = True
        Me.CloseMeButton.Visible = False
        '
        'ReportRichTextBox
        '
        Me.ReportRichTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReportRichTextBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.ReportRichTextBox.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportRichTextBox.ForeColor = System.Drawing.Color.Fuchsia
        Me.ReportRichTextBox.Location = New System.Drawing.Point(0, 0)
        Me.ReportRichTextBox.Name = "ReportRichTextBox"
        Me.ReportRichTextBox.Size = New System.Drawing.Size(500, 38)
        Me.ReportRichTextBox.TabIndex = 6
        Me.ReportRichTextBox.Text = ""
        Me.ReportRichTextBox.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(137, 150)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(212, 16)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "                                                   "
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 169)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 16)
        Me.Label2.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 150)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(103, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "-------------------"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 275)
        Me.Controls.Add(Me.MainPanel)
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.Text = "Excel tool"
        Me.MainPanel.ResumeLayout(False)
        Me.MainPanel.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LoadButton As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CloseMeButton As System.Windows.Forms.Button
    Friend WithEvents ReportRichTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents MailButton As System.Windows.Forms.Button
    Friend WithEvents MailtoTextBox As System.Windows.Forms.TextBox

End Class

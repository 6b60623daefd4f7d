<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExternalQueryRunner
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
        Me.btnRun = New System.Windows.Forms.Button()
        Me.txtQueryName = New System.Windows.Forms.TextBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtRecipient = New System.Windows.Forms.TextBox()
        Me.TimerStart = New System.Windows.Forms.Timer(Me.components)
        Me.lnkAbort = New System.Windows.Forms.LinkLabel()
        Me.chkAgeCheck = New System.Windows.Forms.CheckBox()
        Me.chkLaunch = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnRun
        '
        Me.btnRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRun.Location = New System.Drawing.Point(281, 144)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(72, 37)
        Me.btnRun.TabIndex = 0
        Me.btnRun.Text = "Run"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'txtQueryName
        '
        Me.txtQueryName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtQueryName.Location = New System.Drawing.Point(12, 25)
        Me.txtQueryName.Name = "txtQueryName"
        Me.txtQueryName.Size = New System.Drawing.Size(341, 20)
        Me.txtQueryName.TabIndex = 1
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 168)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(47, 13)
        Me.lblStatus.TabIndex = 2
        Me.lblStatus.Text = "<status>"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Query"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Recipient"
        '
        'txtRecipient
        '
        Me.txtRecipient.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRecipient.Location = New System.Drawing.Point(12, 66)
        Me.txtRecipient.Name = "txtRecipient"
        Me.txtRecipient.Size = New System.Drawing.Size(341, 20)
        Me.txtRecipient.TabIndex = 4
        '
        'TimerStart
        '
        Me.TimerStart.Interval = 5000
        '
        'lnkAbort
        '
        Me.lnkAbort.AutoSize = True
        Me.lnkAbort.Location = New System.Drawing.Point(198, 166)
        Me.lnkAbort.Name = "lnkAbort"
        Me.lnkAbort.Size = New System.Drawing.Size(77, 13)
        Me.lnkAbort.TabIndex = 6
        Me.lnkAbort.TabStop = True
        Me.lnkAbort.Text = "Abort AutoRun"
        '
        'chkAgeCheck
        '
        Me.chkAgeCheck.AutoSize = True
        Me.chkAgeCheck.Location = New System.Drawing.Point(15, 92)
        Me.chkAgeCheck.Name = "chkAgeCheck"
        Me.chkAgeCheck.Size = New System.Drawing.Size(191, 17)
        Me.chkAgeCheck.TabIndex = 7
        Me.chkAgeCheck.Text = "Skip Download if data file uptodate"
        Me.chkAgeCheck.UseVisualStyleBackColor = True
        '
        'chkLaunch
        '
        Me.chkLaunch.AutoSize = True
        Me.chkLaunch.Location = New System.Drawing.Point(15, 115)
        Me.chkLaunch.Name = "chkLaunch"
        Me.chkLaunch.Size = New System.Drawing.Size(186, 17)
        Me.chkLaunch.TabIndex = 8
        Me.chkLaunch.Text = "Launch K-Console after download"
        Me.chkLaunch.UseVisualStyleBackColor = True
        '
        'frmExternalQueryRunner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(367, 188)
        Me.Controls.Add(Me.chkLaunch)
        Me.Controls.Add(Me.chkAgeCheck)
        Me.Controls.Add(Me.lnkAbort)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtRecipient)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.txtQueryName)
        Me.Controls.Add(Me.btnRun)
        Me.Name = "frmExternalQueryRunner"
        Me.Text = "K-QueryTool"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents txtQueryName As System.Windows.Forms.TextBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtRecipient As System.Windows.Forms.TextBox
    Friend WithEvents TimerStart As System.Windows.Forms.Timer
    Friend WithEvents lnkAbort As System.Windows.Forms.LinkLabel
    Friend WithEvents chkAgeCheck As System.Windows.Forms.CheckBox
    Friend WithEvents chkLaunch As System.Windows.Forms.CheckBox

End Class

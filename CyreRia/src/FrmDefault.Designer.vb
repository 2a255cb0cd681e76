<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDefault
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
        Me.GBoxDtb = New System.Windows.Forms.GroupBox()
        Me.ButPripojenie = New System.Windows.Forms.Button()
        Me.ButVisiblePass = New System.Windows.Forms.Button()
        Me.TextPrHeslo = New System.Windows.Forms.TextBox()
        Me.TextPrMeno = New System.Windows.Forms.TextBox()
        Me.TextIp = New System.Windows.Forms.TextBox()
        Me.TextDatabase = New System.Windows.Forms.TextBox()
        Me.LabMenoDtb = New System.Windows.Forms.Label()
        Me.LabIPDtb = New System.Windows.Forms.Label()
        Me.LabHesloDtb = New System.Windows.Forms.Label()
        Me.LabDtb = New System.Windows.Forms.Label()
        Me.GBoxDtb.SuspendLayout()
        Me.SuspendLayout()
        '
        'GBoxDtb
        '
        Me.GBoxDtb.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.GBoxDtb.Controls.Add(Me.ButPripojenie)
        Me.GBoxDtb.Controls.Add(Me.ButVisiblePass)
        Me.GBoxDtb.Controls.Add(Me.TextPrHeslo)
        Me.GBoxDtb.Controls.Add(Me.TextPrMeno)
        Me.GBoxDtb.Controls.Add(Me.TextIp)
        Me.GBoxDtb.Controls.Add(Me.TextDatabase)
        Me.GBoxDtb.Controls.Add(Me.LabMenoDtb)
        Me.GBoxDtb.Controls.Add(Me.LabIPDtb)
        Me.GBoxDtb.Controls.Add(Me.LabHesloDtb)
        Me.GBoxDtb.Controls.Add(Me.LabDtb)
        Me.GBoxDtb.ForeColor = System.Drawing.Color.White
        Me.GBoxDtb.Location = New System.Drawing.Point(12, 12)
        Me.GBoxDtb.Name = "GBoxDtb"
        Me.GBoxDtb.Size = New System.Drawing.Size(500, 186)
        Me.GBoxDtb.TabIndex = 13
        Me.GBoxDtb.TabStop = False
        Me.GBoxDtb.Text = "Nastavenie databázeX"
        '
        'ButPripojenie
        '
        Me.ButPripojenie.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ButPripojenie.Font = New System.Drawing.Font("Corbel", 9.0!)
        Me.ButPripojenie.ForeColor = System.Drawing.Color.White
        Me.ButPripojenie.Location = New System.Drawing.Point(252, 147)
        Me.ButPripojenie.Name = "ButPripojenie"
        Me.ButPripojenie.Size = New System.Drawing.Size(182, 23)
        Me.ButPripojenie.TabIndex = 8
        Me.ButPripojenie.Text = "Test PripojeniaX"
        Me.ButPripojenie.UseVisualStyleBackColor = True
        '
        'ButVisiblePass
        '
        Me.ButVisiblePass.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButVisiblePass.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.ButVisiblePass.ForeColor = System.Drawing.Color.White
        Me.ButVisiblePass.Location = New System.Drawing.Point(440, 84)
        Me.ButVisiblePass.Name = "ButVisiblePass"
        Me.ButVisiblePass.Size = New System.Drawing.Size(23, 23)
        Me.ButVisiblePass.TabIndex = 7
        Me.ButVisiblePass.UseVisualStyleBackColor = True
        '
        'TextPrHeslo
        '
        Me.TextPrHeslo.Location = New System.Drawing.Point(252, 84)
        Me.TextPrHeslo.Name = "TextPrHeslo"
        Me.TextPrHeslo.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextPrHeslo.Size = New System.Drawing.Size(182, 20)
        Me.TextPrHeslo.TabIndex = 2
        '
        'TextPrMeno
        '
        Me.TextPrMeno.Location = New System.Drawing.Point(252, 58)
        Me.TextPrMeno.Name = "TextPrMeno"
        Me.TextPrMeno.Size = New System.Drawing.Size(182, 20)
        Me.TextPrMeno.TabIndex = 1
        '
        'TextIp
        '
        Me.TextIp.Location = New System.Drawing.Point(106, 110)
        Me.TextIp.Name = "TextIp"
        Me.TextIp.Size = New System.Drawing.Size(328, 20)
        Me.TextIp.TabIndex = 3
        '
        'TextDatabase
        '
        Me.TextDatabase.Location = New System.Drawing.Point(252, 32)
        Me.TextDatabase.Name = "TextDatabase"
        Me.TextDatabase.Size = New System.Drawing.Size(182, 20)
        Me.TextDatabase.TabIndex = 0
        '
        'LabMenoDtb
        '
        Me.LabMenoDtb.AutoSize = True
        Me.LabMenoDtb.Location = New System.Drawing.Point(28, 61)
        Me.LabMenoDtb.Name = "LabMenoDtb"
        Me.LabMenoDtb.Size = New System.Drawing.Size(72, 13)
        Me.LabMenoDtb.TabIndex = 3
        Me.LabMenoDtb.Text = "Meno (User)X"
        '
        'LabIPDtb
        '
        Me.LabIPDtb.AutoSize = True
        Me.LabIPDtb.Location = New System.Drawing.Point(28, 113)
        Me.LabIPDtb.Name = "LabIPDtb"
        Me.LabIPDtb.Size = New System.Drawing.Size(24, 13)
        Me.LabIPDtb.TabIndex = 2
        Me.LabIPDtb.Text = "IPX"
        '
        'LabHesloDtb
        '
        Me.LabHesloDtb.AutoSize = True
        Me.LabHesloDtb.Location = New System.Drawing.Point(28, 87)
        Me.LabHesloDtb.Name = "LabHesloDtb"
        Me.LabHesloDtb.Size = New System.Drawing.Size(41, 13)
        Me.LabHesloDtb.TabIndex = 1
        Me.LabHesloDtb.Text = "HesloX"
        '
        'LabDtb
        '
        Me.LabDtb.AutoSize = True
        Me.LabDtb.Location = New System.Drawing.Point(28, 39)
        Me.LabDtb.Name = "LabDtb"
        Me.LabDtb.Size = New System.Drawing.Size(115, 13)
        Me.LabDtb.TabIndex = 0
        Me.LabDtb.Text = "Databáza (Database)X"
        '
        'FrmDefault
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(525, 214)
        Me.Controls.Add(Me.GBoxDtb)
        Me.Name = "FrmDefault"
        Me.Text = "FrmDefault"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.GBoxDtb.ResumeLayout(False)
        Me.GBoxDtb.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GBoxDtb As System.Windows.Forms.GroupBox
    Friend WithEvents ButPripojenie As System.Windows.Forms.Button
    Friend WithEvents ButVisiblePass As System.Windows.Forms.Button
    Friend WithEvents TextPrHeslo As System.Windows.Forms.TextBox
    Friend WithEvents TextPrMeno As System.Windows.Forms.TextBox
    Friend WithEvents TextIp As System.Windows.Forms.TextBox
    Friend WithEvents TextDatabase As System.Windows.Forms.TextBox
    Friend WithEvents LabMenoDtb As System.Windows.Forms.Label
    Friend WithEvents LabIPDtb As System.Windows.Forms.Label
    Friend WithEvents LabHesloDtb As System.Windows.Forms.Label
    Friend WithEvents LabDtb As System.Windows.Forms.Label

End Class

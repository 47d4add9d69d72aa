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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.C_COMPorts = New System.Windows.Forms.ComboBox()
        Me.B_Connect = New System.Windows.Forms.Button()
        Me.B_Load = New System.Windows.Forms.Button()
        Me.B_Save = New System.Windows.Forms.Button()
        Me.L_I = New System.Windows.Forms.Label()
        Me.P_I = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.C_Modus = New System.Windows.Forms.ComboBox()
        Me.C_Timebase = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.B_Null = New System.Windows.Forms.Button()
        Me.S_Glaettung = New System.Windows.Forms.TrackBar()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.R_ScFixed = New System.Windows.Forms.RadioButton()
        Me.R_ScAuto = New System.Windows.Forms.RadioButton()
        Me.G_Skala = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        CType(Me.P_I, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.S_Glaettung, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.G_Skala.SuspendLayout()
        Me.SuspendLayout()
        '
        'C_COMPorts
        '
        Me.C_COMPorts.FormattingEnabled = True
        Me.C_COMPorts.Location = New System.Drawing.Point(13, 16)
        Me.C_COMPorts.Name = "C_COMPorts"
        Me.C_COMPorts.Size = New System.Drawing.Size(97, 21)
        Me.C_COMPorts.TabIndex = 0
        '
        'B_Connect
        '
        Me.B_Connect.Location = New System.Drawing.Point(13, 43)
        Me.B_Connect.Name = "B_Connect"
        Me.B_Connect.Size = New System.Drawing.Size(97, 44)
        Me.B_Connect.TabIndex = 1
        Me.B_Connect.Text = "Connect"
        Me.B_Connect.UseVisualStyleBackColor = True
        '
        'B_Load
        '
        Me.B_Load.Enabled = False
        Me.B_Load.Location = New System.Drawing.Point(13, 262)
        Me.B_Load.Name = "B_Load"
        Me.B_Load.Size = New System.Drawing.Size(97, 44)
        Me.B_Load.TabIndex = 19
        Me.B_Load.Text = "Load"
        Me.B_Load.UseVisualStyleBackColor = True
        '
        'B_Save
        '
        Me.B_Save.Enabled = False
        Me.B_Save.Location = New System.Drawing.Point(13, 312)
        Me.B_Save.Name = "B_Save"
        Me.B_Save.Size = New System.Drawing.Size(97, 44)
        Me.B_Save.TabIndex = 20
        Me.B_Save.Text = "Save"
        Me.B_Save.UseVisualStyleBackColor = True
        '
        'L_I
        '
        Me.L_I.AutoSize = True
        Me.L_I.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_I.Location = New System.Drawing.Point(89, 368)
        Me.L_I.Name = "L_I"
        Me.L_I.Size = New System.Drawing.Size(35, 24)
        Me.L_I.TabIndex = 22
        Me.L_I.Text = "0,0"
        Me.L_I.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'P_I
        '
        Me.P_I.BackColor = System.Drawing.Color.Green
        Me.P_I.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_I.Location = New System.Drawing.Point(179, 21)
        Me.P_I.Name = "P_I"
        Me.P_I.Size = New System.Drawing.Size(636, 319)
        Me.P_I.TabIndex = 20
        Me.P_I.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 368)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 24)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Iavg (A):"
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog1"
        '
        'C_Modus
        '
        Me.C_Modus.FormattingEnabled = True
        Me.C_Modus.Location = New System.Drawing.Point(13, 114)
        Me.C_Modus.Name = "C_Modus"
        Me.C_Modus.Size = New System.Drawing.Size(96, 21)
        Me.C_Modus.TabIndex = 23
        '
        'C_Timebase
        '
        Me.C_Timebase.FormattingEnabled = True
        Me.C_Timebase.Location = New System.Drawing.Point(13, 160)
        Me.C_Timebase.Name = "C_Timebase"
        Me.C_Timebase.Size = New System.Drawing.Size(71, 21)
        Me.C_Timebase.TabIndex = 24
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 98)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(67, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Mess-Modus"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 144)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "Zeitbasis"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(90, 163)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(20, 13)
        Me.Label4.TabIndex = 27
        Me.Label4.Text = "ms"
        '
        'Timer
        '
        Me.Timer.Interval = 500
        '
        'B_Null
        '
        Me.B_Null.Location = New System.Drawing.Point(13, 191)
        Me.B_Null.Name = "B_Null"
        Me.B_Null.Size = New System.Drawing.Size(97, 44)
        Me.B_Null.TabIndex = 28
        Me.B_Null.Text = "0-Set"
        Me.B_Null.UseVisualStyleBackColor = True
        '
        'S_Glaettung
        '
        Me.S_Glaettung.LargeChange = 1
        Me.S_Glaettung.Location = New System.Drawing.Point(251, 368)
        Me.S_Glaettung.Name = "S_Glaettung"
        Me.S_Glaettung.Size = New System.Drawing.Size(144, 45)
        Me.S_Glaettung.TabIndex = 29
        Me.S_Glaettung.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(195, 376)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(50, 13)
        Me.Label5.TabIndex = 30
        Me.Label5.Text = "Glättung:"
        '
        'R_ScFixed
        '
        Me.R_ScFixed.AutoSize = True
        Me.R_ScFixed.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.R_ScFixed.Checked = True
        Me.R_ScFixed.Location = New System.Drawing.Point(15, 13)
        Me.R_ScFixed.Name = "R_ScFixed"
        Me.R_ScFixed.Size = New System.Drawing.Size(50, 17)
        Me.R_ScFixed.TabIndex = 31
        Me.R_ScFixed.TabStop = True
        Me.R_ScFixed.Text = "Fixed"
        Me.R_ScFixed.UseVisualStyleBackColor = True
        '
        'R_ScAuto
        '
        Me.R_ScAuto.AutoSize = True
        Me.R_ScAuto.Location = New System.Drawing.Point(83, 13)
        Me.R_ScAuto.Name = "R_ScAuto"
        Me.R_ScAuto.Size = New System.Drawing.Size(47, 17)
        Me.R_ScAuto.TabIndex = 32
        Me.R_ScAuto.Text = "Auto"
        Me.R_ScAuto.UseVisualStyleBackColor = True
        '
        'G_Skala
        '
        Me.G_Skala.Controls.Add(Me.R_ScAuto)
        Me.G_Skala.Controls.Add(Me.R_ScFixed)
        Me.G_Skala.Location = New System.Drawing.Point(463, 360)
        Me.G_Skala.Name = "G_Skala"
        Me.G_Skala.Size = New System.Drawing.Size(146, 41)
        Me.G_Skala.TabIndex = 33
        Me.G_Skala.TabStop = False
        Me.G_Skala.Text = "Skala"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(137, 4)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(43, 13)
        Me.Label6.TabIndex = 34
        Me.Label6.Text = "Ampere"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(811, 355)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(26, 13)
        Me.Label7.TabIndex = 35
        Me.Label7.Text = "Sek"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(849, 401)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.G_Skala)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.S_Glaettung)
        Me.Controls.Add(Me.B_Null)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.C_Timebase)
        Me.Controls.Add(Me.C_Modus)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.P_I)
        Me.Controls.Add(Me.L_I)
        Me.Controls.Add(Me.B_Save)
        Me.Controls.Add(Me.B_Load)
        Me.Controls.Add(Me.B_Connect)
        Me.Controls.Add(Me.C_COMPorts)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.Text = "CYVAVO Strommesszange"
        CType(Me.P_I, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.S_Glaettung, System.ComponentModel.ISupportInitialize).EndInit()
        Me.G_Skala.ResumeLayout(False)
        Me.G_Skala.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents C_COMPorts As System.Windows.Forms.ComboBox
    Friend WithEvents B_Connect As System.Windows.Forms.Button
    Friend WithEvents B_Load As System.Windows.Forms.Button
    Friend WithEvents B_Save As System.Windows.Forms.Button
    Friend WithEvents L_I As System.Windows.Forms.Label
    Friend WithEvents P_I As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog As OpenFileDialog
    Friend WithEvents SaveFileDialog As SaveFileDialog
    Friend WithEvents C_Modus As ComboBox
    Friend WithEvents C_Timebase As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Friend WithEvents B_Null As Button
    Friend WithEvents S_Glaettung As TrackBar
    Friend WithEvents Label5 As Label
    Friend WithEvents R_ScFixed As RadioButton
    Friend WithEvents R_ScAuto As RadioButton
    Friend WithEvents G_Skala As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.B_Connect = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.L_Gramm = New System.Windows.Forms.Label()
        Me.L_Grad = New System.Windows.Forms.Label()
        Me.C_COMPorts = New System.Windows.Forms.ComboBox()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.T_Anweisung = New System.Windows.Forms.TextBox()
        Me.B_Pos = New System.Windows.Forms.Button()
        Me.B_Neg = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.P_Pos = New System.Windows.Forms.PictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.P_S1 = New System.Windows.Forms.PictureBox()
        Me.P_S2 = New System.Windows.Forms.PictureBox()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.Timer_TUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.L_S1Gramm = New System.Windows.Forms.Label()
        Me.L_S1Grad = New System.Windows.Forms.Label()
        Me.L_S2Gramm = New System.Windows.Forms.Label()
        Me.L_S2Grad = New System.Windows.Forms.Label()
        CType(Me.P_Pos, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.P_S1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.P_S2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'B_Connect
        '
        Me.B_Connect.Location = New System.Drawing.Point(12, 67)
        Me.B_Connect.Name = "B_Connect"
        Me.B_Connect.Size = New System.Drawing.Size(86, 45)
        Me.B_Connect.TabIndex = 0
        Me.B_Connect.Text = "Connect"
        Me.B_Connect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 157)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 24)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Pos:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 325)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 24)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Sens 1:"
        '
        'L_Gramm
        '
        Me.L_Gramm.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.L_Gramm.Font = New System.Drawing.Font("Microsoft Sans Serif", 30.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_Gramm.Location = New System.Drawing.Point(961, 16)
        Me.L_Gramm.Name = "L_Gramm"
        Me.L_Gramm.Size = New System.Drawing.Size(121, 46)
        Me.L_Gramm.TabIndex = 3
        Me.L_Gramm.Text = "T.b.d."
        Me.L_Gramm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_Grad
        '
        Me.L_Grad.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.L_Grad.Font = New System.Drawing.Font("Microsoft Sans Serif", 30.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_Grad.Location = New System.Drawing.Point(961, 67)
        Me.L_Grad.Name = "L_Grad"
        Me.L_Grad.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.L_Grad.Size = New System.Drawing.Size(121, 46)
        Me.L_Grad.TabIndex = 4
        Me.L_Grad.Text = "T.b.d."
        Me.L_Grad.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'C_COMPorts
        '
        Me.C_COMPorts.FormattingEnabled = True
        Me.C_COMPorts.Location = New System.Drawing.Point(12, 12)
        Me.C_COMPorts.Name = "C_COMPorts"
        Me.C_COMPorts.Size = New System.Drawing.Size(86, 21)
        Me.C_COMPorts.TabIndex = 7
        '
        'T_Anweisung
        '
        Me.T_Anweisung.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.T_Anweisung.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.T_Anweisung.Location = New System.Drawing.Point(116, 12)
        Me.T_Anweisung.Multiline = True
        Me.T_Anweisung.Name = "T_Anweisung"
        Me.T_Anweisung.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.T_Anweisung.Size = New System.Drawing.Size(744, 101)
        Me.T_Anweisung.TabIndex = 8
        '
        'B_Pos
        '
        Me.B_Pos.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Pos.Location = New System.Drawing.Point(866, 12)
        Me.B_Pos.Name = "B_Pos"
        Me.B_Pos.Size = New System.Drawing.Size(86, 50)
        Me.B_Pos.TabIndex = 9
        Me.B_Pos.Text = "OK"
        Me.B_Pos.UseVisualStyleBackColor = True
        '
        'B_Neg
        '
        Me.B_Neg.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Neg.Location = New System.Drawing.Point(866, 68)
        Me.B_Neg.Name = "B_Neg"
        Me.B_Neg.Size = New System.Drawing.Size(86, 45)
        Me.B_Neg.TabIndex = 10
        Me.B_Neg.Text = "Skip"
        Me.B_Neg.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 30.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(1080, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(42, 46)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "g"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 30.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(1080, 67)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(36, 46)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "°"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'P_Pos
        '
        Me.P_Pos.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.P_Pos.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.P_Pos.Location = New System.Drawing.Point(91, 131)
        Me.P_Pos.Name = "P_Pos"
        Me.P_Pos.Size = New System.Drawing.Size(1030, 90)
        Me.P_Pos.TabIndex = 13
        Me.P_Pos.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(12, 556)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(73, 24)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Sens 2:"
        '
        'P_S1
        '
        Me.P_S1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.P_S1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.P_S1.Location = New System.Drawing.Point(91, 241)
        Me.P_S1.Name = "P_S1"
        Me.P_S1.Size = New System.Drawing.Size(1029, 198)
        Me.P_S1.TabIndex = 15
        Me.P_S1.TabStop = False
        '
        'P_S2
        '
        Me.P_S2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.P_S2.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.P_S2.Location = New System.Drawing.Point(91, 462)
        Me.P_S2.Name = "P_S2"
        Me.P_S2.Size = New System.Drawing.Size(1029, 198)
        Me.P_S2.TabIndex = 16
        Me.P_S2.TabStop = False
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog1"
        '
        'Timer_TUpdate
        '
        Me.Timer_TUpdate.Interval = 500
        '
        'L_S1Gramm
        '
        Me.L_S1Gramm.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_S1Gramm.Location = New System.Drawing.Point(12, 359)
        Me.L_S1Gramm.Name = "L_S1Gramm"
        Me.L_S1Gramm.Size = New System.Drawing.Size(73, 24)
        Me.L_S1Gramm.TabIndex = 17
        Me.L_S1Gramm.Text = "xxx"
        Me.L_S1Gramm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_S1Grad
        '
        Me.L_S1Grad.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_S1Grad.Location = New System.Drawing.Point(12, 392)
        Me.L_S1Grad.Name = "L_S1Grad"
        Me.L_S1Grad.Size = New System.Drawing.Size(73, 24)
        Me.L_S1Grad.TabIndex = 18
        Me.L_S1Grad.Text = "xxx"
        Me.L_S1Grad.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_S2Gramm
        '
        Me.L_S2Gramm.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_S2Gramm.Location = New System.Drawing.Point(12, 590)
        Me.L_S2Gramm.Name = "L_S2Gramm"
        Me.L_S2Gramm.Size = New System.Drawing.Size(73, 24)
        Me.L_S2Gramm.TabIndex = 19
        Me.L_S2Gramm.Text = "xxx"
        Me.L_S2Gramm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'L_S2Grad
        '
        Me.L_S2Grad.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_S2Grad.Location = New System.Drawing.Point(12, 623)
        Me.L_S2Grad.Name = "L_S2Grad"
        Me.L_S2Grad.Size = New System.Drawing.Size(73, 24)
        Me.L_S2Grad.TabIndex = 20
        Me.L_S2Grad.Text = "xxx"
        Me.L_S2Grad.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1142, 672)
        Me.Controls.Add(Me.L_S2Grad)
        Me.Controls.Add(Me.L_S2Gramm)
        Me.Controls.Add(Me.L_S1Grad)
        Me.Controls.Add(Me.L_S1Gramm)
        Me.Controls.Add(Me.P_S2)
        Me.Controls.Add(Me.P_S1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.P_Pos)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.B_Neg)
        Me.Controls.Add(Me.B_Pos)
        Me.Controls.Add(Me.T_Anweisung)
        Me.Controls.Add(Me.C_COMPorts)
        Me.Controls.Add(Me.L_Grad)
        Me.Controls.Add(Me.L_Gramm)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.B_Connect)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(1158, 711)
        Me.Name = "MainForm"
        Me.Text = "Wuchtbock"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.P_Pos, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.P_S1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.P_S2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents B_Connect As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents L_Gramm As System.Windows.Forms.Label
    Friend WithEvents L_Grad As System.Windows.Forms.Label
    Friend WithEvents C_COMPorts As System.Windows.Forms.ComboBox
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents T_Anweisung As System.Windows.Forms.TextBox
    Friend WithEvents B_Pos As System.Windows.Forms.Button
    Friend WithEvents B_Neg As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents P_Pos As System.Windows.Forms.PictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents P_S1 As System.Windows.Forms.PictureBox
    Friend WithEvents P_S2 As System.Windows.Forms.PictureBox
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Timer_TUpdate As System.Windows.Forms.Timer
    Friend WithEvents L_S1Gramm As System.Windows.Forms.Label
    Friend WithEvents L_S1Grad As System.Windows.Forms.Label
    Friend WithEvents L_S2Gramm As System.Windows.Forms.Label
    Friend WithEvents L_S2Grad As System.Windows.Forms.Label
End Class

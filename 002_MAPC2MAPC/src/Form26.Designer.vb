<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form26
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
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.CheckBox6 = New System.Windows.Forms.CheckBox()
        Me.CheckBox7 = New System.Windows.Forms.CheckBox()
        Me.CheckBox8 = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextBox7 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TextBox9 = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TextBox10 = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TextBox11 = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TextBox12 = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TextBox13 = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.CheckBox9 = New System.Windows.Forms.CheckBox()
        Me.CheckBox10 = New System.Windows.Forms.CheckBox()
        Me.CheckBox11 = New System.Windows.Forms.CheckBox()
        Me.CheckBox12 = New System.Windows.Forms.CheckBox()
        Me.CheckBox13 = New System.Windows.Forms.CheckBox()
        Me.CheckBox14 = New System.Windows.Forms.CheckBox()
        Me.CheckBox15 = New System.Windows.Forms.CheckBox()
        Me.CheckBox16 = New System.Windows.Forms.CheckBox()
        Me.CheckBox17 = New System.Windows.Forms.CheckBox()
        Me.CheckBox18 = New System.Windows.Forms.CheckBox()
        Me.CheckBox19 = New System.Windows.Forms.CheckBox()
        Me.CheckBox20 = New System.Windows.Forms.CheckBox()
        Me.CheckBox21 = New System.Windows.Forms.CheckBox()
        Me.CheckBox22 = New System.Windows.Forms.CheckBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.TextBox14 = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TextBox15 = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.TextBox16 = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.TextBox17 = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.TextBox18 = New System.Windows.Forms.TextBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.CheckBox23 = New System.Windows.Forms.CheckBox()
        Me.CheckBox24 = New System.Windows.Forms.CheckBox()
        Me.CheckBox25 = New System.Windows.Forms.CheckBox()
        Me.CheckBox26 = New System.Windows.Forms.CheckBox()
        Me.CheckBox27 = New System.Windows.Forms.CheckBox()
        Me.CheckBox28 = New System.Windows.Forms.CheckBox()
        Me.CheckBox29 = New System.Windows.Forms.CheckBox()
        Me.CheckBox30 = New System.Windows.Forms.CheckBox()
        Me.CheckBox31 = New System.Windows.Forms.CheckBox()
        Me.CheckBox32 = New System.Windows.Forms.CheckBox()
        Me.CheckBox33 = New System.Windows.Forms.CheckBox()
        Me.CheckBox34 = New System.Windows.Forms.CheckBox()
        Me.CheckBox35 = New System.Windows.Forms.CheckBox()
        Me.CheckBox36 = New System.Windows.Forms.CheckBox()
        Me.CheckBox37 = New System.Windows.Forms.CheckBox()
        Me.CheckBox38 = New System.Windows.Forms.CheckBox()
        Me.CheckBox39 = New System.Windows.Forms.CheckBox()
        Me.CheckBox40 = New System.Windows.Forms.CheckBox()
        Me.CheckBox41 = New System.Windows.Forms.CheckBox()
        Me.CheckBox42 = New System.Windows.Forms.CheckBox()
        Me.CheckBox43 = New System.Windows.Forms.CheckBox()
        Me.CheckBox44 = New System.Windows.Forms.CheckBox()
        Me.CheckBox45 = New System.Windows.Forms.CheckBox()
        Me.CheckBox46 = New System.Windows.Forms.CheckBox()
        Me.CheckBox47 = New System.Windows.Forms.CheckBox()
        Me.CheckBox48 = New System.Windows.Forms.CheckBox()
        Me.CheckBox49 = New System.Windows.Forms.CheckBox()
        Me.CheckBox50 = New System.Windows.Forms.CheckBox()
        Me.CheckBox51 = New System.Windows.Forms.CheckBox()
        Me.CheckBox52 = New System.Windows.Forms.CheckBox()
        Me.CheckBox53 = New System.Windows.Forms.CheckBox()
        Me.CheckBox54 = New System.Windows.Forms.CheckBox()
        Me.CheckBox55 = New System.Windows.Forms.CheckBox()
        Me.CheckBox56 = New System.Windows.Forms.CheckBox()
        Me.CheckBox57 = New System.Windows.Forms.CheckBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.TextBox19 = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.TextBox20 = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.TextBox21 = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.TextBox22 = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.TextBox23 = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.TextBox24 = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.TextBox25 = New System.Windows.Forms.TextBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.TextBox26 = New System.Windows.Forms.TextBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.CheckBox58 = New System.Windows.Forms.CheckBox()
        Me.CheckBox59 = New System.Windows.Forms.CheckBox()
        Me.CheckBox60 = New System.Windows.Forms.CheckBox()
        Me.CheckBox61 = New System.Windows.Forms.CheckBox()
        Me.CheckBox62 = New System.Windows.Forms.CheckBox()
        Me.CheckBox63 = New System.Windows.Forms.CheckBox()
        Me.CheckBox64 = New System.Windows.Forms.CheckBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.TextBox27 = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.TextBox28 = New System.Windows.Forms.TextBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.TextBox29 = New System.Windows.Forms.TextBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.TextBox30 = New System.Windows.Forms.TextBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.TextBox31 = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.TextBox32 = New System.Windows.Forms.TextBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.TextBox33 = New System.Windows.Forms.TextBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.TextBox34 = New System.Windows.Forms.TextBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.TextBox35 = New System.Windows.Forms.TextBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.TextBox36 = New System.Windows.Forms.TextBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.TextBox37 = New System.Windows.Forms.TextBox()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.CheckBox65 = New System.Windows.Forms.CheckBox()
        Me.CheckBox66 = New System.Windows.Forms.CheckBox()
        Me.CheckBox67 = New System.Windows.Forms.CheckBox()
        Me.CheckBox68 = New System.Windows.Forms.CheckBox()
        Me.CheckBox69 = New System.Windows.Forms.CheckBox()
        Me.CheckBox70 = New System.Windows.Forms.CheckBox()
        Me.CheckBox71 = New System.Windows.Forms.CheckBox()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.TextBox38 = New System.Windows.Forms.TextBox()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.TextBox39 = New System.Windows.Forms.TextBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.TextBox40 = New System.Windows.Forms.TextBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.TextBox41 = New System.Windows.Forms.TextBox()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.TextBox42 = New System.Windows.Forms.TextBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.TextBox43 = New System.Windows.Forms.TextBox()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.TextBox44 = New System.Windows.Forms.TextBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.TextBox45 = New System.Windows.Forms.TextBox()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.TextBox46 = New System.Windows.Forms.TextBox()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.TextBox47 = New System.Windows.Forms.TextBox()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.TextBox48 = New System.Windows.Forms.TextBox()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.TextBox49 = New System.Windows.Forms.TextBox()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.TextBox50 = New System.Windows.Forms.TextBox()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.TextBox51 = New System.Windows.Forms.TextBox()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.TextBox52 = New System.Windows.Forms.TextBox()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.TextBox53 = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(760, 500)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.CheckBox1)
        Me.TabPage1.Controls.Add(Me.CheckBox2)
        Me.TabPage1.Controls.Add(Me.CheckBox3)
        Me.TabPage1.Controls.Add(Me.CheckBox4)
        Me.TabPage1.Controls.Add(Me.CheckBox5)
        Me.TabPage1.Controls.Add(Me.CheckBox6)
        Me.TabPage1.Controls.Add(Me.CheckBox7)
        Me.TabPage1.Controls.Add(Me.CheckBox8)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.TextBox1)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.TextBox2)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.TextBox3)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.TextBox4)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.TextBox5)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.TextBox6)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.TextBox7)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.TextBox8)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.TextBox9)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.TextBox10)
        Me.TabPage1.Controls.Add(Me.Label11)
        Me.TabPage1.Controls.Add(Me.TextBox11)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.TextBox12)
        Me.TabPage1.Controls.Add(Me.Label13)
        Me.TabPage1.Controls.Add(Me.TextBox13)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(752, 474)
        Me.TabPage1.TabIndex = 1
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(10, 10)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.TabIndex = 2
        Me.CheckBox1.Text = "Warn before overwriting files"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(10, 32)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.TabIndex = 3
        Me.CheckBox2.Text = "Write calibrations in WGS 84"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Location = New System.Drawing.Point(10, 54)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.TabIndex = 4
        Me.CheckBox3.Text = "Stretch rather than rotate"
        Me.CheckBox3.UseVisualStyleBackColor = True
        '
        'CheckBox4
        '
        Me.CheckBox4.AutoSize = True
        Me.CheckBox4.Location = New System.Drawing.Point(10, 76)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.TabIndex = 5
        Me.CheckBox4.Text = "Show latitude/longitude grid on the map view"
        Me.CheckBox4.UseVisualStyleBackColor = True
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Location = New System.Drawing.Point(10, 98)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.TabIndex = 6
        Me.CheckBox5.Text = "Save calibration after editing"
        Me.CheckBox5.UseVisualStyleBackColor = True
        '
        'CheckBox6
        '
        Me.CheckBox6.AutoSize = True
        Me.CheckBox6.Location = New System.Drawing.Point(10, 120)
        Me.CheckBox6.Name = "CheckBox6"
        Me.CheckBox6.TabIndex = 7
        Me.CheckBox6.Text = "Southern hemisphere"
        Me.CheckBox6.UseVisualStyleBackColor = True
        '
        'CheckBox7
        '
        Me.CheckBox7.AutoSize = True
        Me.CheckBox7.Location = New System.Drawing.Point(10, 142)
        Me.CheckBox7.Name = "CheckBox7"
        Me.CheckBox7.TabIndex = 8
        Me.CheckBox7.Text = "Print latitude/longitude grid"
        Me.CheckBox7.UseVisualStyleBackColor = True
        '
        'CheckBox8
        '
        Me.CheckBox8.AutoSize = True
        Me.CheckBox8.Location = New System.Drawing.Point(10, 164)
        Me.CheckBox8.Name = "CheckBox8"
        Me.CheckBox8.TabIndex = 9
        Me.CheckBox8.Text = "Skip batch errors (end the run)"
        Me.CheckBox8.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(260, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Degree format (1 D, 2 DM, 3 DMS)"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(480, 10)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(80, 20)
        Me.TextBox1.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(260, 35)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Units feet (1 = feet)"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(480, 32)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(80, 20)
        Me.TextBox2.TabIndex = 13
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(260, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Search country"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(480, 54)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(250, 20)
        Me.TextBox3.TabIndex = 15
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(260, 79)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Calibration zone"
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(480, 76)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(250, 20)
        Me.TextBox4.TabIndex = 17
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(260, 101)
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "Transparent colour (red,green,blue)"
        '
        'TextBox5
        '
        Me.TextBox5.Location = New System.Drawing.Point(480, 98)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(80, 20)
        Me.TextBox5.TabIndex = 19
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(260, 123)
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "Dots per metre"
        '
        'TextBox6
        '
        Me.TextBox6.Location = New System.Drawing.Point(480, 120)
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(80, 20)
        Me.TextBox6.TabIndex = 21
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(260, 145)
        Me.Label7.Name = "Label7"
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "Default zoom"
        '
        'TextBox7
        '
        Me.TextBox7.Location = New System.Drawing.Point(480, 142)
        Me.TextBox7.Name = "TextBox7"
        Me.TextBox7.Size = New System.Drawing.Size(80, 20)
        Me.TextBox7.TabIndex = 23
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(260, 167)
        Me.Label8.Name = "Label8"
        Me.Label8.TabIndex = 24
        Me.Label8.Text = "Zoom adjust (%)"
        '
        'TextBox8
        '
        Me.TextBox8.Location = New System.Drawing.Point(480, 164)
        Me.TextBox8.Name = "TextBox8"
        Me.TextBox8.Size = New System.Drawing.Size(80, 20)
        Me.TextBox8.TabIndex = 25
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(260, 189)
        Me.Label9.Name = "Label9"
        Me.Label9.TabIndex = 26
        Me.Label9.Text = "Print resolution (dpi)"
        '
        'TextBox9
        '
        Me.TextBox9.Location = New System.Drawing.Point(480, 186)
        Me.TextBox9.Name = "TextBox9"
        Me.TextBox9.Size = New System.Drawing.Size(80, 20)
        Me.TextBox9.TabIndex = 27
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(260, 211)
        Me.Label10.Name = "Label10"
        Me.Label10.TabIndex = 28
        Me.Label10.Text = "PDF resolution (dpi)"
        '
        'TextBox10
        '
        Me.TextBox10.Location = New System.Drawing.Point(480, 208)
        Me.TextBox10.Name = "TextBox10"
        Me.TextBox10.Size = New System.Drawing.Size(80, 20)
        Me.TextBox10.TabIndex = 29
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(260, 233)
        Me.Label11.Name = "Label11"
        Me.Label11.TabIndex = 30
        Me.Label11.Text = "Darken maps on load by (0 = off)"
        '
        'TextBox11
        '
        Me.TextBox11.Location = New System.Drawing.Point(480, 230)
        Me.TextBox11.Name = "TextBox11"
        Me.TextBox11.Size = New System.Drawing.Size(80, 20)
        Me.TextBox11.TabIndex = 31
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(260, 255)
        Me.Label12.Name = "Label12"
        Me.Label12.TabIndex = 32
        Me.Label12.Text = "Temporary folder"
        '
        'TextBox12
        '
        Me.TextBox12.Location = New System.Drawing.Point(480, 252)
        Me.TextBox12.Name = "TextBox12"
        Me.TextBox12.Size = New System.Drawing.Size(250, 20)
        Me.TextBox12.TabIndex = 33
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(260, 277)
        Me.Label13.Name = "Label13"
        Me.Label13.TabIndex = 34
        Me.Label13.Text = "Save folder"
        '
        'TextBox13
        '
        Me.TextBox13.Location = New System.Drawing.Point(480, 274)
        Me.TextBox13.Name = "TextBox13"
        Me.TextBox13.Size = New System.Drawing.Size(250, 20)
        Me.TextBox13.TabIndex = 35
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.CheckBox9)
        Me.TabPage2.Controls.Add(Me.CheckBox10)
        Me.TabPage2.Controls.Add(Me.CheckBox11)
        Me.TabPage2.Controls.Add(Me.CheckBox12)
        Me.TabPage2.Controls.Add(Me.CheckBox13)
        Me.TabPage2.Controls.Add(Me.CheckBox14)
        Me.TabPage2.Controls.Add(Me.CheckBox15)
        Me.TabPage2.Controls.Add(Me.CheckBox16)
        Me.TabPage2.Controls.Add(Me.CheckBox17)
        Me.TabPage2.Controls.Add(Me.CheckBox18)
        Me.TabPage2.Controls.Add(Me.CheckBox19)
        Me.TabPage2.Controls.Add(Me.CheckBox20)
        Me.TabPage2.Controls.Add(Me.CheckBox21)
        Me.TabPage2.Controls.Add(Me.CheckBox22)
        Me.TabPage2.Controls.Add(Me.Label14)
        Me.TabPage2.Controls.Add(Me.TextBox14)
        Me.TabPage2.Controls.Add(Me.Label15)
        Me.TabPage2.Controls.Add(Me.TextBox15)
        Me.TabPage2.Controls.Add(Me.Label16)
        Me.TabPage2.Controls.Add(Me.TextBox16)
        Me.TabPage2.Controls.Add(Me.Label17)
        Me.TabPage2.Controls.Add(Me.TextBox17)
        Me.TabPage2.Controls.Add(Me.Label18)
        Me.TabPage2.Controls.Add(Me.TextBox18)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(752, 474)
        Me.TabPage2.TabIndex = 36
        Me.TabPage2.Text = "Load"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'CheckBox9
        '
        Me.CheckBox9.AutoSize = True
        Me.CheckBox9.Location = New System.Drawing.Point(10, 10)
        Me.CheckBox9.Name = "CheckBox9"
        Me.CheckBox9.TabIndex = 37
        Me.CheckBox9.Text = "Ignore MAP Image size warnings"
        Me.CheckBox9.UseVisualStyleBackColor = True
        '
        'CheckBox10
        '
        Me.CheckBox10.AutoSize = True
        Me.CheckBox10.Location = New System.Drawing.Point(10, 32)
        Me.CheckBox10.Name = "CheckBox10"
        Me.CheckBox10.TabIndex = 38
        Me.CheckBox10.Text = "VS read (very large TIF images)"
        Me.CheckBox10.UseVisualStyleBackColor = True
        '
        'CheckBox11
        '
        Me.CheckBox11.AutoSize = True
        Me.CheckBox11.Location = New System.Drawing.Point(10, 54)
        Me.CheckBox11.Name = "CheckBox11"
        Me.CheckBox11.TabIndex = 39
        Me.CheckBox11.Text = "Swap X/Y of IMG files"
        Me.CheckBox11.UseVisualStyleBackColor = True
        '
        'CheckBox12
        '
        Me.CheckBox12.AutoSize = True
        Me.CheckBox12.Location = New System.Drawing.Point(10, 76)
        Me.CheckBox12.Name = "CheckBox12"
        Me.CheckBox12.TabIndex = 40
        Me.CheckBox12.Text = "Rubber sheeting"
        Me.CheckBox12.UseVisualStyleBackColor = True
        '
        'CheckBox13
        '
        Me.CheckBox13.AutoSize = True
        Me.CheckBox13.Location = New System.Drawing.Point(10, 98)
        Me.CheckBox13.Name = "CheckBox13"
        Me.CheckBox13.TabIndex = 41
        Me.CheckBox13.Text = "Map transparent"
        Me.CheckBox13.UseVisualStyleBackColor = True
        '
        'CheckBox14
        '
        Me.CheckBox14.AutoSize = True
        Me.CheckBox14.Location = New System.Drawing.Point(10, 120)
        Me.CheckBox14.Name = "CheckBox14"
        Me.CheckBox14.TabIndex = 42
        Me.CheckBox14.Text = "ESRI transparent"
        Me.CheckBox14.UseVisualStyleBackColor = True
        '
        'CheckBox15
        '
        Me.CheckBox15.AutoSize = True
        Me.CheckBox15.Location = New System.Drawing.Point(10, 142)
        Me.CheckBox15.Name = "CheckBox15"
        Me.CheckBox15.TabIndex = 43
        Me.CheckBox15.Text = "Ignore the date line"
        Me.CheckBox15.UseVisualStyleBackColor = True
        '
        'CheckBox16
        '
        Me.CheckBox16.AutoSize = True
        Me.CheckBox16.Location = New System.Drawing.Point(10, 164)
        Me.CheckBox16.Name = "CheckBox16"
        Me.CheckBox16.TabIndex = 44
        Me.CheckBox16.Text = "Bilinear interpolation"
        Me.CheckBox16.UseVisualStyleBackColor = True
        '
        'CheckBox17
        '
        Me.CheckBox17.AutoSize = True
        Me.CheckBox17.Location = New System.Drawing.Point(10, 186)
        Me.CheckBox17.Name = "CheckBox17"
        Me.CheckBox17.TabIndex = 45
        Me.CheckBox17.Text = "Remove collar"
        Me.CheckBox17.UseVisualStyleBackColor = True
        '
        'CheckBox18
        '
        Me.CheckBox18.AutoSize = True
        Me.CheckBox18.Location = New System.Drawing.Point(10, 208)
        Me.CheckBox18.Name = "CheckBox18"
        Me.CheckBox18.TabIndex = 46
        Me.CheckBox18.Text = "Refit calibration after resize"
        Me.CheckBox18.UseVisualStyleBackColor = True
        '
        'CheckBox19
        '
        Me.CheckBox19.AutoSize = True
        Me.CheckBox19.Location = New System.Drawing.Point(10, 230)
        Me.CheckBox19.Name = "CheckBox19"
        Me.CheckBox19.TabIndex = 47
        Me.CheckBox19.Text = "Fill OSM"
        Me.CheckBox19.UseVisualStyleBackColor = True
        '
        'CheckBox20
        '
        Me.CheckBox20.AutoSize = True
        Me.CheckBox20.Location = New System.Drawing.Point(10, 252)
        Me.CheckBox20.Name = "CheckBox20"
        Me.CheckBox20.TabIndex = 48
        Me.CheckBox20.Text = "IMG to SQL"
        Me.CheckBox20.UseVisualStyleBackColor = True
        '
        'CheckBox21
        '
        Me.CheckBox21.AutoSize = True
        Me.CheckBox21.Location = New System.Drawing.Point(10, 274)
        Me.CheckBox21.Name = "CheckBox21"
        Me.CheckBox21.TabIndex = 49
        Me.CheckBox21.Text = "Google road map"
        Me.CheckBox21.UseVisualStyleBackColor = True
        '
        'CheckBox22
        '
        Me.CheckBox22.AutoSize = True
        Me.CheckBox22.Location = New System.Drawing.Point(10, 296)
        Me.CheckBox22.Name = "CheckBox22"
        Me.CheckBox22.TabIndex = 50
        Me.CheckBox22.Text = "Keep tile cache"
        Me.CheckBox22.UseVisualStyleBackColor = True
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(260, 10)
        Me.Label14.Name = "Label14"
        Me.Label14.TabIndex = 51
        Me.Label14.Text = "VS tile size"
        '
        'TextBox14
        '
        Me.TextBox14.Location = New System.Drawing.Point(260, 26)
        Me.TextBox14.Name = "TextBox14"
        Me.TextBox14.Size = New System.Drawing.Size(80, 20)
        Me.TextBox14.TabIndex = 52
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(260, 54)
        Me.Label15.Name = "Label15"
        Me.Label15.TabIndex = 53
        Me.Label15.Text = "Overlay"
        '
        'TextBox15
        '
        Me.TextBox15.Location = New System.Drawing.Point(260, 70)
        Me.TextBox15.Name = "TextBox15"
        Me.TextBox15.Size = New System.Drawing.Size(80, 20)
        Me.TextBox15.TabIndex = 54
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(260, 98)
        Me.Label16.Name = "Label16"
        Me.Label16.TabIndex = 55
        Me.Label16.Text = "Tile zoom"
        '
        'TextBox16
        '
        Me.TextBox16.Location = New System.Drawing.Point(260, 114)
        Me.TextBox16.Name = "TextBox16"
        Me.TextBox16.Size = New System.Drawing.Size(80, 20)
        Me.TextBox16.TabIndex = 56
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(260, 142)
        Me.Label17.Name = "Label17"
        Me.Label17.TabIndex = 57
        Me.Label17.Text = "Tile URL"
        '
        'TextBox17
        '
        Me.TextBox17.Location = New System.Drawing.Point(260, 158)
        Me.TextBox17.Name = "TextBox17"
        Me.TextBox17.Size = New System.Drawing.Size(420, 20)
        Me.TextBox17.TabIndex = 58
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(260, 186)
        Me.Label18.Name = "Label18"
        Me.Label18.TabIndex = 59
        Me.Label18.Text = "Tile margin"
        '
        'TextBox18
        '
        Me.TextBox18.Location = New System.Drawing.Point(260, 202)
        Me.TextBox18.Name = "TextBox18"
        Me.TextBox18.Size = New System.Drawing.Size(80, 20)
        Me.TextBox18.TabIndex = 60
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.CheckBox23)
        Me.TabPage3.Controls.Add(Me.CheckBox24)
        Me.TabPage3.Controls.Add(Me.CheckBox25)
        Me.TabPage3.Controls.Add(Me.CheckBox26)
        Me.TabPage3.Controls.Add(Me.CheckBox27)
        Me.TabPage3.Controls.Add(Me.CheckBox28)
        Me.TabPage3.Controls.Add(Me.CheckBox29)
        Me.TabPage3.Controls.Add(Me.CheckBox30)
        Me.TabPage3.Controls.Add(Me.CheckBox31)
        Me.TabPage3.Controls.Add(Me.CheckBox32)
        Me.TabPage3.Controls.Add(Me.CheckBox33)
        Me.TabPage3.Controls.Add(Me.CheckBox34)
        Me.TabPage3.Controls.Add(Me.CheckBox35)
        Me.TabPage3.Controls.Add(Me.CheckBox36)
        Me.TabPage3.Controls.Add(Me.CheckBox37)
        Me.TabPage3.Controls.Add(Me.CheckBox38)
        Me.TabPage3.Controls.Add(Me.CheckBox39)
        Me.TabPage3.Controls.Add(Me.CheckBox40)
        Me.TabPage3.Controls.Add(Me.CheckBox41)
        Me.TabPage3.Controls.Add(Me.CheckBox42)
        Me.TabPage3.Controls.Add(Me.CheckBox43)
        Me.TabPage3.Controls.Add(Me.CheckBox44)
        Me.TabPage3.Controls.Add(Me.CheckBox45)
        Me.TabPage3.Controls.Add(Me.CheckBox46)
        Me.TabPage3.Controls.Add(Me.CheckBox47)
        Me.TabPage3.Controls.Add(Me.CheckBox48)
        Me.TabPage3.Controls.Add(Me.CheckBox49)
        Me.TabPage3.Controls.Add(Me.CheckBox50)
        Me.TabPage3.Controls.Add(Me.CheckBox51)
        Me.TabPage3.Controls.Add(Me.CheckBox52)
        Me.TabPage3.Controls.Add(Me.CheckBox53)
        Me.TabPage3.Controls.Add(Me.CheckBox54)
        Me.TabPage3.Controls.Add(Me.CheckBox55)
        Me.TabPage3.Controls.Add(Me.CheckBox56)
        Me.TabPage3.Controls.Add(Me.CheckBox57)
        Me.TabPage3.Controls.Add(Me.Label19)
        Me.TabPage3.Controls.Add(Me.TextBox19)
        Me.TabPage3.Controls.Add(Me.Label20)
        Me.TabPage3.Controls.Add(Me.TextBox20)
        Me.TabPage3.Controls.Add(Me.Label21)
        Me.TabPage3.Controls.Add(Me.TextBox21)
        Me.TabPage3.Controls.Add(Me.Label22)
        Me.TabPage3.Controls.Add(Me.TextBox22)
        Me.TabPage3.Controls.Add(Me.Label23)
        Me.TabPage3.Controls.Add(Me.TextBox23)
        Me.TabPage3.Controls.Add(Me.Label24)
        Me.TabPage3.Controls.Add(Me.TextBox24)
        Me.TabPage3.Controls.Add(Me.Label25)
        Me.TabPage3.Controls.Add(Me.TextBox25)
        Me.TabPage3.Controls.Add(Me.Label26)
        Me.TabPage3.Controls.Add(Me.TextBox26)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(752, 474)
        Me.TabPage3.TabIndex = 61
        Me.TabPage3.Text = "Output files"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'CheckBox23
        '
        Me.CheckBox23.AutoSize = True
        Me.CheckBox23.Location = New System.Drawing.Point(10, 10)
        Me.CheckBox23.Name = "CheckBox23"
        Me.CheckBox23.TabIndex = 62
        Me.CheckBox23.Text = "Write TFW"
        Me.CheckBox23.UseVisualStyleBackColor = True
        '
        'CheckBox24
        '
        Me.CheckBox24.AutoSize = True
        Me.CheckBox24.Location = New System.Drawing.Point(10, 32)
        Me.CheckBox24.Name = "CheckBox24"
        Me.CheckBox24.TabIndex = 63
        Me.CheckBox24.Text = "Write CAL"
        Me.CheckBox24.UseVisualStyleBackColor = True
        '
        'CheckBox25
        '
        Me.CheckBox25.AutoSize = True
        Me.CheckBox25.Location = New System.Drawing.Point(10, 54)
        Me.CheckBox25.Name = "CheckBox25"
        Me.CheckBox25.TabIndex = 64
        Me.CheckBox25.Text = "Write JPR"
        Me.CheckBox25.UseVisualStyleBackColor = True
        '
        'CheckBox26
        '
        Me.CheckBox26.AutoSize = True
        Me.CheckBox26.Location = New System.Drawing.Point(10, 76)
        Me.CheckBox26.Name = "CheckBox26"
        Me.CheckBox26.TabIndex = 65
        Me.CheckBox26.Text = "Write GMI"
        Me.CheckBox26.UseVisualStyleBackColor = True
        '
        'CheckBox27
        '
        Me.CheckBox27.AutoSize = True
        Me.CheckBox27.Location = New System.Drawing.Point(10, 98)
        Me.CheckBox27.Name = "CheckBox27"
        Me.CheckBox27.TabIndex = 66
        Me.CheckBox27.Text = "Write TXT"
        Me.CheckBox27.UseVisualStyleBackColor = True
        '
        'CheckBox28
        '
        Me.CheckBox28.AutoSize = True
        Me.CheckBox28.Location = New System.Drawing.Point(10, 120)
        Me.CheckBox28.Name = "CheckBox28"
        Me.CheckBox28.TabIndex = 67
        Me.CheckBox28.Text = "Write MCD"
        Me.CheckBox28.UseVisualStyleBackColor = True
        '
        'CheckBox29
        '
        Me.CheckBox29.AutoSize = True
        Me.CheckBox29.Location = New System.Drawing.Point(10, 142)
        Me.CheckBox29.Name = "CheckBox29"
        Me.CheckBox29.TabIndex = 68
        Me.CheckBox29.Text = "Write CSV"
        Me.CheckBox29.UseVisualStyleBackColor = True
        '
        'CheckBox30
        '
        Me.CheckBox30.AutoSize = True
        Me.CheckBox30.Location = New System.Drawing.Point(10, 164)
        Me.CheckBox30.Name = "CheckBox30"
        Me.CheckBox30.TabIndex = 69
        Me.CheckBox30.Text = "Write IMP"
        Me.CheckBox30.UseVisualStyleBackColor = True
        '
        'CheckBox31
        '
        Me.CheckBox31.AutoSize = True
        Me.CheckBox31.Location = New System.Drawing.Point(10, 186)
        Me.CheckBox31.Name = "CheckBox31"
        Me.CheckBox31.TabIndex = 70
        Me.CheckBox31.Text = "Write KML"
        Me.CheckBox31.UseVisualStyleBackColor = True
        '
        'CheckBox32
        '
        Me.CheckBox32.AutoSize = True
        Me.CheckBox32.Location = New System.Drawing.Point(10, 208)
        Me.CheckBox32.Name = "CheckBox32"
        Me.CheckBox32.TabIndex = 71
        Me.CheckBox32.Text = "Write JGW"
        Me.CheckBox32.UseVisualStyleBackColor = True
        '
        'CheckBox33
        '
        Me.CheckBox33.AutoSize = True
        Me.CheckBox33.Location = New System.Drawing.Point(10, 230)
        Me.CheckBox33.Name = "CheckBox33"
        Me.CheckBox33.TabIndex = 72
        Me.CheckBox33.Text = "Write CLB"
        Me.CheckBox33.UseVisualStyleBackColor = True
        '
        'CheckBox34
        '
        Me.CheckBox34.AutoSize = True
        Me.CheckBox34.Location = New System.Drawing.Point(10, 252)
        Me.CheckBox34.Name = "CheckBox34"
        Me.CheckBox34.TabIndex = 73
        Me.CheckBox34.Text = "Write GEO"
        Me.CheckBox34.UseVisualStyleBackColor = True
        '
        'CheckBox35
        '
        Me.CheckBox35.AutoSize = True
        Me.CheckBox35.Location = New System.Drawing.Point(10, 274)
        Me.CheckBox35.Name = "CheckBox35"
        Me.CheckBox35.TabIndex = 74
        Me.CheckBox35.Text = "Write TAB"
        Me.CheckBox35.UseVisualStyleBackColor = True
        '
        'CheckBox36
        '
        Me.CheckBox36.AutoSize = True
        Me.CheckBox36.Location = New System.Drawing.Point(10, 296)
        Me.CheckBox36.Name = "CheckBox36"
        Me.CheckBox36.TabIndex = 75
        Me.CheckBox36.Text = "Save 8 bit"
        Me.CheckBox36.UseVisualStyleBackColor = True
        '
        'CheckBox37
        '
        Me.CheckBox37.AutoSize = True
        Me.CheckBox37.Location = New System.Drawing.Point(10, 318)
        Me.CheckBox37.Name = "CheckBox37"
        Me.CheckBox37.TabIndex = 76
        Me.CheckBox37.Text = "Thumbnail"
        Me.CheckBox37.UseVisualStyleBackColor = True
        '
        'CheckBox38
        '
        Me.CheckBox38.AutoSize = True
        Me.CheckBox38.Location = New System.Drawing.Point(10, 340)
        Me.CheckBox38.Name = "CheckBox38"
        Me.CheckBox38.TabIndex = 77
        Me.CheckBox38.Text = "Write JPEG"
        Me.CheckBox38.UseVisualStyleBackColor = True
        '
        'CheckBox39
        '
        Me.CheckBox39.AutoSize = True
        Me.CheckBox39.Location = New System.Drawing.Point(10, 362)
        Me.CheckBox39.Name = "CheckBox39"
        Me.CheckBox39.TabIndex = 78
        Me.CheckBox39.Text = "Sharpen"
        Me.CheckBox39.UseVisualStyleBackColor = True
        '
        'CheckBox40
        '
        Me.CheckBox40.AutoSize = True
        Me.CheckBox40.Location = New System.Drawing.Point(10, 384)
        Me.CheckBox40.Name = "CheckBox40"
        Me.CheckBox40.TabIndex = 79
        Me.CheckBox40.Text = "Dither"
        Me.CheckBox40.UseVisualStyleBackColor = True
        '
        'CheckBox41
        '
        Me.CheckBox41.AutoSize = True
        Me.CheckBox41.Location = New System.Drawing.Point(260, 10)
        Me.CheckBox41.Name = "CheckBox41"
        Me.CheckBox41.TabIndex = 80
        Me.CheckBox41.Text = "LZW compress TIF"
        Me.CheckBox41.UseVisualStyleBackColor = True
        '
        'CheckBox42
        '
        Me.CheckBox42.AutoSize = True
        Me.CheckBox42.Location = New System.Drawing.Point(260, 32)
        Me.CheckBox42.Name = "CheckBox42"
        Me.CheckBox42.TabIndex = 81
        Me.CheckBox42.Text = "KMZ transparency"
        Me.CheckBox42.UseVisualStyleBackColor = True
        '
        'CheckBox43
        '
        Me.CheckBox43.AutoSize = True
        Me.CheckBox43.Location = New System.Drawing.Point(260, 54)
        Me.CheckBox43.Name = "CheckBox43"
        Me.CheckBox43.TabIndex = 82
        Me.CheckBox43.Text = "Ask for KMZ location"
        Me.CheckBox43.UseVisualStyleBackColor = True
        '
        'CheckBox44
        '
        Me.CheckBox44.AutoSize = True
        Me.CheckBox44.Location = New System.Drawing.Point(260, 76)
        Me.CheckBox44.Name = "CheckBox44"
        Me.CheckBox44.TabIndex = 83
        Me.CheckBox44.Text = "Reproject KMZ"
        Me.CheckBox44.UseVisualStyleBackColor = True
        '
        'CheckBox45
        '
        Me.CheckBox45.AutoSize = True
        Me.CheckBox45.Location = New System.Drawing.Point(260, 98)
        Me.CheckBox45.Name = "CheckBox45"
        Me.CheckBox45.TabIndex = 84
        Me.CheckBox45.Text = "No underscore in KAP names"
        Me.CheckBox45.UseVisualStyleBackColor = True
        '
        'CheckBox46
        '
        Me.CheckBox46.AutoSize = True
        Me.CheckBox46.Location = New System.Drawing.Point(260, 120)
        Me.CheckBox46.Name = "CheckBox46"
        Me.CheckBox46.TabIndex = 85
        Me.CheckBox46.Text = "Upper case KAP names"
        Me.CheckBox46.UseVisualStyleBackColor = True
        '
        'CheckBox47
        '
        Me.CheckBox47.AutoSize = True
        Me.CheckBox47.Location = New System.Drawing.Point(260, 142)
        Me.CheckBox47.Name = "CheckBox47"
        Me.CheckBox47.TabIndex = 86
        Me.CheckBox47.Text = "KAP palette"
        Me.CheckBox47.UseVisualStyleBackColor = True
        '
        'CheckBox48
        '
        Me.CheckBox48.AutoSize = True
        Me.CheckBox48.Location = New System.Drawing.Point(260, 164)
        Me.CheckBox48.Name = "CheckBox48"
        Me.CheckBox48.TabIndex = 87
        Me.CheckBox48.Text = "Polynomial KAP"
        Me.CheckBox48.UseVisualStyleBackColor = True
        '
        'CheckBox49
        '
        Me.CheckBox49.AutoSize = True
        Me.CheckBox49.Location = New System.Drawing.Point(260, 186)
        Me.CheckBox49.Name = "CheckBox49"
        Me.CheckBox49.TabIndex = 88
        Me.CheckBox49.Text = "Crop KAP"
        Me.CheckBox49.UseVisualStyleBackColor = True
        '
        'CheckBox50
        '
        Me.CheckBox50.AutoSize = True
        Me.CheckBox50.Location = New System.Drawing.Point(260, 208)
        Me.CheckBox50.Name = "CheckBox50"
        Me.CheckBox50.TabIndex = 89
        Me.CheckBox50.Text = "Crop MAP"
        Me.CheckBox50.UseVisualStyleBackColor = True
        '
        'CheckBox51
        '
        Me.CheckBox51.AutoSize = True
        Me.CheckBox51.Location = New System.Drawing.Point(260, 230)
        Me.CheckBox51.Name = "CheckBox51"
        Me.CheckBox51.TabIndex = 90
        Me.CheckBox51.Text = "Crop MPL"
        Me.CheckBox51.UseVisualStyleBackColor = True
        '
        'CheckBox52
        '
        Me.CheckBox52.AutoSize = True
        Me.CheckBox52.Location = New System.Drawing.Point(260, 252)
        Me.CheckBox52.Name = "CheckBox52"
        Me.CheckBox52.TabIndex = 91
        Me.CheckBox52.Text = "Crop MPX"
        Me.CheckBox52.UseVisualStyleBackColor = True
        '
        'CheckBox53
        '
        Me.CheckBox53.AutoSize = True
        Me.CheckBox53.Location = New System.Drawing.Point(260, 274)
        Me.CheckBox53.Name = "CheckBox53"
        Me.CheckBox53.TabIndex = 92
        Me.CheckBox53.Text = "Crop MPC"
        Me.CheckBox53.UseVisualStyleBackColor = True
        '
        'CheckBox54
        '
        Me.CheckBox54.AutoSize = True
        Me.CheckBox54.Location = New System.Drawing.Point(260, 296)
        Me.CheckBox54.Name = "CheckBox54"
        Me.CheckBox54.TabIndex = 93
        Me.CheckBox54.Text = "No output crop"
        Me.CheckBox54.UseVisualStyleBackColor = True
        '
        'CheckBox55
        '
        Me.CheckBox55.AutoSize = True
        Me.CheckBox55.Location = New System.Drawing.Point(260, 318)
        Me.CheckBox55.Name = "CheckBox55"
        Me.CheckBox55.TabIndex = 94
        Me.CheckBox55.Text = "Transparent margin (mobile atlas)"
        Me.CheckBox55.UseVisualStyleBackColor = True
        '
        'CheckBox56
        '
        Me.CheckBox56.AutoSize = True
        Me.CheckBox56.Location = New System.Drawing.Point(260, 340)
        Me.CheckBox56.Name = "CheckBox56"
        Me.CheckBox56.TabIndex = 95
        Me.CheckBox56.Text = "Tile for OSM"
        Me.CheckBox56.UseVisualStyleBackColor = True
        '
        'CheckBox57
        '
        Me.CheckBox57.AutoSize = True
        Me.CheckBox57.Location = New System.Drawing.Point(260, 362)
        Me.CheckBox57.Name = "CheckBox57"
        Me.CheckBox57.TabIndex = 96
        Me.CheckBox57.Text = "RMP as PNG"
        Me.CheckBox57.UseVisualStyleBackColor = True
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(510, 10)
        Me.Label19.Name = "Label19"
        Me.Label19.TabIndex = 97
        Me.Label19.Text = "Image KML"
        '
        'TextBox19
        '
        Me.TextBox19.Location = New System.Drawing.Point(510, 26)
        Me.TextBox19.Name = "TextBox19"
        Me.TextBox19.Size = New System.Drawing.Size(80, 20)
        Me.TextBox19.TabIndex = 98
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(510, 54)
        Me.Label20.Name = "Label20"
        Me.Label20.TabIndex = 99
        Me.Label20.Text = "KAP colours"
        '
        'TextBox20
        '
        Me.TextBox20.Location = New System.Drawing.Point(510, 70)
        Me.TextBox20.Name = "TextBox20"
        Me.TextBox20.Size = New System.Drawing.Size(80, 20)
        Me.TextBox20.TabIndex = 100
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(510, 98)
        Me.Label21.Name = "Label21"
        Me.Label21.TabIndex = 101
        Me.Label21.Text = "Mobile atlas format (1-18)"
        '
        'TextBox21
        '
        Me.TextBox21.Location = New System.Drawing.Point(510, 114)
        Me.TextBox21.Name = "TextBox21"
        Me.TextBox21.Size = New System.Drawing.Size(80, 20)
        Me.TextBox21.TabIndex = 102
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(510, 142)
        Me.Label22.Name = "Label22"
        Me.Label22.TabIndex = 103
        Me.Label22.Text = "TFZ"
        '
        'TextBox22
        '
        Me.TextBox22.Location = New System.Drawing.Point(510, 158)
        Me.TextBox22.Name = "TextBox22"
        Me.TextBox22.Size = New System.Drawing.Size(80, 20)
        Me.TextBox22.TabIndex = 104
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(510, 186)
        Me.Label23.Name = "Label23"
        Me.Label23.TabIndex = 105
        Me.Label23.Text = "TFX"
        '
        'TextBox23
        '
        Me.TextBox23.Location = New System.Drawing.Point(510, 202)
        Me.TextBox23.Name = "TextBox23"
        Me.TextBox23.Size = New System.Drawing.Size(80, 20)
        Me.TextBox23.TabIndex = 106
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(510, 230)
        Me.Label24.Name = "Label24"
        Me.Label24.TabIndex = 107
        Me.Label24.Text = "Default extension"
        '
        'TextBox24
        '
        Me.TextBox24.Location = New System.Drawing.Point(510, 246)
        Me.TextBox24.Name = "TextBox24"
        Me.TextBox24.Size = New System.Drawing.Size(220, 20)
        Me.TextBox24.TabIndex = 108
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(510, 274)
        Me.Label25.Name = "Label25"
        Me.Label25.TabIndex = 109
        Me.Label25.Text = "RMP provider"
        '
        'TextBox25
        '
        Me.TextBox25.Location = New System.Drawing.Point(510, 290)
        Me.TextBox25.Name = "TextBox25"
        Me.TextBox25.Size = New System.Drawing.Size(220, 20)
        Me.TextBox25.TabIndex = 110
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(510, 318)
        Me.Label26.Name = "Label26"
        Me.Label26.TabIndex = 111
        Me.Label26.Text = "RMP group"
        '
        'TextBox26
        '
        Me.TextBox26.Location = New System.Drawing.Point(510, 334)
        Me.TextBox26.Name = "TextBox26"
        Me.TextBox26.Size = New System.Drawing.Size(220, 20)
        Me.TextBox26.TabIndex = 112
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.CheckBox58)
        Me.TabPage4.Controls.Add(Me.CheckBox59)
        Me.TabPage4.Controls.Add(Me.CheckBox60)
        Me.TabPage4.Controls.Add(Me.CheckBox61)
        Me.TabPage4.Controls.Add(Me.CheckBox62)
        Me.TabPage4.Controls.Add(Me.CheckBox63)
        Me.TabPage4.Controls.Add(Me.CheckBox64)
        Me.TabPage4.Controls.Add(Me.Label27)
        Me.TabPage4.Controls.Add(Me.TextBox27)
        Me.TabPage4.Controls.Add(Me.Label28)
        Me.TabPage4.Controls.Add(Me.TextBox28)
        Me.TabPage4.Controls.Add(Me.Label29)
        Me.TabPage4.Controls.Add(Me.TextBox29)
        Me.TabPage4.Controls.Add(Me.Label30)
        Me.TabPage4.Controls.Add(Me.TextBox30)
        Me.TabPage4.Controls.Add(Me.Label31)
        Me.TabPage4.Controls.Add(Me.TextBox31)
        Me.TabPage4.Controls.Add(Me.Label32)
        Me.TabPage4.Controls.Add(Me.TextBox32)
        Me.TabPage4.Controls.Add(Me.Label33)
        Me.TabPage4.Controls.Add(Me.TextBox33)
        Me.TabPage4.Controls.Add(Me.Label34)
        Me.TabPage4.Controls.Add(Me.TextBox34)
        Me.TabPage4.Controls.Add(Me.Label35)
        Me.TabPage4.Controls.Add(Me.TextBox35)
        Me.TabPage4.Controls.Add(Me.Label36)
        Me.TabPage4.Controls.Add(Me.TextBox36)
        Me.TabPage4.Controls.Add(Me.Label37)
        Me.TabPage4.Controls.Add(Me.TextBox37)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(752, 474)
        Me.TabPage4.TabIndex = 113
        Me.TabPage4.Text = "Garmin"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'CheckBox58
        '
        Me.CheckBox58.AutoSize = True
        Me.CheckBox58.Location = New System.Drawing.Point(10, 10)
        Me.CheckBox58.Name = "CheckBox58"
        Me.CheckBox58.TabIndex = 114
        Me.CheckBox58.Text = "Advanced Garmin Tile Control"
        Me.CheckBox58.UseVisualStyleBackColor = True
        '
        'CheckBox59
        '
        Me.CheckBox59.AutoSize = True
        Me.CheckBox59.Location = New System.Drawing.Point(10, 32)
        Me.CheckBox59.Name = "CheckBox59"
        Me.CheckBox59.TabIndex = 115
        Me.CheckBox59.Text = "Shorter Garmin tile names"
        Me.CheckBox59.UseVisualStyleBackColor = True
        '
        'CheckBox60
        '
        Me.CheckBox60.AutoSize = True
        Me.CheckBox60.Location = New System.Drawing.Point(10, 54)
        Me.CheckBox60.Name = "CheckBox60"
        Me.CheckBox60.TabIndex = 116
        Me.CheckBox60.Text = "Garmin name check"
        Me.CheckBox60.UseVisualStyleBackColor = True
        '
        'CheckBox61
        '
        Me.CheckBox61.AutoSize = True
        Me.CheckBox61.Location = New System.Drawing.Point(10, 76)
        Me.CheckBox61.Name = "CheckBox61"
        Me.CheckBox61.TabIndex = 117
        Me.CheckBox61.Text = "Ask JNX properties"
        Me.CheckBox61.UseVisualStyleBackColor = True
        '
        'CheckBox62
        '
        Me.CheckBox62.AutoSize = True
        Me.CheckBox62.Location = New System.Drawing.Point(10, 98)
        Me.CheckBox62.Name = "CheckBox62"
        Me.CheckBox62.TabIndex = 118
        Me.CheckBox62.Text = "Ask JNX scale"
        Me.CheckBox62.UseVisualStyleBackColor = True
        '
        'CheckBox63
        '
        Me.CheckBox63.AutoSize = True
        Me.CheckBox63.Location = New System.Drawing.Point(10, 120)
        Me.CheckBox63.Name = "CheckBox63"
        Me.CheckBox63.TabIndex = 119
        Me.CheckBox63.Text = "JNX thumbnail"
        Me.CheckBox63.UseVisualStyleBackColor = True
        '
        'CheckBox64
        '
        Me.CheckBox64.AutoSize = True
        Me.CheckBox64.Location = New System.Drawing.Point(10, 142)
        Me.CheckBox64.Name = "CheckBox64"
        Me.CheckBox64.TabIndex = 120
        Me.CheckBox64.Text = "JNX output choice"
        Me.CheckBox64.UseVisualStyleBackColor = True
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(260, 13)
        Me.Label27.Name = "Label27"
        Me.Label27.TabIndex = 121
        Me.Label27.Text = "Tile width"
        '
        'TextBox27
        '
        Me.TextBox27.Location = New System.Drawing.Point(480, 10)
        Me.TextBox27.Name = "TextBox27"
        Me.TextBox27.Size = New System.Drawing.Size(80, 20)
        Me.TextBox27.TabIndex = 122
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(260, 35)
        Me.Label28.Name = "Label28"
        Me.Label28.TabIndex = 123
        Me.Label28.Text = "Tile height"
        '
        'TextBox28
        '
        Me.TextBox28.Location = New System.Drawing.Point(480, 32)
        Me.TextBox28.Name = "TextBox28"
        Me.TextBox28.Size = New System.Drawing.Size(80, 20)
        Me.TextBox28.TabIndex = 124
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(260, 57)
        Me.Label29.Name = "Label29"
        Me.Label29.TabIndex = 125
        Me.Label29.Text = "Draw order"
        '
        'TextBox29
        '
        Me.TextBox29.Location = New System.Drawing.Point(480, 54)
        Me.TextBox29.Name = "TextBox29"
        Me.TextBox29.Size = New System.Drawing.Size(80, 20)
        Me.TextBox29.TabIndex = 126
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(260, 79)
        Me.Label30.Name = "Label30"
        Me.Label30.TabIndex = 127
        Me.Label30.Text = "JPEG quality"
        '
        'TextBox30
        '
        Me.TextBox30.Location = New System.Drawing.Point(480, 76)
        Me.TextBox30.Name = "TextBox30"
        Me.TextBox30.Size = New System.Drawing.Size(80, 20)
        Me.TextBox30.TabIndex = 128
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(260, 101)
        Me.Label31.Name = "Label31"
        Me.Label31.TabIndex = 129
        Me.Label31.Text = "JPEG subsample"
        '
        'TextBox31
        '
        Me.TextBox31.Location = New System.Drawing.Point(480, 98)
        Me.TextBox31.Name = "TextBox31"
        Me.TextBox31.Size = New System.Drawing.Size(80, 20)
        Me.TextBox31.TabIndex = 130
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(260, 123)
        Me.Label32.Name = "Label32"
        Me.Label32.TabIndex = 131
        Me.Label32.Text = "JNX scale"
        '
        'TextBox32
        '
        Me.TextBox32.Location = New System.Drawing.Point(480, 120)
        Me.TextBox32.Name = "TextBox32"
        Me.TextBox32.Size = New System.Drawing.Size(80, 20)
        Me.TextBox32.TabIndex = 132
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(260, 145)
        Me.Label33.Name = "Label33"
        Me.Label33.TabIndex = 133
        Me.Label33.Text = "JNX level"
        '
        'TextBox33
        '
        Me.TextBox33.Location = New System.Drawing.Point(480, 142)
        Me.TextBox33.Name = "TextBox33"
        Me.TextBox33.Size = New System.Drawing.Size(80, 20)
        Me.TextBox33.TabIndex = 134
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(260, 167)
        Me.Label34.Name = "Label34"
        Me.Label34.TabIndex = 135
        Me.Label34.Text = "JNX product ID"
        '
        'TextBox34
        '
        Me.TextBox34.Location = New System.Drawing.Point(480, 164)
        Me.TextBox34.Name = "TextBox34"
        Me.TextBox34.Size = New System.Drawing.Size(80, 20)
        Me.TextBox34.TabIndex = 136
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(260, 189)
        Me.Label35.Name = "Label35"
        Me.Label35.TabIndex = 137
        Me.Label35.Text = "JNX copyright"
        '
        'TextBox35
        '
        Me.TextBox35.Location = New System.Drawing.Point(480, 186)
        Me.TextBox35.Name = "TextBox35"
        Me.TextBox35.Size = New System.Drawing.Size(250, 20)
        Me.TextBox35.TabIndex = 138
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(260, 211)
        Me.Label36.Name = "Label36"
        Me.Label36.TabIndex = 139
        Me.Label36.Text = "JNX group title"
        '
        'TextBox36
        '
        Me.TextBox36.Location = New System.Drawing.Point(480, 208)
        Me.TextBox36.Name = "TextBox36"
        Me.TextBox36.Size = New System.Drawing.Size(250, 20)
        Me.TextBox36.TabIndex = 140
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(260, 233)
        Me.Label37.Name = "Label37"
        Me.Label37.TabIndex = 141
        Me.Label37.Text = "JNX map name ({fname} = file name)"
        '
        'TextBox37
        '
        Me.TextBox37.Location = New System.Drawing.Point(480, 230)
        Me.TextBox37.Name = "TextBox37"
        Me.TextBox37.Size = New System.Drawing.Size(250, 20)
        Me.TextBox37.TabIndex = 142
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.CheckBox65)
        Me.TabPage5.Controls.Add(Me.CheckBox66)
        Me.TabPage5.Controls.Add(Me.CheckBox67)
        Me.TabPage5.Controls.Add(Me.CheckBox68)
        Me.TabPage5.Controls.Add(Me.CheckBox69)
        Me.TabPage5.Controls.Add(Me.CheckBox70)
        Me.TabPage5.Controls.Add(Me.CheckBox71)
        Me.TabPage5.Controls.Add(Me.Label38)
        Me.TabPage5.Controls.Add(Me.TextBox38)
        Me.TabPage5.Controls.Add(Me.Label39)
        Me.TabPage5.Controls.Add(Me.TextBox39)
        Me.TabPage5.Controls.Add(Me.Label40)
        Me.TabPage5.Controls.Add(Me.TextBox40)
        Me.TabPage5.Controls.Add(Me.Label41)
        Me.TabPage5.Controls.Add(Me.TextBox41)
        Me.TabPage5.Controls.Add(Me.Label42)
        Me.TabPage5.Controls.Add(Me.TextBox42)
        Me.TabPage5.Controls.Add(Me.Label43)
        Me.TabPage5.Controls.Add(Me.TextBox43)
        Me.TabPage5.Controls.Add(Me.Label44)
        Me.TabPage5.Controls.Add(Me.TextBox44)
        Me.TabPage5.Controls.Add(Me.Label45)
        Me.TabPage5.Controls.Add(Me.TextBox45)
        Me.TabPage5.Controls.Add(Me.Label46)
        Me.TabPage5.Controls.Add(Me.TextBox46)
        Me.TabPage5.Controls.Add(Me.Label47)
        Me.TabPage5.Controls.Add(Me.TextBox47)
        Me.TabPage5.Controls.Add(Me.Label48)
        Me.TabPage5.Controls.Add(Me.TextBox48)
        Me.TabPage5.Controls.Add(Me.Label49)
        Me.TabPage5.Controls.Add(Me.TextBox49)
        Me.TabPage5.Controls.Add(Me.Label50)
        Me.TabPage5.Controls.Add(Me.TextBox50)
        Me.TabPage5.Controls.Add(Me.Label51)
        Me.TabPage5.Controls.Add(Me.TextBox51)
        Me.TabPage5.Controls.Add(Me.Label52)
        Me.TabPage5.Controls.Add(Me.TextBox52)
        Me.TabPage5.Controls.Add(Me.Label53)
        Me.TabPage5.Controls.Add(Me.TextBox53)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(752, 474)
        Me.TabPage5.TabIndex = 143
        Me.TabPage5.Text = "Other"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'CheckBox65
        '
        Me.CheckBox65.AutoSize = True
        Me.CheckBox65.Location = New System.Drawing.Point(10, 10)
        Me.CheckBox65.Name = "CheckBox65"
        Me.CheckBox65.TabIndex = 144
        Me.CheckBox65.Text = "DPI override"
        Me.CheckBox65.UseVisualStyleBackColor = True
        '
        'CheckBox66
        '
        Me.CheckBox66.AutoSize = True
        Me.CheckBox66.Location = New System.Drawing.Point(10, 32)
        Me.CheckBox66.Name = "CheckBox66"
        Me.CheckBox66.TabIndex = 145
        Me.CheckBox66.Text = "DPIX"
        Me.CheckBox66.UseVisualStyleBackColor = True
        '
        'CheckBox67
        '
        Me.CheckBox67.AutoSize = True
        Me.CheckBox67.Location = New System.Drawing.Point(10, 54)
        Me.CheckBox67.Name = "CheckBox67"
        Me.CheckBox67.TabIndex = 146
        Me.CheckBox67.Text = "Sub menu rescale"
        Me.CheckBox67.UseVisualStyleBackColor = True
        '
        'CheckBox68
        '
        Me.CheckBox68.AutoSize = True
        Me.CheckBox68.Location = New System.Drawing.Point(10, 76)
        Me.CheckBox68.Name = "CheckBox68"
        Me.CheckBox68.TabIndex = 147
        Me.CheckBox68.Text = "Day/dusk/night"
        Me.CheckBox68.UseVisualStyleBackColor = True
        '
        'CheckBox69
        '
        Me.CheckBox69.AutoSize = True
        Me.CheckBox69.Location = New System.Drawing.Point(10, 98)
        Me.CheckBox69.Name = "CheckBox69"
        Me.CheckBox69.TabIndex = 148
        Me.CheckBox69.Text = "SRTM IMG"
        Me.CheckBox69.UseVisualStyleBackColor = True
        '
        'CheckBox70
        '
        Me.CheckBox70.AutoSize = True
        Me.CheckBox70.Location = New System.Drawing.Point(10, 120)
        Me.CheckBox70.Name = "CheckBox70"
        Me.CheckBox70.TabIndex = 149
        Me.CheckBox70.Text = "Zoff"
        Me.CheckBox70.UseVisualStyleBackColor = True
        '
        'CheckBox71
        '
        Me.CheckBox71.AutoSize = True
        Me.CheckBox71.Location = New System.Drawing.Point(10, 142)
        Me.CheckBox71.Name = "CheckBox71"
        Me.CheckBox71.TabIndex = 150
        Me.CheckBox71.Text = "Oversize"
        Me.CheckBox71.UseVisualStyleBackColor = True
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(260, 13)
        Me.Label38.Name = "Label38"
        Me.Label38.TabIndex = 151
        Me.Label38.Text = "7-zip"
        '
        'TextBox38
        '
        Me.TextBox38.Location = New System.Drawing.Point(480, 10)
        Me.TextBox38.Name = "TextBox38"
        Me.TextBox38.Size = New System.Drawing.Size(250, 20)
        Me.TextBox38.TabIndex = 152
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(260, 35)
        Me.Label39.Name = "Label39"
        Me.Label39.TabIndex = 153
        Me.Label39.Text = "FWTools"
        '
        'TextBox39
        '
        Me.TextBox39.Location = New System.Drawing.Point(480, 32)
        Me.TextBox39.Name = "TextBox39"
        Me.TextBox39.Size = New System.Drawing.Size(250, 20)
        Me.TextBox39.TabIndex = 154
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(260, 57)
        Me.Label40.Name = "Label40"
        Me.Label40.TabIndex = 155
        Me.Label40.Text = "GDAL"
        '
        'TextBox40
        '
        Me.TextBox40.Location = New System.Drawing.Point(480, 54)
        Me.TextBox40.Name = "TextBox40"
        Me.TextBox40.Size = New System.Drawing.Size(250, 20)
        Me.TextBox40.TabIndex = 156
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(260, 79)
        Me.Label41.Name = "Label41"
        Me.Label41.TabIndex = 157
        Me.Label41.Text = "PWMapConvert"
        '
        'TextBox41
        '
        Me.TextBox41.Location = New System.Drawing.Point(480, 76)
        Me.TextBox41.Name = "TextBox41"
        Me.TextBox41.Size = New System.Drawing.Size(250, 20)
        Me.TextBox41.TabIndex = 158
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.Location = New System.Drawing.Point(260, 101)
        Me.Label42.Name = "Label42"
        Me.Label42.TabIndex = 159
        Me.Label42.Text = "ExifTool"
        '
        'TextBox42
        '
        Me.TextBox42.Location = New System.Drawing.Point(480, 98)
        Me.TextBox42.Name = "TextBox42"
        Me.TextBox42.Size = New System.Drawing.Size(250, 20)
        Me.TextBox42.TabIndex = 160
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Location = New System.Drawing.Point(260, 123)
        Me.Label43.Name = "Label43"
        Me.Label43.TabIndex = 161
        Me.Label43.Text = "7Ways convertor"
        '
        'TextBox43
        '
        Me.TextBox43.Location = New System.Drawing.Point(480, 120)
        Me.TextBox43.Name = "TextBox43"
        Me.TextBox43.Size = New System.Drawing.Size(250, 20)
        Me.TextBox43.TabIndex = 162
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Location = New System.Drawing.Point(260, 145)
        Me.Label44.Name = "Label44"
        Me.Label44.TabIndex = 163
        Me.Label44.Text = "SRTM2OSM"
        '
        'TextBox44
        '
        Me.TextBox44.Location = New System.Drawing.Point(480, 142)
        Me.TextBox44.Name = "TextBox44"
        Me.TextBox44.Size = New System.Drawing.Size(250, 20)
        Me.TextBox44.TabIndex = 164
        '
        'Label45
        '
        Me.Label45.AutoSize = True
        Me.Label45.Location = New System.Drawing.Point(260, 167)
        Me.Label45.Name = "Label45"
        Me.Label45.TabIndex = 165
        Me.Label45.Text = "POI image"
        '
        'TextBox45
        '
        Me.TextBox45.Location = New System.Drawing.Point(480, 164)
        Me.TextBox45.Name = "TextBox45"
        Me.TextBox45.Size = New System.Drawing.Size(250, 20)
        Me.TextBox45.TabIndex = 166
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(260, 189)
        Me.Label46.Name = "Label46"
        Me.Label46.TabIndex = 167
        Me.Label46.Text = "Time2Place database"
        '
        'TextBox46
        '
        Me.TextBox46.Location = New System.Drawing.Point(480, 186)
        Me.TextBox46.Name = "TextBox46"
        Me.TextBox46.Size = New System.Drawing.Size(250, 20)
        Me.TextBox46.TabIndex = 168
        '
        'Label47
        '
        Me.Label47.AutoSize = True
        Me.Label47.Location = New System.Drawing.Point(260, 211)
        Me.Label47.Name = "Label47"
        Me.Label47.TabIndex = 169
        Me.Label47.Text = "Map provider"
        '
        'TextBox47
        '
        Me.TextBox47.Location = New System.Drawing.Point(480, 208)
        Me.TextBox47.Name = "TextBox47"
        Me.TextBox47.Size = New System.Drawing.Size(250, 20)
        Me.TextBox47.TabIndex = 170
        '
        'Label48
        '
        Me.Label48.AutoSize = True
        Me.Label48.Location = New System.Drawing.Point(260, 233)
        Me.Label48.Name = "Label48"
        Me.Label48.TabIndex = 171
        Me.Label48.Text = "PDF layers off"
        '
        'TextBox48
        '
        Me.TextBox48.Location = New System.Drawing.Point(480, 230)
        Me.TextBox48.Name = "TextBox48"
        Me.TextBox48.Size = New System.Drawing.Size(250, 20)
        Me.TextBox48.TabIndex = 172
        '
        'Label49
        '
        Me.Label49.AutoSize = True
        Me.Label49.Location = New System.Drawing.Point(260, 255)
        Me.Label49.Name = "Label49"
        Me.Label49.TabIndex = 173
        Me.Label49.Text = "iDrive folder"
        '
        'TextBox49
        '
        Me.TextBox49.Location = New System.Drawing.Point(480, 252)
        Me.TextBox49.Name = "TextBox49"
        Me.TextBox49.Size = New System.Drawing.Size(250, 20)
        Me.TextBox49.TabIndex = 174
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Location = New System.Drawing.Point(260, 277)
        Me.Label50.Name = "Label50"
        Me.Label50.TabIndex = 175
        Me.Label50.Text = "KML scale"
        '
        'TextBox50
        '
        Me.TextBox50.Location = New System.Drawing.Point(480, 274)
        Me.TextBox50.Name = "TextBox50"
        Me.TextBox50.Size = New System.Drawing.Size(80, 20)
        Me.TextBox50.TabIndex = 176
        '
        'Label51
        '
        Me.Label51.AutoSize = True
        Me.Label51.Location = New System.Drawing.Point(260, 299)
        Me.Label51.Name = "Label51"
        Me.Label51.TabIndex = 177
        Me.Label51.Text = "Shift X"
        '
        'TextBox51
        '
        Me.TextBox51.Location = New System.Drawing.Point(480, 296)
        Me.TextBox51.Name = "TextBox51"
        Me.TextBox51.Size = New System.Drawing.Size(80, 20)
        Me.TextBox51.TabIndex = 178
        '
        'Label52
        '
        Me.Label52.AutoSize = True
        Me.Label52.Location = New System.Drawing.Point(260, 321)
        Me.Label52.Name = "Label52"
        Me.Label52.TabIndex = 179
        Me.Label52.Text = "Shift Y"
        '
        'TextBox52
        '
        Me.TextBox52.Location = New System.Drawing.Point(480, 318)
        Me.TextBox52.Name = "TextBox52"
        Me.TextBox52.Size = New System.Drawing.Size(80, 20)
        Me.TextBox52.TabIndex = 180
        '
        'Label53
        '
        Me.Label53.AutoSize = True
        Me.Label53.Location = New System.Drawing.Point(260, 343)
        Me.Label53.Name = "Label53"
        Me.Label53.TabIndex = 181
        Me.Label53.Text = "BW percent"
        '
        'TextBox53
        '
        Me.TextBox53.Location = New System.Drawing.Point(480, 340)
        Me.TextBox53.Name = "TextBox53"
        Me.TextBox53.Size = New System.Drawing.Size(80, 20)
        Me.TextBox53.TabIndex = 182
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(697, 525)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 183
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(12, 525)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 184
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Form26
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 560)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "Form26"
        Me.Text = "Preferences and Settings"
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox4 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox5 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox6 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox7 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox8 As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TextBox12 As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TextBox13 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox9 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox10 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox11 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox12 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox13 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox14 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox15 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox16 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox17 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox18 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox19 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox20 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox21 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox22 As System.Windows.Forms.CheckBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents TextBox14 As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents TextBox15 As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents TextBox16 As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents TextBox17 As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents TextBox18 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox23 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox24 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox25 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox26 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox27 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox28 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox29 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox30 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox31 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox32 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox33 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox34 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox35 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox36 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox37 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox38 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox39 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox40 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox41 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox42 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox43 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox44 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox45 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox46 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox47 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox48 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox49 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox50 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox51 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox52 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox53 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox54 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox55 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox56 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox57 As System.Windows.Forms.CheckBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents TextBox19 As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents TextBox20 As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents TextBox21 As System.Windows.Forms.TextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents TextBox22 As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents TextBox23 As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents TextBox24 As System.Windows.Forms.TextBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents TextBox25 As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents TextBox26 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox58 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox59 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox60 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox61 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox62 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox63 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox64 As System.Windows.Forms.CheckBox
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents TextBox27 As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents TextBox28 As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents TextBox29 As System.Windows.Forms.TextBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents TextBox30 As System.Windows.Forms.TextBox
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents TextBox31 As System.Windows.Forms.TextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents TextBox32 As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents TextBox33 As System.Windows.Forms.TextBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents TextBox34 As System.Windows.Forms.TextBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents TextBox35 As System.Windows.Forms.TextBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents TextBox36 As System.Windows.Forms.TextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents TextBox37 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox65 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox66 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox67 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox68 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox69 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox70 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox71 As System.Windows.Forms.CheckBox
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents TextBox38 As System.Windows.Forms.TextBox
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents TextBox39 As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents TextBox40 As System.Windows.Forms.TextBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents TextBox41 As System.Windows.Forms.TextBox
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents TextBox42 As System.Windows.Forms.TextBox
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents TextBox43 As System.Windows.Forms.TextBox
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents TextBox44 As System.Windows.Forms.TextBox
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents TextBox45 As System.Windows.Forms.TextBox
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents TextBox46 As System.Windows.Forms.TextBox
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents TextBox47 As System.Windows.Forms.TextBox
    Friend WithEvents Label48 As System.Windows.Forms.Label
    Friend WithEvents TextBox48 As System.Windows.Forms.TextBox
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents TextBox49 As System.Windows.Forms.TextBox
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents TextBox50 As System.Windows.Forms.TextBox
    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents TextBox51 As System.Windows.Forms.TextBox
    Friend WithEvents Label52 As System.Windows.Forms.Label
    Friend WithEvents TextBox52 As System.Windows.Forms.TextBox
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents TextBox53 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
End Class

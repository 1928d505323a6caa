<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form3
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBox_m = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBox_a = New System.Windows.Forms.TextBox()
        Me.TextBox_z = New System.Windows.Forms.TextBox()
        Me.TextBox_pitch = New System.Windows.Forms.TextBox()
        Me.TextBox_Base = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.CheckBox_extrude = New System.Windows.Forms.CheckBox()
        Me.TextBox_extrude = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(17, 20)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(290, 210)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(338, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(75, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "モジュール (ｍ)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(348, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "圧力角 (α)"
        '
        'ComboBox_m
        '
        Me.ComboBox_m.DropDownWidth = 75
        Me.ComboBox_m.FormattingEnabled = True
        Me.ComboBox_m.Location = New System.Drawing.Point(418, 28)
        Me.ComboBox_m.Name = "ComboBox_m"
        Me.ComboBox_m.Size = New System.Drawing.Size(75, 20)
        Me.ComboBox_m.TabIndex = 3
        Me.ComboBox_m.Text = "1"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(366, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(46, 12)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "歯数 (z)"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(328, 123)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(84, 12)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "ピッチ円直径 (d)"
        '
        'TextBox_a
        '
        Me.TextBox_a.Location = New System.Drawing.Point(418, 61)
        Me.TextBox_a.Name = "TextBox_a"
        Me.TextBox_a.Size = New System.Drawing.Size(75, 19)
        Me.TextBox_a.TabIndex = 7
        '
        'TextBox_z
        '
        Me.TextBox_z.Location = New System.Drawing.Point(418, 91)
        Me.TextBox_z.Name = "TextBox_z"
        Me.TextBox_z.Size = New System.Drawing.Size(75, 19)
        Me.TextBox_z.TabIndex = 8
        '
        'TextBox_pitch
        '
        Me.TextBox_pitch.Location = New System.Drawing.Point(418, 120)
        Me.TextBox_pitch.Name = "TextBox_pitch"
        Me.TextBox_pitch.Size = New System.Drawing.Size(75, 19)
        Me.TextBox_pitch.TabIndex = 9
        '
        'TextBox_Base
        '
        Me.TextBox_Base.Enabled = False
        Me.TextBox_Base.Location = New System.Drawing.Point(418, 153)
        Me.TextBox_Base.Name = "TextBox_Base"
        Me.TextBox_Base.Size = New System.Drawing.Size(75, 19)
        Me.TextBox_Base.TabIndex = 10
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(366, 247)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 30)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "実行"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(447, 247)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 30)
        Me.Button2.TabIndex = 12
        Me.Button2.Text = "閉じる"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(499, 64)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(23, 12)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "deg"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(499, 123)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(23, 12)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "mm"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(324, 156)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(89, 12)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "基礎円直径 (db)"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(498, 158)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(23, 12)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "mm"
        '
        'CheckBox_extrude
        '
        Me.CheckBox_extrude.AutoSize = True
        Me.CheckBox_extrude.Location = New System.Drawing.Point(340, 205)
        Me.CheckBox_extrude.Name = "CheckBox_extrude"
        Me.CheckBox_extrude.Size = New System.Drawing.Size(66, 16)
        Me.CheckBox_extrude.TabIndex = 17
        Me.CheckBox_extrude.Text = "押し出し"
        Me.CheckBox_extrude.UseVisualStyleBackColor = True
        '
        'TextBox_extrude
        '
        Me.TextBox_extrude.Location = New System.Drawing.Point(436, 202)
        Me.TextBox_extrude.Name = "TextBox_extrude"
        Me.TextBox_extrude.Size = New System.Drawing.Size(57, 19)
        Me.TextBox_extrude.TabIndex = 18
        Me.TextBox_extrude.Text = "10"
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(326, 189)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(195, 41)
        Me.GroupBox1.TabIndex = 21
        Me.GroupBox1.TabStop = False
        '
        'Form3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(540, 289)
        Me.Controls.Add(Me.TextBox_extrude)
        Me.Controls.Add(Me.CheckBox_extrude)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TextBox_Base)
        Me.Controls.Add(Me.TextBox_pitch)
        Me.Controls.Add(Me.TextBox_z)
        Me.Controls.Add(Me.TextBox_a)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ComboBox_m)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form3"
        Me.ShowIcon = False
        Me.Text = "平歯車作成"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ComboBox_m As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBox_a As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_z As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_pitch As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Base As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents CheckBox_extrude As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox_extrude As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
End Class

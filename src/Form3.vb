' Runs a spur-gear dialog for SolidWorks. On load it checks for a gear image beside the running
' assembly, restores module, pressure angle, tooth count and extrude settings saved through
' GetSetting, and shows the derived pitch diameter d = z × m and base diameter db = d × cos(a).
' Three TextChanged handlers repeat that same calculation whenever any of the three inputs
' changes. Button1 passes the live controls to MakeGear for the active document and closes the
' form when the first returned flag is 0.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.IO
Imports SolidWorks.Interop.sldworks


Public Class Form3

#Region "閉じるボタン"
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
#End Region


#Region "Form3_Load"
    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        '----------------------------------------------------------------
        '   画像のパス取得
        '----------------------------------------------------------------
        Dim dirPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' The image must sit in the same folder as the executing assembly; the path is built with
        ' a literal backslash.
        Dim pic As String = dirPath & "\GEAR.jpg"


        If System.IO.File.Exists(pic) Then
            '画像の貼り付け
            Me.PictureBox1.ImageLocation = pic
        Else
            MessageBox.Show("平歯車の画像を読み取れません。ツールを再インストールして下さい",
                        "平歯車作成",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
            ' Close is called from inside Load, so Exit Sub is needed to skip the setting restore
            ' below.
            Me.Close()
            Exit Sub
        End If

        '----------------------------------------------------------------
        '   保存してあったレジストリの値を取得
        '----------------------------------------------------------------
        Dim v_m As Double = Val(GetSetting("ZenvaRen", "setting", "m", ""))
        ' Val returns 0 for a missing or non-numeric setting, and that 0 triggers the defaults
        ' below. A stored 0 is also replaced.
        Dim v_a As Double = Val(GetSetting("ZenvaRen", "setting", "a", ""))
        ' Val yields a Double that is implicitly converted to Integer, so a stored "20.6" becomes
        ' 21.
        Dim v_z As Integer = Val(GetSetting("ZenvaRen", "setting", "z", ""))

        If v_m = 0.0 Then v_m = 1.0
        ' Setting the Text here raises ComboBox_m_TextChanged while TextBox_a and TextBox_z may
        ' still be empty. The assignments at 50 and 52 raise their handlers again, so the
        ' displayed values settle once all three are filled.
        ComboBox_m.Text = v_m.ToString
        If v_a = 0.0 Then v_a = 20.0
        TextBox_a.Text = v_a.ToString
        If v_z = 0 Then v_z = 20
        TextBox_z.Text = v_z.ToString

        '----------------------------------------------------------------
        '   見た目の歯車径の変数dをもう一度計算
        '----------------------------------------------------------------
        Dim d As Double = v_z * v_m
        ' With the defaults m = 1, a = 20 and z = 20, d = 20 and db = 20 × cos 20° ≈ 18.79.
        TextBox_pitch.Text = d.ToString
        ' The derived diameters are disabled so they only ever show computed values.
        TextBox_pitch.Enabled = False

        '----------------------------------------------------------------
        '   見た目の基礎円径をもう一度計算
        '----------------------------------------------------------------
        Dim db As Double = d * Math.Cos(deg2rad(v_a))
        TextBox_Base.Text = db.ToString
        TextBox_Base.Enabled = False

        'コンボボックスにもろもろ値を追加
        ComboBox_m.Items.AddRange(New String() {"0.1", "0.2", "0.3", "0.4", "0.5", "0.6", "0.8", "1", "1.25", "1.5", _
                                                "2", "2.5", "3", "4", "5", "6", "8", "10", "12", _
                                                "16", "20", "25", "32", "40", "50"})

        '----------------------------------------------------------------
        '   レジストリの値を取得
        '----------------------------------------------------------------
        Dim simple_m As Double = Val(GetSetting("ZenvaRen", "setting", "extrudeVal", ""))
        If simple_m = 0.0 Then simple_m = 10.0
        TextBox_extrude.Text = simple_m.ToString
        Dim simple_flag As Integer = Val(GetSetting("ZenvaRen", "setting", "extrudeFlag", ""))

        ' Only a stored value of exactly 1 enables extrusion; a missing setting reads as 0 and
        ' leaves it off.
        If simple_flag = 1 Then
            ' Setting Checked also raises CheckedChanged, which applies the same Enabled state.
            CheckBox_extrude.Checked = True
            TextBox_extrude.Enabled = True
        Else
            CheckBox_extrude.Checked = False
            TextBox_extrude.Enabled = False
        End If

    End Sub
#End Region


#Region "モジュール変更"
    ''' <summary>
    ''' Recomputes d and db from the current text of all three inputs, not just the module. A
    ''' partial entry such as "1." still parses through Val, and an empty field counts as 0.
    ''' </summary>
    Private Sub ComboBox_m_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox_m.TextChanged
        Dim m As Double = Val(ComboBox_m.Text)      '歯末のたけ
        Dim a As Double = Val(TextBox_a.Text)       '基準圧力角a (°)

        'モデルパラメータ計算
        Dim z As Integer = Val(TextBox_z.Text)               '歯数
        Dim d As Double               '基準直径 (ピッチ円直径)
        '基礎円径計算
        d = z * m   '基準直径 (ピッチ円直径)
        Dim db As Double = d * Math.Cos(deg2rad(a))

        '見た目の歯車径の変数dをもう一度計算(基礎円径計算で変更があるため)
        TextBox_pitch.Text = d.ToString
        TextBox_pitch.Enabled = False

        TextBox_Base.Text = db.ToString
        TextBox_Base.Enabled = False

    End Sub
#End Region

#Region "実行"
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim SwApp As SldWorks = Ckit.swApplication
        Dim SwModel As ModelDoc2
        Dim Makeflag As Object
        Try
            ' When no document is open, ActiveDoc is Nothing, and the click does nothing while the
            ' form stays open.
            SwModel = CType(SwApp.ActiveDoc, ModelDoc2)
            '--------------------------------------------------------------------
            '   指定した寸法での歯車を生成します
            '--------------------------------------------------------------------
            If SwModel IsNot Nothing Then
                ' The form and its input controls are passed directly, so MakeGear reads the
                ' values as they appear in the dialog.
                Makeflag = MakeGear(SwApp, SwModel, Me, Me.ComboBox_m, Me.TextBox_z, Me.TextBox_a, TextBox_extrude, CheckBox_extrude)
                ' The result is indexed late-bound; any first element other than 0 leaves the form
                ' open without a message.
                If Makeflag(0) = 0 Then
                    MessageBox.Show("終了しました。",
                                    "平歯車作成",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information,
                                    MessageBoxDefaultButton.Button1,
                                    MessageBoxOptions.DefaultDesktopOnly)
                    Me.Close()
                End If
            End If

        Catch ex As Exception
            ' Any exception while reading the document or building the gear is shown, and then
            ' the dialog closes.
            MessageBox.Show(ex.Message, "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()

        End Try
    End Sub
#End Region

#Region "押し出しチェックボックス"
    '条件しない場合は押し出し数値テキストボックスを編集不可能にする
    Private Sub CheckBox_extrude_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_extrude.CheckedChanged
        ' The state is taken from the sender, which is CheckBox_extrude because of the Handles
        ' clause.
        Dim chb As System.Windows.Forms.CheckBox = CType(sender, System.Windows.Forms.CheckBox)
        If chb.Checked = True Then
            TextBox_extrude.Enabled = True
        Else
            TextBox_extrude.Enabled = False
        End If

    End Sub
#End Region

#Region "歯数変更"
    ''' <summary>
    ''' Identical to the module handler. Typing "25" raises it twice, with z = 2 and then z = 25.
    ''' </summary>
    Private Sub TextBox_z_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox_z.TextChanged
        Dim m As Double = Val(ComboBox_m.Text)      '歯末のたけ
        Dim a As Double = Val(TextBox_a.Text)       '基準圧力角a (°)

        'モデルパラメータ計算
        Dim z As Integer = Val(TextBox_z.Text)               '歯数
        Dim d As Double               '基準直径 (ピッチ円直径)
        '基礎円径計算
        d = z * m   '基準直径 (ピッチ円直径)
        Dim db As Double = d * Math.Cos(deg2rad(a))

        '見た目の歯車径の変数dをもう一度計算(基礎円径計算で変更があるため)
        TextBox_pitch.Text = d.ToString
        TextBox_pitch.Enabled = False

        TextBox_Base.Text = db.ToString
        TextBox_Base.Enabled = False

    End Sub
#End Region

#Region "圧力角変更"
    ''' <summary>
    ''' Identical to the module handler, except that it reacts to the pressure angle. With a = 0,
    ''' cos is 1 and db equals d.
    ''' </summary>
    Private Sub TextBox_a_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox_a.TextChanged
        Dim m As Double = Val(ComboBox_m.Text)      '歯末のたけ
        Dim a As Double = Val(TextBox_a.Text)       '基準圧力角a (°)

        'モデルパラメータ計算
        Dim z As Integer = Val(TextBox_z.Text)               '歯数
        Dim d As Double               '基準直径 (ピッチ円直径)
        '基礎円径計算
        d = z * m   '基準直径 (ピッチ円直径)
        Dim db As Double = d * Math.Cos(deg2rad(a))

        '見た目の歯車径の変数dをもう一度計算(基礎円径計算で変更があるため)
        TextBox_pitch.Text = d.ToString
        TextBox_pitch.Enabled = False

        TextBox_Base.Text = db.ToString
        TextBox_Base.Enabled = False

    End Sub

#End Region

End Class

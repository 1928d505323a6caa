Imports System.IO

''' <summary>
''' The dialog's jobs, through Ckit and Form3 as the example host joins them.
''' </summary>
Public Class DialogTests

    Sub New()
        ' xUnit makes a new instance for each test, so this clears saved settings before every
        ' one; the default-value and empty-setting checks rely on it.
        ClearSettings()
    End Sub

    ''' <summary>
    ''' Loads the add-in into app and clicks its menu item; OnDialog gets the open dialog.
    ''' </summary>
    Private Shared Function OpenDialog(ByVal app As SldWorks, ByVal OnDialog As Action(Of Form3)) As ModalDriver
        Dim addin As New Ckit
        addin.ConnectToSW(app, 1)
        ' The driver must exist before the click, because the call below returns only once the
        ' dialog has closed; leaving the Using disposes the driver on return, and callers then
        ' read what it recorded.
        Using driver As New ModalDriver(OnDialog)
            ' Invokes the registered method by name on the registered object, as a menu click
            ' would.
            CallByName(app.MenuCallbackObject, app.MenuCallback, CallType.Method)
            Return driver
        End Using
    End Function

    Private Shared Function Shown(ByVal f As Form3) As String
        ' Packs six states into one string: the ComboBox_m, TextBox_a, TextBox_z and depth texts,
        ' the extrusion check, and whether the depth box is enabled.
        Return String.Join(",", {f.ComboBox_m.Text, f.TextBox_a.Text, f.TextBox_z.Text, f.TextBox_extrude.Text,
                                 f.CheckBox_extrude.Checked, f.TextBox_extrude.Enabled})
    End Function

    <Fact>
    Sub Opening_ShowsTheSavedSettingsOrTheDefaults()
        Dim seen As String = Nothing
        OpenDialog(New SldWorks, Sub(f) seen = Shown(f))
        Assert.Equal("1,20,20,10,False,False", seen)

        ' These are the same keys the dialog reads; extrudeFlag "1" shows as a checked box with
        ' the depth box enabled.
        For Each kv In {({"m", "2.5"}), ({"a", "25"}), ({"z", "30"}), ({"extrudeVal", "5"}), ({"extrudeFlag", "1"})}
            SaveSetting("ZenvaRen", "setting", kv(0), kv(1))
        Next
        OpenDialog(New SldWorks, Sub(f) seen = Shown(f))
        Assert.Equal("2.5,25,30,5,True,True", seen)
    End Sub

    <Fact>
    Sub Opening_WithoutThePicture_ShowsTheErrorAndCloses()
        Dim pic As String = Path.Combine(Path.GetDirectoryName(GetType(Form3).Assembly.Location), "GEAR.jpg")
        ' Moves the picture beside the assembly aside; Finally moves it back even when an
        ' assertion fails.
        File.Move(pic, pic & ".away")
        Try
            Dim driver As ModalDriver = OpenDialog(New SldWorks, Nothing)
            Assert.Equal({"平歯車の画像を読み取れません。ツールを再インストールして下さい"}, driver.Messages)
            Assert.False(driver.Acted)
        Finally
            File.Move(pic & ".away", pic)
        End Try
    End Sub

    <Fact>
    Sub ChangingMZOrA_RecomputesTheLockedDAndDb()
        Dim seen As New List(Of String)
        OpenDialog(New SldWorks, Sub(f)
                                     f.ComboBox_m.Text = "2"
                                     seen.Add(f.TextBox_pitch.Text & "," & f.TextBox_Base.Text)
                                     f.TextBox_z.Text = "30"
                                     seen.Add(f.TextBox_pitch.Text & "," & f.TextBox_Base.Text)
                                     f.TextBox_a.Text = "25"
                                     seen.Add(f.TextBox_pitch.Text & "," & f.TextBox_Base.Text)
                                     seen.Add(f.TextBox_pitch.Enabled & "," & f.TextBox_Base.Enabled)
                                 End Sub)
        ' π/9 is 20°. ComboBox_m 2 with the default TextBox_z 20 gives 40 and 40·cos 20° ≈ 37.588;
        ' z 30 gives 60 and ≈ 56.382; a 25 gives 60·cos 25° ≈ 54.378. Texts are compared in
        ' ToString form, and both boxes stay disabled.
        Assert.Equal({"40," & (40 * Math.Cos(Math.PI / 9)).ToString, "60," & (60 * Math.Cos(Math.PI / 9)).ToString,
                      "60," & (60 * Math.Cos(25 / 180 * Math.PI)).ToString, "False,False"}, seen)
    End Sub

    <Fact>
    Sub TheExtrusionCheckBox_EnablesTheDepthBox()
        Dim seen As New List(Of Boolean)
        OpenDialog(New SldWorks, Sub(f)
                                     f.CheckBox_extrude.Checked = True
                                     seen.Add(f.TextBox_extrude.Enabled)
                                     f.CheckBox_extrude.Checked = False
                                     seen.Add(f.TextBox_extrude.Enabled)
                                 End Sub)
        Assert.Equal({True, False}, seen)
    End Sub

    <Fact>
    Sub Run_DrawsTheGearInTheActivePartAndCloses()
        Dim part As ModelDoc2 = NewPart()
        ' NewPart opens its part in the shared App, so the dialog is opened on App too; a fresh
        ' SldWorks has no document.
        Dim driver As ModalDriver = OpenDialog(App, Sub(f)
                                                        f.ComboBox_m.Text = "2"
                                                        f.CheckBox_extrude.Checked = True
                                                        f.Button1.PerformClick()
                                                    End Sub)
        Assert.Equal({"終了しました。"}, driver.Messages)
        Assert.False(driver.StayedOpen)
        ' With ComboBox_m at 2 and TextBox_z left at 20, the tip arcs have radius 2·(20+2)/2 = 22
        ' mm, and the default depth of 10 mm becomes 0.01 m.
        Assert.Equal(20, ArcsOfRadius(SketchOf(part), 22))
        Assert.Equal(0.01, part.Features.Last.Depth, 9)
    End Sub

    <Fact>
    Sub Run_WithNoDocumentOpen_DrawsNothingAndStaysOpen()
        Dim driver As ModalDriver = OpenDialog(New SldWorks, Sub(f) f.Button1.PerformClick())
        ' Without an active document nothing is shown, the dialog stays open, and the m setting is
        ' never saved.
        Assert.Empty(driver.Messages)
        Assert.True(driver.StayedOpen)
        Assert.Equal("", GetSetting("ZenvaRen", "setting", "m", ""))
    End Sub

    <Fact>
    Sub Close_ClosesTheDialog()
        Dim driver As ModalDriver = OpenDialog(New SldWorks, Sub(f) f.Button2.PerformClick())
        Assert.True(driver.Acted)
        Assert.False(driver.StayedOpen)
    End Sub

End Class

''' <summary>
''' The gear job: MakeGear with a Form3's boxes on a stand-in part, and the rules it rests on.
''' </summary>
Public Class GearModuleTests

    Sub New()
        ' Clears saved settings before each test, so SplineNum, the relation flags and the rest
        ' take their defaults unless a test saves them.
        ClearSettings()
    End Sub

    Private Shared Function Radius(ByVal p As SketchPoint) As Double
        ' Distance from the sketch origin in metres, e.g. 0.022 for a point on the 22 mm tip
        ' circle.
        Return Math.Sqrt(p.X ^ 2 + p.Y ^ 2)
    End Function

    <Fact>
    Sub MakeGear_DrawsTheTeethRelatesThemAndExtrudes()
        Dim part As ModelDoc2 = NewPart()
        ' The arguments are the m, z and a texts, the depth text and the extrusion check. ret(0)
        ' is 0 on success, while -1, -2 and -3 mark the failures tested below.
        Dim ret As Object = MakeGearOn(part, "2", "20", "20", "10", True)

        Assert.Equal(0, ret(0))
        Dim sk As Sketch = SketchOf(part)
        Dim segs As List(Of SketchSegment) = Segments(sk)
        Dim splines As List(Of SketchSegment) = segs.Where(Function(s) s.GetType = 3).ToList
        ' Two flanks per tooth: 20 teeth give 40 splines, each ending on the 22 mm tip circle.
        Assert.Equal(40, splines.Count)
        Assert.All(splines, Sub(s) Assert.Equal(0.022, Radius(s.Points.Last), 9))
        Assert.Equal(40, segs.Where(Function(s) s.GetType = 0).Count)
        Assert.Equal(20, ArcsOfRadius(sk, 22))
        ' 17.5 mm is the 20 mm pitch radius less 1.25 × 2.
        Assert.Equal(20, ArcsOfRadius(sk, 17.5))
        Dim pitch As SketchArc = segs.OfType(Of SketchArc).Single(Function(arc) arc.ConstructionGeometry)
        Assert.Equal(0.02, pitch.GetRadius, 9)
        ' 40 splines + 40 lines + 20 tip arcs + 20 root arcs + 1 pitch circle = 121.
        Assert.Equal(121, segs.Count)
        ' Both the order and the entity counts matter: two concentric relations over 2 entities,
        ' then two coradial ones over 20.
        Assert.Equal({"sgCONCENTRIC:2", "sgCONCENTRIC:2", "sgCORADIAL:20", "sgCORADIAL:20"},
                     sk.Relations.Select(Function(r) r.Key & ":" & r.Value))
        Dim extrusion As Feature = part.Features.Last
        Assert.Equal("Boss-Extrude1", extrusion.Name)
        Assert.Equal(0.01, extrusion.Depth, 9)
        Assert.False(extrusion.Reverse)
    End Sub

    ''' <summary>
    ''' Each row breaks one bound: m 0, z 2.5, and a of 10 and of 45.5 are all rejected.
    ''' </summary>
    <Theory>
    <InlineData("0", "20", "20", "モジュールはは0以上の値を入力して下さい！")>
    <InlineData("2", "2.5", "20", "歯数は3以上の値を入力して下さい！")>
    <InlineData("2", "20", "10", "圧力角は10以上45以下の値を入力して下さい！")>
    <InlineData("2", "20", "45.5", "圧力角は10以上45以下の値を入力して下さい！")>
    Sub MakeGear_RejectsInputOutOfRange(ByVal m As String, ByVal z As String, ByVal a As String, ByVal message As String)
        Dim part As ModelDoc2 = NewPart()
        Using driver As New ModalDriver
            Assert.Equal(-1, MakeGearOn(part, m, z, a)(0))
            Assert.Equal({message}, driver.Messages)
        End Using
        ' Rejected input saves no setting and adds nothing to the three planes.
        Assert.Equal("", GetSetting("ZenvaRen", "setting", "m", ""))
        Assert.Equal(3, part.Features.Count)
    End Sub

    <Fact>
    Sub VariableSet_SavesTheInputAndTurnsAZeroDepthOff()
        Using f As New Form3
            f.ComboBox_m.Text = "2.5"
            f.TextBox_z.Text = "3.5"
            f.TextBox_a.Text = "25"
            f.TextBox_extrude.Text = "0"
            f.CheckBox_extrude.Checked = True
            Dim ret As Object = VariableSet(f.ComboBox_m, f.TextBox_z, f.TextBox_a, f.TextBox_extrude, f.CheckBox_extrude)
            Dim param As Gear_ParamClass = ret(0)
            Dim temp As Gear_TempFileClass = ret(1)
            For Each w As IO.StreamWriter In {temp.swFile_SP, temp.swFile_Line, temp.swFile_ARC, temp.swFile_Log}
                w.Close()
            Next
            Assert.Equal(0, param.extrudeFlag)
            ' 3.5 becomes 4, and 4 is what is saved; with 4, sang_rad is π/4.
            Assert.Equal(4, param.z)
            Assert.Equal(Math.PI / 4, param.sang_rad, 12)
        End Using
        ' extrudeFlag is saved as 0 despite the checked box, and SplineNum 10 and RoundInt 6 are
        ' saved although they were never entered.
        Assert.Equal({"2.5", "4", "25", "0", "0", "10", "6"},
                     {"m", "z", "a", "extrudeFlag", "extrudeVal", "SplineNum", "RoundInt"}.Select(Function(k) GetSetting("ZenvaRen", "setting", k, "")))
    End Sub

    <Fact>
    Sub MakeGear_TakesTheSplinePointCountFromTheSettings()
        SaveSetting("ZenvaRen", "setting", "SplineNum", "12")
        Dim part As ModelDoc2 = NewPart()
        MakeGearOn(part, "2", "20", "20")
        Dim splines As List(Of SketchSegment) = Segments(SketchOf(part)).Where(Function(s) s.GetType = 3).ToList
        ' Every spline gets the saved count of 12 points, and the last one still lies on the tip
        ' circle.
        Assert.All(splines, Sub(s) Assert.Equal(12, s.Points.Count))
        Assert.All(splines, Sub(s) Assert.Equal(0.022, Radius(s.Points.Last), 9))
    End Sub

    <Fact>
    Sub MakeGear_StopsWhenTheFlanksCross()
        Dim part As ModelDoc2 = NewPart()
        Using driver As New ModalDriver
            ' m 1, z 3 and a 45 make the involute flanks cross: -2 is returned, the message is
            ' shown, and no sketch is added.
            Assert.Equal(-2, MakeGearOn(part, "1", "3", "45")(0))
            Assert.Equal({"インボリュート図形が交差します。パラメータを見直して下さい!"}, driver.Messages)
        End Using
        Assert.Equal(3, part.Features.Count)
        ' The next run with sound values opens the same temp files and draws.
        Assert.Equal(0, MakeGearOn(part, "2", "20", "20")(0))
    End Sub

    <Fact>
    Sub MakeGear_DrawsNoLinesWhenTheRootCircleIsOutsideTheBaseCircle()
        Dim part As ModelDoc2 = NewPart()
        ' At z 42 the root radius is 42 − 2.5 = 39.5 mm but the base radius is 42·cos 20° ≈ 39.47
        ' mm, so the flanks start on the root circle with no lines below them.
        Assert.Equal(0, MakeGearOn(part, "2", "42", "20")(0))
        Dim sk As Sketch = SketchOf(part)
        Assert.Equal(0, Segments(sk).Where(Function(s) s.GetType = 0).Count)
        Assert.Equal(84, Segments(sk).Where(Function(s) s.GetType = 3).Count)
        Assert.Equal(42, ArcsOfRadius(sk, 44))
        Assert.Equal(42, ArcsOfRadius(sk, 39.5))
        ' Every point of tooth 0's first flank, from the root circle on, lies on the base-circle
        ' involute of a tooth centred on +x: inv(α_r) - inv(20°) - π/2z from the axis.
        Dim inv = Function(alpha As Double) Math.Tan(alpha) - alpha
        ' Base radius in metres: the 42 mm pitch radius times cos 20°.
        Dim rg As Double = 0.042 * Math.Cos(Math.PI / 9)
        For Each p As SketchPoint In Segments(sk).First(Function(s) s.GetType = 3).Points
            ' π/84 is half of one tooth's 2π/42; the angle must match to six decimal places.
            Assert.Equal(inv(Math.Acos(rg / Radius(p))) - inv(Math.PI / 9) - Math.PI / 84, Math.Atan2(p.Y, p.X), 6)
        Next
    End Sub

    <Fact>
    Sub MakeGear_WithNoPlaneSelected_DrawsNothing()
        ' Here no plane is selected. MakeGear returns -3 with -1 as the inner code, and no sketch
        ' is added.
        Dim part As ModelDoc2 = NewPart(False)
        Using driver As New ModalDriver
            Dim ret As Object = MakeGearOn(part, "2", "20", "20", "10", True)
            Assert.Equal(-3, ret(0))
            Assert.Equal(-1, ret(1)(0))
            Assert.Equal({"平面が選択されていません！"}, driver.Messages)
        End Using
        Assert.Equal(3, part.Features.Count)
    End Sub

    <Fact>
    Sub MakeGear_UsesAnOpenSketchOnlyWhenItIsEmpty()
        Dim part As ModelDoc2 = NewPart()
        ' An empty open sketch is used as it is: the run draws its 121 segments there and adds no
        ' second sketch, so the part has 4 features.
        part.InsertSketch2(True)
        Assert.Equal(0, MakeGearOn(part, "2", "20", "20")(0))
        Assert.Equal(121, Segments(SketchOf(part)).Count)
        Assert.Equal(4, part.Features.Count)

        ' The run that stops on the drawn sketch reports a failure and extrudes nothing.
        Using driver As New ModalDriver
            Dim ret As Object = MakeGearOn(part, "2", "20", "20", "10", True)
            Assert.Equal(-3, ret(0))
            ' -3 with inner code -2 marks a sketch that already holds entities; that sketch is
            ' left unchanged.
            Assert.Equal(-2, ret(1)(0))
            Assert.Equal({"スケッチ内に既存要素があるため作図は中止します！"}, driver.Messages)
        End Using
        Assert.Equal(121, Segments(SketchOf(part)).Count)
        Assert.Equal(4, part.Features.Count)
    End Sub

    <Fact>
    Sub MakeGear_AddsDimensionsAndFixesWhenTheSettingsSayOne()
        SaveSetting("ZenvaRen", "setting", "SetRelationsFlag1", "1")
        SaveSetting("ZenvaRen", "setting", "SetRelationsFlag2", "1")
        Dim part As ModelDoc2 = NewPart()
        MakeGearOn(part, "2", "20", "20")
        Dim sk As Sketch = SketchOf(part)
        ' Diameters in mm: pitch 40, root 35 (2 × 17.5), tip 44 (2 × 22). The last relation fixes
        ' all 121 entities.
        Assert.Equal({40.0, 35.0, 44.0}, sk.Dimensions.Select(Function(d) Math.Round(d * 1000, 6)))
        Assert.Equal("sgFIXED:121", sk.Relations.Last.Key & ":" & sk.Relations.Last.Value)
        ' The run leaves swInputDimValOnCreate set to True.
        Assert.True(App.UserPreferenceToggles(SolidWorks.Interop.swconst.swUserPreferenceToggle_e.swInputDimValOnCreate))
    End Sub

    <Fact>
    Sub MakeGear_ExtrudesANegativeDepthTheOtherWay()
        Dim part As ModelDoc2 = NewPart()
        MakeGearOn(part, "2", "20", "20", "-10", True)
        ' A depth of -10 mm gives a 0.01 m extrusion with Reverse set.
        Assert.Equal(0.01, part.Features.Last.Depth, 9)
        Assert.True(part.Features.Last.Reverse)
    End Sub

    <Fact>
    Sub SetArcAng_PlacesEachQuadrantAndSweepsBothWays()
        Dim centre As Gear_Point3DClass = SetPoint3DClass(1, 1, 0)
        ' Each point is offset by (x, y) from the centre (1, 1), so its angle depends only on the
        ' quadrant or axis of that offset.
        Dim deg = Function(x As Double, y As Double) Math.Round(rad2deg(SetArcAng(SetPoint3DClass(x + 1, y + 1, 0), centre, centre, 1).startAng), 9)
        Assert.Equal({45.0, 135.0, 225.0, 315.0, 0.0, 90.0, 180.0, 270.0},
                     {deg(1, 1), deg(-1, 1), deg(-1, -1), deg(1, -1), deg(1, 0), deg(0, 1), deg(-1, 0), deg(0, -1)})
        Dim p350 As Gear_Point3DClass = SetPoint3DClass(Math.Cos(deg2rad(350)), Math.Sin(deg2rad(350)), 0)
        Dim p10 As Gear_Point3DClass = SetPoint3DClass(Math.Cos(deg2rad(10)), Math.Sin(deg2rad(10)), 0)
        Dim origin As New Gear_Point3DClass
        ' Going counter-clockwise (direction 1) from 350° to 10° sweeps 20°; going clockwise (2)
        ' sweeps 340°, as does direction 1 from 10° to 350°.
        Assert.Equal(20, rad2deg(SetArcAng(p350, p10, origin, 1).sweepAng), 9)
        Assert.Equal(340, rad2deg(SetArcAng(p350, p10, origin, 2).sweepAng), 9)
        Assert.Equal(340, rad2deg(SetArcAng(p10, p350, origin, 1).sweepAng), 9)
    End Sub

End Class

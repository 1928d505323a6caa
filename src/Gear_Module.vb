' Builds a spur-gear sketch in SolidWorks from values typed into a form, optionally extrudes it,
' and returns status codes to the caller. MakeGear drives the stages in a fixed order. VariableSet
' checks the inputs, derives the gear dimensions into a Gear_ParamClass and opens four Shift_JIS
' CSV writers in the temp folder, held by a Gear_TempFileClass. CalcGear writes one tooth's
' involute splines, tip and root arcs and radial lines, and CopyElement appends rotated copies for
' the other teeth. Once the writers are closed, mergeFile joins the rows into one file, and
' DrawMain reads it back through ReadEntList and SetElement, draws it with DrawGeo, then adds
' relations and dimensions. Geometry is computed in millimetres and multiplied by Tol1 only when
' passed to SolidWorks, which takes metres.
Option Compare Binary
Option Explicit On

Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Module Gear_Module


    ''' <summary>
    ''' Serves two roles: the factor that turns millimetres into metres for SolidWorks calls (22 mm
    ''' × Tol1 = 0.022 m), and the tolerance in millimetres used when matching sketch arc radii and
    ''' when rejecting a too-small radial span.
    ''' </summary>
    Public Const Tol1 = 0.001

    ''' <summary>
    ''' 平歯車のスケッチを作成する
    ''' </summary>
    ''' <param name="iSwApp">ソリッドワークスアプリケーションオブジェクト</param>
    ''' <param name="swModel">アクティブドキュメント格納用</param>
    ''' <param name="FormMe">呼出しフォーム</param>
    ''' <param name="ComboBox_m">モジュール</param>
    ''' <param name="TextBox_z">歯数</param>
    ''' <param name="TextBox_a">圧力角</param>
    ''' <param name="TextBox_extrude">押し出し量</param>
    ''' <param name="CheckBox_extrude">押し出し有無</param>
    ''' <returns>
    ''' 0:正常終了
    ''' -1:パラメータ不正
    ''' -2:インボリュート図形が交差
    ''' -3:作図に失敗
    ''' </returns>
    Function MakeGear(ByVal iSwApp As SolidWorks.Interop.sldworks.SldWorks, _
                      ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, _
                      ByVal FormMe As System.Windows.Forms.Form, _
                      ByVal ComboBox_m As System.Windows.Forms.ComboBox, _
                      ByVal TextBox_z As System.Windows.Forms.TextBox, _
                      ByVal TextBox_a As System.Windows.Forms.TextBox, _
                      ByVal TextBox_extrude As System.Windows.Forms.TextBox, _
                      ByVal CheckBox_extrude As System.Windows.Forms.CheckBox) As Object
        ' The result is always a two-element array. Ret(0) is 0, -1, -2 or -3 as the header lists.
        ' Ret(1) holds DrawMain's array only when drawing was reached and is Nothing on the -1 and
        ' -2 paths. i is set only on failure, so it stays 0 on success.
        Dim Param As Gear_ParamClass

        Dim startang_rad, endang_rad, startang_deg, endang_deg As Double
        Dim pointArray1(), pointArray2() As Gear_Point3DClass
        Dim linearray1(1), linearray2(1) As Gear_Point3DClass
        Dim i As Integer
        Dim arcendpoint1(1), arcendpoint2(1), arcendpoint3(1), arcendpoint4(1) As Double
        Dim TempFile As Gear_TempFileClass
        Dim tmp1 As Object
        Dim tmp2 As Object
        Dim Ret(1) As Object
        Dim SetRelationsFlag1 As Integer
        Dim SetRelationsFlag2 As Integer
        '
        ' レジストリから設定変化設定値
        ' SetRelationsFlag1、SetRelationsFlag2を読込み
        '
        SetRelationsFlag1 = Val(GetSetting("ZenvaRen", "setting", "SetRelationsFlag1", ""))
        ' Val of a missing or non-numeric setting is 0. Writing the value straight back makes the
        ' key exist with that value. Only the value 1 enables the diameter dimensions (flag 1) or
        ' the fixed relation (flag 2) in DrawMain.
        SaveSetting("ZenvaRen", "setting", "SetRelationsFlag1", SetRelationsFlag1.ToString)
        SetRelationsFlag2 = Val(GetSetting("ZenvaRen", "setting", "SetRelationsFlag2", ""))
        SaveSetting("ZenvaRen", "setting", "SetRelationsFlag2", SetRelationsFlag2.ToString)

        ' VariableSet returns Nothing for any rejected input. Otherwise it returns
        ' {Gear_ParamClass, Gear_TempFileClass}, and the writers in the second element are open
        ' from then on.
        tmp1 = VariableSet(ComboBox_m, TextBox_z, TextBox_a, TextBox_extrude, CheckBox_extrude)
        If tmp1 Is Nothing Then
            ' Every rejection in VariableSet happens before it opens any file, so this path has no
            ' writers to close.
            i = -1
            Ret(0) = i
            MakeGear = Ret
            Exit Function
        Else
            Param = tmp1(0)
            TempFile = tmp1(1)
        End If

        ' CalcGear writes the first tooth's rows into the open writers. It returns Nothing when
        ' the two flanks of a tooth cross before reaching the tip circle.
        tmp2 = CalcGear(Param, TempFile)
        If tmp2 Is Nothing Then
            ' The writers are closed here too, so that the next run can open the same files.
            TempFile.swFile_SP.Close()
            TempFile.swFile_Line.Close()
            TempFile.swFile_ARC.Close()
            TempFile.swFile_Log.Close()
            MessageBox.Show("インボリュート図形が交差します。パラメータを見直して下さい!", "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            i = -2
            Ret(0) = i
            MakeGear = Ret
            Exit Function
        Else
            ' Layout of CalcGear's array: 0–1 are the lower and upper flank point arrays; 2–5 are
            ' the root arc's start and end angles (the last arc it computed); 6–7 are the radial
            ' line end points; 8–11 are the x,y pairs of the tip arc ends and the root arc ends.
            pointArray1 = tmp2(0)
            pointArray2 = tmp2(1)
            startang_rad = tmp2(2)
            startang_deg = tmp2(3)
            endang_rad = tmp2(4)
            endang_deg = tmp2(5)
            linearray1 = tmp2(6)
            linearray2 = tmp2(7)
            arcendpoint1 = tmp2(8)
            arcendpoint2 = tmp2(9)
            arcendpoint3 = tmp2(10)
            arcendpoint4 = tmp2(11)
        End If

        ' CopyElement appends to the same writers, so it must run before they are closed below.
        CopyElement(Param, TempFile, startang_rad, startang_deg, endang_rad, endang_deg, _
                    pointArray1, pointArray2, linearray1, linearray2, arcendpoint1, _
                    arcendpoint2, arcendpoint3, arcendpoint4)

        ' All four writers are closed first so their buffered text is on disk before mergeFile
        ' reads the files back. TempFile holds them, and only this and the crossing path above
        ' close them.
        TempFile.swFile_SP.Close()
        TempFile.swFile_Line.Close()
        TempFile.swFile_ARC.Close()
        TempFile.swFile_Log.Close()
        ' mergeFile writes the combined file at eFilePath_ALL, which DrawGearSketch reads back.
        mergeFile(TempFile)
        ' DrawMain returns {drawing code, four relation codes}, and the second element is filled
        ' only when the drawing code is not negative.
        tmp1 = DrawMain(iSwApp, swModel, FormMe, Param, TempFile, startang_rad, startang_deg, endang_rad, endang_deg, pointArray1, pointArray2, linearray1, linearray2, arcendpoint1, arcendpoint2, arcendpoint3, arcendpoint4, SetRelationsFlag1, SetRelationsFlag2)
        ' Extruding consumes the sketch. Otherwise the sketch is reopened for editing. Neither
        ' happens when drawing returned a negative code, since then no gear was drawn.
        If Param.extrudeFlag = 1 And tmp1(0) = 0 Then
            ExtrudeSketch(swModel, Param.extrudeVal)
        ElseIf tmp1(0) = 0 Then
            swModel.EditSketch()
        End If
        ' Any negative code from drawing (-1 with no active sketch, -2 for a non-empty sketch)
        ' maps to -3; the drawing code itself is in Ret(1)(0).
        If tmp1(0) < 0 Then
            i = -3
        End If
        Ret(0) = i
        Ret(1) = tmp1
        MakeGear = Ret
    End Function

    ''' <summary>
    ''' Validates the form input, derives every gear dimension, saves the inputs to the settings
    ''' store, picks temp file names and opens the writers. It returns {Param, TempFile} or Nothing.
    ''' </summary>
    Function VariableSet(ByVal ComboBox_m As System.Windows.Forms.ComboBox, _
                         ByVal TextBox_z As System.Windows.Forms.TextBox, _
                         ByVal TextBox_a As System.Windows.Forms.TextBox, _
                         ByVal TextBox_extrude As System.Windows.Forms.TextBox, _
                         ByVal CheckBox_extrude As System.Windows.Forms.CheckBox) As Object
        Dim m As Double
        Dim z As Integer
        Dim a, a_rad As Double
        Dim d As Double
        Dim da As Double
        Dim df As Double
        Dim db As Double
        Dim rg As Double
        Dim s As Double '歯厚
        Dim dr0 As Double '基礎円(または歯底円)と歯先円の距離
        Dim pitchang_rad As Double
        Dim pitchang_deg As Double
        Dim pitch_r As Double
        Dim calType As Integer
        Dim LogFilePath As String
        Dim nowDateTime As DateTime
        Dim DateTimeStr As String
        Dim tmpPSPath, tmpPLPath, tmpPAPath, tmpPPath As String
        Dim bConfirm As Boolean

        Dim sang_rad, sang_deg As Double ' 歯厚の角度

        Dim tmp3(1) As Object
        Dim Param As New Gear_ParamClass

        Dim extrudeFlag As Integer
        Dim extrudeVal As Double
        Dim lop As Integer
        Dim RoundInt As Integer

        Dim TempFile As New Gear_TempFileClass

        ' Val reads only the leading number of the text ("2.5mm" gives 2.5), so text with no
        ' leading number becomes 0 and is rejected.
        m = Val(ComboBox_m.Text)
        If m <= 0 Then
            MessageBox.Show("モジュールはは0以上の値を入力して下さい！", "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            VariableSet = Nothing
            Exit Function
        End If

        ' CInt rounds half to even, so "3.5" gives 4 and "2.5" gives 2, which is rejected. At
        ' least three teeth are required.
        z = CInt(Val(TextBox_z.Text))
        If z <= 2 Then
            MessageBox.Show("歯数は3以上の値を入力して下さい！", "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            VariableSet = Nothing
            Exit Function
        End If

        a = Val(TextBox_a.Text)
        ' The accepted range is above 10 up to and including 45 degrees, so exactly 10 is
        ' rejected.
        If a <= 10 Or a > 45 Then
            MessageBox.Show("圧力角は10以上45以下の値を入力して下さい！", "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            VariableSet = Nothing
            Exit Function
        End If

        a_rad = deg2rad(a)
        If CheckBox_extrude.Checked Then
            extrudeFlag = 1
        Else
            extrudeFlag = 0
        End If
        extrudeVal = Val(TextBox_extrude.Text)
        ' A depth of 0, including text that does not parse, turns extrusion off even when the box
        ' is checked. A negative depth keeps it on, and ExtrudeSketch extrudes the other way.
        If extrudeVal = 0 Then
            extrudeFlag = 0
        End If

        ' These keys record the last inputs under ZenvaRen\setting. This module never reads m, z
        ' or a back; it reads only SplineNum, RoundInt and the two relation flags.
        SaveSetting("ZenvaRen", "setting", "m", m.ToString)
        SaveSetting("ZenvaRen", "setting", "z", z.ToString)
        SaveSetting("ZenvaRen", "setting", "a", a.ToString)
        SaveSetting("ZenvaRen", "setting", "extrudeFlag", extrudeFlag)
        SaveSetting("ZenvaRen", "setting", "extrudeVal", extrudeVal)
        '
        ' スプライン分割数
        lop = CInt(Val(GetSetting("ZenvaRen", "setting", "SplineNum", "")))
        ' lop is the number of sample points per flank spline, counting both ends, and a missing
        ' or zero setting gives 10. pitch_r divides by lop − 1, so the spacing is meaningful only
        ' for lop of 2 or more.
        If lop = 0 Then lop = 10
        SaveSetting("ZenvaRen", "setting", "SplineNum", lop.ToString)
        '
        ' 座標丸め整数値
        '
        RoundInt = CInt(Val(GetSetting("ZenvaRen", "setting", "RoundInt", "")))
        ' RoundInt is the number of decimal places used by Math.Round in SetElement, SetArc2 and
        ' SetSpline. Stored values below 6 are raised to 6.
        If RoundInt < 6 Then RoundInt = 6
        SaveSetting("ZenvaRen", "setting", "RoundInt", RoundInt.ToString)

        '平歯車の基本計算

        d = z * m
        ' Tip diameter is pitch diameter plus an addendum of m on each side; root diameter
        ' subtracts a dedendum of 1.25m on each side; base diameter is d·cos a. Example m=2, z=20,
        ' a=20°: d=40, da=44, df=35, db≈37.588.
        da = d + (2 * m)
        df = d - (2.5 * m)
        db = d * Math.Cos(a_rad)

        ' rg is the base radius that every involute point is generated from. s is the tooth
        ' thickness on the pitch circle, half the circular pitch πm (≈3.1416 for m=2).
        rg = db / 2
        s = Math.PI * m / 2

        ' calType 0 means the root circle lies inside the base circle, so the flank starts on the
        ' base circle and a radial line joins it down to the root (35 < 37.588 in the example).
        ' calType 1 starts the flank on the root circle, e.g. m=1, z=50, a=20°: df=47.5 ≥
        ' db≈46.985.
        If df < db Then
            calType = 0
        Else
            calType = 1
        End If

        ' dr0 is the radial span covered by the flank spline and pitch_r the step between its
        ' samples. For the calType 0 example, (44 − 37.588)/2 ≈ 3.206, and with lop=10 the step is
        ' ≈ 0.356.
        If calType = 0 Then
            dr0 = (da - db) / 2
            pitch_r = dr0 / (lop - 1)
        Else
            dr0 = (da - df) / 2
            pitch_r = dr0 / (lop - 1)
        End If

        ' dr0 is at least m in calType 0 and exactly 2.25m in calType 1, so only a very small
        ' module gets here. Nothing is returned without a message, and MakeGear reports -1.
        If dr0 < Tol1 Then
            VariableSet = Nothing
            Exit Function
        End If

        ' pitchang is the angle between neighbouring teeth. sang is the angle that s subtends at
        ' the pitch radius, which works out to π/z, half the pitch angle. For z=20 that is 18° and
        ' 9°.
        pitchang_rad = 2 * Math.PI / z
        pitchang_deg = rad2deg(pitchang_rad)
        sang_rad = s / (d * 0.5)
        sang_deg = rad2deg(sang_rad)

        '
        ' ログ書き込みファイルオープン
        '
        nowDateTime = Date.Now
        ' The suffix is day, hour, minute and second joined without padding. It is used only when
        ' the default file name is not writable.
        DateTimeStr = nowDateTime.Day.ToString + nowDateTime.Hour.ToString + nowDateTime.Minute.ToString + nowDateTime.Second.ToString

        ' Each of the four files uses a fixed name in the temp folder, or a timestamped name when
        ' FileWriteCheck reports the existing file unusable. The merged file only gets its path
        ' here; mergeFile opens it later.
        tmpPSPath = Path.GetTempPath + "DrawGear_SP.csv"
        bConfirm = FileWriteCheck(tmpPSPath)
        If bConfirm = False Then
            tmpPSPath = Path.GetTempPath + "DrawGear_SP" + DateTimeStr + ".csv"
        End If
        tmpPLPath = Path.GetTempPath + "DrawGear_LINE.csv"
        bConfirm = FileWriteCheck(tmpPLPath)
        If bConfirm = False Then
            tmpPLPath = Path.GetTempPath + "DrawGear_LINE" + DateTimeStr + ".csv"
        End If
        tmpPAPath = Path.GetTempPath + "DrawGear_ARC.csv"
        bConfirm = FileWriteCheck(tmpPAPath)
        If bConfirm = False Then
            tmpPAPath = Path.GetTempPath + "DrawGear_ARC" + DateTimeStr + ".csv"
        End If
        tmpPPath = Path.GetTempPath + "DrawGear.csv"
        bConfirm = FileWriteCheck(tmpPPath)
        If bConfirm = False Then
            tmpPPath = Path.GetTempPath + "DrawGear" + DateTimeStr + ".csv"
        End If

        ' The writers overwrite any existing content and use Shift_JIS. Ownership passes to
        ' TempFile, and MakeGear closes them.
        Dim swFile_SP As New StreamWriter(tmpPSPath, False, System.Text.Encoding.GetEncoding("Shift_JIS"))
        Dim swFile_Line As New StreamWriter(tmpPLPath, False, System.Text.Encoding.GetEncoding("Shift_JIS"))
        Dim swFile_ARC As New StreamWriter(tmpPAPath, False, System.Text.Encoding.GetEncoding("Shift_JIS"))


        ' ログ書き込みファイルオープン
        LogFilePath = Path.GetTempPath + "DrawGearLog.csv"
        bConfirm = FileWriteCheck(LogFilePath)
        If bConfirm = False Then
            LogFilePath = Path.GetTempPath + "DrawGearLog" + DateTimeStr + ".csv"
        End If


        ' 歯車の諸元をログファイルに書き込み
        Dim swFile2 As New StreamWriter(LogFilePath, False, System.Text.Encoding.GetEncoding("Shift_JIS"))


        ' The log rows are label,value pairs. CalcGear and LogWrite1 append more rows to the same
        ' writer.
        swFile2.WriteLine("モジュール," + m.ToString)
        swFile2.WriteLine("歯数," + z.ToString)
        swFile2.WriteLine("圧力角," + a.ToString)
        swFile2.WriteLine("基準ピッチ円直径," + d.ToString)
        swFile2.WriteLine("歯先円直径," + da.ToString)
        swFile2.WriteLine("歯底円直径," + df.ToString)
        swFile2.WriteLine("基礎円直径," + db.ToString)
        swFile2.WriteLine("歯厚," + s.ToString)
        swFile2.WriteLine("歯厚角度," + sang_deg.ToString)

        ' Param carries every input and derived value. CalcGear, CopyElement and the drawing
        ' stages read from it and never recompute.
        Param.m = m
        Param.z = z
        Param.a_deg = a
        Param.a_rad = a_rad

        Param.extrudeFlag = extrudeFlag
        Param.extrudeVal = extrudeVal
        Param.d = d
        Param.da = da
        Param.df = df
        Param.db = db
        Param.rg = rg
        Param.s = s
        Param.dr0 = dr0
        Param.pitch_r = pitch_r
        Param.pitchang_rad = pitchang_rad
        Param.pitchang_deg = pitchang_deg
        Param.sang_rad = sang_rad
        Param.sang_deg = sang_deg
        Param.lop = lop
        Param.calType = calType
        Param.RoundInt = RoundInt

        ' TempFile pairs the open writers with their paths. The merged file at eFilePath_ALL has
        ' no writer in it.
        TempFile.swFile_SP = swFile_SP
        TempFile.swFile_Line = swFile_Line
        TempFile.swFile_ARC = swFile_ARC
        TempFile.swFile_Log = swFile2
        TempFile.eFilePath_LINE = tmpPLPath
        TempFile.eFilePath_ARC = tmpPAPath
        TempFile.eFilePath_SP = tmpPSPath
        TempFile.eFilePath_ALL = tmpPPath


        ' Element 0 is the parameters and element 1 the file holder; MakeGear unpacks them in that
        ' order.
        tmp3(0) = Param
        tmp3(1) = TempFile

        VariableSet = tmp3
    End Function

    ''' <summary>
    ''' Builds one tooth at the origin, centred on the +x axis. It writes the SP rows for both
    ''' flanks, the tip and root ARC rows, and LINE rows in calType 0. It returns a 12-element
    ''' array, or Nothing when the flanks cross.
    ''' </summary>
    Function CalcGear(ByVal Param As Gear_ParamClass, ByVal TempFile As Gear_TempFileClass) As Object
        Dim ArcEndpoint1(1), ArcEndpoint2(1), ArcEndpoint3(1), ArcEndpoint4(1) As Double
        Dim linearray1(1), linearray2(1) As Gear_Point3DClass
        Dim calcpoint1, calcpoint2 As New Gear_Point3DClass
        Dim tmpArcAng As New Gear_ArcAngClass
        Dim points1(), points2() As Gear_Point3DClass
        Dim startang_rad, endang_rad, startang_deg, endang_deg As Double
        Dim i As Integer
        Dim radius1, radius2, angle2 As Double
        Dim rad2 As Double
        Dim cdx2, cdy2 As Double
        Dim thetaarray(3) As Double
        Dim sohen2 As Double
        Dim pfai As Double
        Dim theta, fai As Double

        Dim startgearposition As New Gear_Point3DClass
        Dim startgearpara As Double

        Dim logstr As String
        Dim outputarray(11) As Object

        Dim startpoint As New Gear_Point3DClass

        ' スプラインを作図
        logstr = "BSPLINE," + Param.lop.ToString
        TempFile.swFile_SP.WriteLine(logstr)

        ' The origin is the centre of every arc written here. The offset to a selected sketch
        ' point is added only at drawing time, in DrawGeo.
        startpoint.x = 0
        startpoint.y = 0

        '基準ピッチ円半径
        radius1 = Param.d / 2
        ' Logs the values at the pitch radius only; nothing computed there feeds the geometry.
        LogWrite1(radius1, Param.rg, TempFile.swFile_Log, "基準ピッチ円半径")
        ' Both types take pfai from the base circle, whose involute the flank points follow.
        thetaarray = GetTheta_fai(radius1, Param.rg)
        pfai = thetaarray(2)

        ' Before rotation the involute crosses the pitch circle at polar angle inv(a). Turning it
        ' by −startgearpara puts that crossing at −sang/2, and its mirror at +sang/2, so the tooth
        ' is s thick on the pitch circle. Example a=20°, z=20: 0.014904 + 0.078540 ≈ 0.093444 rad
        ' (≈ 5.354°).
        startgearpara = pfai + (Param.sang_rad / 2)

        Dim ang_s_deg As Double
        ang_s_deg = rad2deg(startgearpara)
        ' デバック用ログ
        TempFile.swFile_Log.WriteLine("回転角度," + ang_s_deg.ToString)

        ' Index 0 holds the start point on the base or root circle and index lop−1 the tip point.
        ReDim points1(Param.lop - 1)
        If Param.calType = 0 Then
            startgearposition = RotatePoint(Param.rg, 0, startgearpara * -1)
        Else
            ' GetTheta_fai(...)(2) is the involute's polar angle at the root radius, so this point
            ' sits at angle inv(α_root) − startgearpara on the root circle.
            startgearposition = RotatePoint(Param.df * 0.5, 0, GetTheta_fai(Param.df * 0.5, Param.rg)(2) - startgearpara)
        End If

        ' The first point lies on the start circle, either base or root, on the base-circle
        ' involute at that radius, and is rotated with the rest of the flank.
        points1(0) = SetPoint3DClass(startgearposition.x, startgearposition.y, 0)
        logstr = points1(0).x.ToString + "," + points1(0).y.ToString
        TempFile.swFile_SP.WriteLine(logstr)
        TempFile.swFile_Log.WriteLine("半径," + Param.rg.ToString + ",角度,0.0")
        radius1 = Param.da / 2
        LogWrite1(radius1, Param.rg, TempFile.swFile_Log, "歯先円半径")
        ' For each sample radius r, the pressure angle α comes from cos α = rg/r, written as
        ' atan(√(r²−rg²)/rg). theta = α + (tan α − α) = tan α is the involute parameter, which
        ' places the point at distance r and polar angle inv α before rotation.
        For i = 1 To Param.lop - 1
            ' The last point is set to exactly da/2 rather than start radius + pitch_r·(lop−1), so
            ' accumulated floating error cannot leave the tip off the tip circle.
            If i = Param.lop - 1 Then
                radius2 = Param.da / 2
            Else
                If Param.calType = 0 Then
                    ' Example calType 0, m=2, z=20: i=1 gives 18.794 + 0.356 ≈ 19.150.
                    radius2 = Param.rg + Param.pitch_r * i
                Else
                    radius2 = (Param.df * 0.5) + Param.pitch_r * i
                End If
            End If

            angle2 = Math.Atan((Math.Sqrt(radius2 ^ 2 - Param.rg ^ 2)) / Param.rg)
            rad2 = rad2deg(angle2)
            pfai = Math.Tan(angle2) - angle2
            sohen2 = rad2deg(pfai)


            theta = angle2 + pfai
            fai = rad2deg(theta)
            logstr = "半径," + radius2.ToString + ",角度," + rad2.ToString + "," + sohen2.ToString + "," + fai.ToString
            TempFile.swFile_Log.WriteLine(logstr)

            ' Involute of the base circle of radius rg at parameter theta; its distance from the
            ' origin is rg·√(1+theta²), which equals r.
            cdx2 = Param.rg * (Math.Cos(theta) + theta * Math.Sin(theta))
            cdy2 = Param.rg * (Math.Sin(theta) - theta * Math.Cos(theta))

            startgearposition = RotatePoint(cdx2, cdy2, startgearpara * -1)
            cdx2 = startgearposition.x
            cdy2 = startgearposition.y
            points1(i) = SetPoint3DClass(cdx2, cdy2, 0)
            logstr = cdx2.ToString + "," + cdy2.ToString
            TempFile.swFile_SP.WriteLine(logstr)
        Next i

        'ミラー'

        ReDim points2(Param.lop - 1)
        ' The upper flank is the lower one reflected across the x-axis and is written as a second
        ' BSPLINE block in the same order, start to tip.
        logstr = "BSPLINE," + Param.lop.ToString
        TempFile.swFile_SP.WriteLine(logstr)
        For i = 0 To Param.lop - 1
            cdx2 = points1(i).x
            cdy2 = points1(i).y
            startgearposition = YmirrPoint(cdx2, cdy2)
            cdx2 = startgearposition.x
            cdy2 = startgearposition.y
            points2(i) = SetPoint3DClass(cdx2, cdy2, 0)
            logstr = cdx2.ToString + "," + cdy2.ToString
            TempFile.swFile_SP.WriteLine(logstr)
        Next

        ' With increasing radius the lower flank turns counterclockwise and its mirror clockwise.
        ' If the lower tip point ends above the upper one, the flanks crossed inside the tip
        ' circle. The writers stay open here, and MakeGear closes them.
        If points1(Param.lop - 1).y > points2(Param.lop - 1).y Then
            CalcGear = Nothing
            Exit Function
        End If

        ' The tip arc ends are kept as raw coordinates so that CopyElement can rotate them for the
        ' other teeth.
        calcpoint1.x = points1(Param.lop - 1).x
        calcpoint1.y = points1(Param.lop - 1).y
        ArcEndpoint1(0) = points1(Param.lop - 1).x
        ArcEndpoint1(1) = points1(Param.lop - 1).y
        calcpoint2.x = points2(Param.lop - 1).x
        calcpoint2.y = points2(Param.lop - 1).y
        ArcEndpoint2(0) = points2(Param.lop - 1).x
        ArcEndpoint2(1) = points2(Param.lop - 1).y
        ' rot 1 measures counterclockwise from the lower tip to the upper tip, across the tooth.
        ' Example m=2, z=20, a=20°: the ends sit at about −1.81° and +1.81°, so start ≈ 358.19°
        ' and end ≈ 1.81°.
        tmpArcAng = SetArcAng(calcpoint1, calcpoint2, startpoint, 1)
        startang_rad = tmpArcAng.startAng
        startang_deg = rad2deg(startang_rad)
        endang_rad = tmpArcAng.endAng
        endang_deg = rad2deg(endang_rad)
        ' 点1-2間をアークで結ぶ
        logstr = "ARC," + startpoint.x.ToString + "," + startpoint.y.ToString + _
                 "," + (Param.da / 2).ToString + "," + startang_deg.ToString + _
                 "," + endang_deg.ToString()
        TempFile.swFile_ARC.WriteLine(logstr)

        ' The root arc runs from the previous tooth's upper flank start (points2(0) turned one
        ' pitch clockwise) counterclockwise to this tooth's lower flank start, spanning the gap.
        ' Example: +5.354° − 18° = −12.646°, so the arc goes from 347.354° to 354.646°, a 7.29°
        ' sweep.
        cdx2 = points2(0).x
        cdy2 = points2(0).y
        startgearposition = RotatePoint(cdx2, cdy2, Param.pitchang_rad * -1)
        ArcEndpoint3(0) = startgearposition.x
        ArcEndpoint3(1) = startgearposition.y
        calcpoint1.x = startgearposition.x
        calcpoint1.y = startgearposition.y
        calcpoint2.x = points1(0).x
        calcpoint2.y = points1(0).y
        ArcEndpoint4(0) = points1(0).x
        ArcEndpoint4(1) = points1(0).y
        tmpArcAng = SetArcAng(calcpoint1, calcpoint2, startpoint, 1)
        startang_rad = tmpArcAng.startAng
        startang_deg = rad2deg(startang_rad)
        endang_rad = tmpArcAng.endAng
        endang_deg = rad2deg(endang_rad)

        '1-2間をアークで結ぶ
        logstr = "ARC," + startpoint.x.ToString + "," + startpoint.y.ToString + _
                 "," + (Param.df / 2).ToString + "," + startang_deg.ToString + _
                 "," + endang_deg.ToString()

        ' Only the centre, radius and angles of ARC rows are used later, because SetElement
        ' rebuilds the ends from them. In calType 0 the ends therefore land at df/2 on the same
        ' rays as the root ends of the radial lines.
        TempFile.swFile_ARC.WriteLine(logstr)


        ' In calType 0 the lines run along the rays at ∓startgearpara from the root circle out to
        ' the flank starts on the base circle. In calType 1 the flanks already begin on the root
        ' circle, so no line is written and the LINE file stays empty.
        If Param.calType = 0 Then
            startgearposition = RotatePoint(Param.df / 2, 0, startgearpara * -1)
            linearray1(0) = startgearposition
            linearray1(1) = points1(0)
            logstr = "LINE," + startgearposition.x.ToString + "," + startgearposition.y.ToString + "," + points1(0).x.ToString + "," + points1(0).y.ToString
            TempFile.swFile_Line.WriteLine(logstr)

            startgearposition = RotatePoint(Param.df / 2, 0, startgearpara)
            linearray2(0) = startgearposition
            linearray2(1) = points2(0)
            logstr = "LINE," + startgearposition.x.ToString + "," + startgearposition.y.ToString + "," + points2(0).x.ToString + "," + points2(0).y.ToString
            TempFile.swFile_Line.WriteLine(logstr)

        End If

        ' Indexes match what MakeGear unpacks. Items 2–5 are the root arc's angles because that
        ' arc was computed last.
        outputarray(0) = points1
        outputarray(1) = points2
        outputarray(2) = startang_rad
        outputarray(3) = startang_deg
        outputarray(4) = endang_rad
        outputarray(5) = endang_deg
        outputarray(6) = linearray1
        outputarray(7) = linearray2
        outputarray(8) = ArcEndpoint1
        outputarray(9) = ArcEndpoint2
        outputarray(10) = ArcEndpoint3
        outputarray(11) = ArcEndpoint4

        CalcGear = outputarray
    End Function

    ''' <summary>
    ''' Appends z−1 copies of every first-tooth entity, the k-th turned counterclockwise by
    ''' k·pitchang about the origin. The parameters are passed ByVal by default, so the angles
    ''' assigned in here never reach the caller.
    ''' </summary>
    Sub CopyElement(Param As Gear_ParamClass, _
                    TempFile As Gear_TempFileClass, _
                    startang_rad As Double, _
                    startang_deg As Double, _
                    endang_rad As Double, _
                    endang_deg As Double, _
                    pointArray1() As Gear_Point3DClass, _
                    pointArray2() As Gear_Point3DClass, _
                    linearray1() As Gear_Point3DClass, _
                    linearray2() As Gear_Point3DClass, _
                    arcendpoint1() As Double, _
                    arcendpoint2() As Double, _
                    arcendpoint3() As Double, _
                    arcendpoint4() As Double)
        Dim i, j As Integer
        Dim np1, startPoint As New Gear_Point3DClass
        Dim radpitchang As Double
        Dim ll1, ll2 As Gear_Point3DClass
        Dim aap1, aap2 As Gear_Point3DClass
        Dim logstr As String
        Dim tmpArcAng As Gear_ArcAngClass
        Dim mlinearray1, mlinearray2 As Gear_Point3DClass

        startPoint.x = 0
        startPoint.y = 0

        ' Each pass writes two BSPLINE blocks, the lower flank and then the upper, each rotated
        ' point by point. This gives 2z spline blocks in all, counting the first tooth.
        For i = 1 To Param.z - 1
            radpitchang = Param.pitchang_rad * i
            '基準ピッチ線からの角度、回転角

            logstr = "BSPLINE," + Param.lop.ToString
            TempFile.swFile_SP.WriteLine(logstr)

            For j = 0 To Param.lop - 1
                np1 = RotatePoint(pointArray1(j).x, pointArray1(j).y, radpitchang)
                logstr = np1.x.ToString + "," + np1.y.ToString
                TempFile.swFile_SP.WriteLine(logstr)
            Next j

            logstr = "BSPLINE," + Param.lop.ToString
            TempFile.swFile_SP.WriteLine(logstr)

            For j = 0 To Param.lop - 1
                np1 = RotatePoint(pointArray2(j).x, pointArray2(j).y, radpitchang)
                logstr = np1.x.ToString + "," + np1.y.ToString
                TempFile.swFile_SP.WriteLine(logstr)
            Next j
        Next i

        ' Radial lines are copied only in calType 0, the only case in which CalcGear produced
        ' them.
        If Param.calType = 0 Then
            For i = 2 To Param.z
                radpitchang = Param.pitchang_rad * (i - 1)

                mlinearray1 = RotatePoint(linearray1(0).x, linearray1(0).y, radpitchang)
                mlinearray2 = RotatePoint(linearray1(1).x, linearray1(1).y, radpitchang)
                '基準ピッチ線からの角度、回転角
                logstr = "LINE," + mlinearray1.x.ToString + "," + mlinearray1.y.ToString + "," + mlinearray2.x.ToString + "," + mlinearray2.y.ToString
                TempFile.swFile_Line.WriteLine(logstr)

                mlinearray1 = RotatePoint(linearray2(0).x, linearray2(0).y, radpitchang)
                mlinearray2 = RotatePoint(linearray2(1).x, linearray2(1).y, radpitchang)
                logstr = "LINE," + mlinearray1.x.ToString + "," + mlinearray1.y.ToString + "," + mlinearray2.x.ToString + "," + mlinearray2.y.ToString
                TempFile.swFile_Line.WriteLine(logstr)
            Next i
        End If

        ' Tip arc angles are recomputed by SetArcAng from the rotated end points, so their wrap at
        ' 0°/360° is handled per tooth. Example: the second tooth's tip arc runs from about 16.19°
        ' to 19.81°.
        For i = 2 To Param.z
            radpitchang = Param.pitchang_rad * (i - 1)
            '基準ピッチ線からの角度、回転角
            aap1 = RotatePoint(arcendpoint1(0), arcendpoint1(1), radpitchang)
            aap2 = RotatePoint(arcendpoint2(0), arcendpoint2(1), radpitchang)
            tmpArcAng = SetArcAng(aap1, aap2, startPoint, 1)
            startang_rad = tmpArcAng.startAng
            startang_deg = rad2deg(startang_rad)
            endang_rad = tmpArcAng.endAng
            endang_deg = rad2deg(endang_rad)
            logstr = "ARC," + startPoint.x.ToString + "," + startPoint.y.ToString + _
                     "," + (Param.da / 2).ToString + "," + startang_deg.ToString + _
                     "," + endang_deg.ToString()
            TempFile.swFile_ARC.WriteLine(logstr)
        Next i

        ' Root arcs are handled the same way at radius df/2, from the rotated previous-tooth end
        ' to the rotated lower-flank start.
        For i = 2 To Param.z
            radpitchang = Param.pitchang_rad * (i - 1)

            ll1 = RotatePoint(arcendpoint3(0), arcendpoint3(1), radpitchang)
            ll2 = RotatePoint(arcendpoint4(0), arcendpoint4(1), radpitchang)

            tmpArcAng = SetArcAng(ll1, ll2, startPoint, 1)
            startang_rad = tmpArcAng.startAng
            startang_deg = rad2deg(startang_rad)
            endang_rad = tmpArcAng.endAng
            endang_deg = rad2deg(endang_rad)

            '1-2間をアークで結ぶ
            logstr = "ARC," + startPoint.x.ToString + "," + startPoint.y.ToString + _
                     "," + (Param.df / 2).ToString + "," + startang_deg.ToString + _
                     "," + endang_deg.ToString()

            TempFile.swFile_ARC.WriteLine(logstr)
        Next i

    End Sub

    ''' <summary>
    ''' Reads the placement point, draws the merged file into a sketch and rebuilds. On success it
    ''' reopens the new sketch and adds concentric and coradial relations to the root and tip arcs,
    ''' plus the optional dimensions and fixed relation. It returns {drawing code, relation codes}.
    ''' </summary>
    Function DrawMain(ByVal iswApp As SldWorks, _
                      ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, _
                      ByVal FormMe As System.Windows.Forms.Form, _
                      ByVal Param As Gear_ParamClass, _
                      ByVal TempFile As Gear_TempFileClass, _
                      ByVal startang_rad As Double, _
                      ByVal startang_deg As Double, _
                      ByVal endang_rad As Double, _
                      ByVal endang_deg As Double, _
                      ByVal pointArray1() As Gear_Point3DClass, _
                      ByVal pointArray2() As Gear_Point3DClass, _
                      ByVal linearray1() As Gear_Point3DClass, _
                      ByVal linearray2() As Gear_Point3DClass, _
                      ByVal arcendpoint1() As Double, _
                      ByVal arcendpoint2() As Double, _
                      ByVal arcendpoint3() As Double, _
                      ByVal arcendpoint4() As Double, _
                      ByVal SetRelationsFlag1 As Integer, _
                      ByVal SetRelationsFlag2 As Integer) As Object

        Dim swFeature As SolidWorks.Interop.sldworks.Feature
        Dim er, concentric_da, concentric_df, coradial_df, coradial_da As Integer
        Dim Ret(1) As Object
        Dim arrays() As Integer
        Dim gearcenterpoint As New Gear_Point3DClass


        ' Must be read before drawing, because DrawGeo and the relation helpers clear and change
        ' the selection.
        gearcenterpoint = SetStartPoint(swModel)

        er = DrawGearSketch(FormMe, Param, TempFile, startang_rad, startang_deg, endang_rad, endang_deg, pointArray1, pointArray2, linearray1, linearray2, arcendpoint1, arcendpoint2, arcendpoint3, arcendpoint4, swModel, gearcenterpoint)

        swModel.ForceRebuild3(True)

        '
        ' スケッチの円外径を拘束する
        '

        If er < 0 Then
            ' Ret(1) stays Nothing here, and MakeGear turns the negative code into -3.
            Ret(0) = er
            DrawMain = Ret
            Exit Function
        End If

        Dim swModelDocExt As SolidWorks.Interop.sldworks.ModelDocExtension
        swModelDocExt = swModel.Extension
        'indexからsketchの名前を取得
        swFeature = swModelDocExt.GetLastFeatureAdded

        ' Selecting the feature just added and calling EditSketch reopens the drawn sketch, so
        ' GetActiveSketch in the helpers below returns it.
        swFeature.Select(False)

        swModel.EditSketch()
        ' Each helper returns 0, or its own code when no sketch is active (2 for SetConcentric, 1
        ' for SetCoradial). Radii are given in millimetres and matched within Tol1.
        concentric_df = SetConcentric(swModel, Param.df * 0.5)
        concentric_da = SetConcentric(swModel, Param.da * 0.5)
        coradial_df = SetCoradial(swModel, Param.df * 0.5)
        coradial_da = SetCoradial(swModel, Param.da * 0.5)

        ' Text positions in millimetres: the pitch dimension to the left at −d/4, the root to the
        ' right at df/4, and the tip up and to the right at (df/4, df/4).
        If SetRelationsFlag1 = 1 Then
            SetDiameterDimension(iswApp, swModel, Param.d * 0.5, Param.d * -0.25, 0)
            SetDiameterDimension(iswApp, swModel, Param.df * 0.5, Param.df * 0.25, 0)
            SetDiameterDimension(iswApp, swModel, Param.da * 0.5, Param.df * 0.25, Param.df * 0.25)
        End If
        '
        If SetRelationsFlag2 = 1 Then
            SetFixed(swModel)
        End If
        '
        arrays = {concentric_df, concentric_da, coradial_df, coradial_da}
        ' Order of the codes: root concentric, tip concentric, root coradial, tip coradial.
        Ret(0) = er
        Ret(1) = arrays
        DrawMain = Ret
    End Function


    ''' <summary>
    ''' Selects every segment of the active sketch, including the construction pitch circle, and
    ''' adds a fixed relation to them all at once. It returns 4 when no sketch is active and 0
    ''' otherwise.
    ''' </summary>
    Function SetFixed(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2) As Integer
        Dim sksegment1 As Object
        Dim i, sksegmentcnt As Integer
        Dim swsketch As SolidWorks.Interop.sldworks.Sketch
        Dim skseg As SolidWorks.Interop.sldworks.SketchSegment

        swModel.ClearSelection2(True)

        swsketch = swModel.GetActiveSketch

        If swsketch Is Nothing Then
            SetFixed = 4
            Exit Function
        Else
            sksegment1 = swsketch.GetSketchSegments
            ' Segments are walked from index 0 to UBound.
            sksegmentcnt = UBound(sksegment1)

            swModel.ClearSelection2(True)

            For i = 0 To sksegmentcnt

                skseg = sksegment1(i)

                ' Select(True) appends to the selection, so all segments end up selected together
                ' for the single constraint call.
                skseg.Select(True)
            Next i

            swModel.SketchAddConstraints("sgFIXED")
        End If

        SetFixed = 0
    End Function

    '/// 寸法を拘束する
    '

    Function SetDiameterDimension(iswApp As SldWorks, ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, r1 As Double, dimx As Double, dimy As Double) As Integer
        '

        Dim radius1 As Double

        ' Selects the first arc whose radius, converted from metres to millimetres, lies within
        ' Tol1 of r1, then adds a diameter dimension with its text at (dimx, dimy) mm. It returns
        ' 3, before touching any preference, when no sketch is active.
        Dim sksegment1 As Object
        Dim i, sksegmentcnt As Integer
        Dim swsketch As SolidWorks.Interop.sldworks.Sketch

        Dim skseg As SolidWorks.Interop.sldworks.SketchSegment
        Dim sgtype As Integer
        Dim swskarc As SolidWorks.Interop.sldworks.SketchArc


        swModel.ClearSelection2(True)

        swsketch = swModel.GetActiveSketch

        If swsketch Is Nothing Then
            Return 3
        Else
            sksegment1 = swsketch.GetSketchSegments
            sksegmentcnt = UBound(sksegment1)

            swModel.ClearSelection2(True)

            For i = 0 To sksegmentcnt

                skseg = sksegment1(i)

                sgtype = skseg.GetType

                If sgtype = 1 Then

                    swskarc = skseg

                    ' GetRadius returns metres; ×1000 compares in millimetres, so a 20 mm pitch
                    ' circle reads 20.
                    radius1 = swskarc.GetRadius * 1000
                    If Math.Abs(radius1 - r1) < Tol1 Then

                        skseg.Select(True)

                        Exit For
                    End If
                End If
            Next i
        End If

        ' With swInputDimValOnCreate off, AddDiameterDimension does not stop to ask for a value.
        ' The toggle is set back on afterwards whatever its earlier state was.
        iswApp.SetUserPreferenceToggle(swUserPreferenceToggle_e.swInputDimValOnCreate, False)

        ' The text location is converted to metres; the dimension attaches to whatever is
        ' selected.
        swModel.AddDiameterDimension(dimx * Tol1, dimy * Tol1, 0)

        swModel.ClearSelection2(True)

        iswApp.SetUserPreferenceToggle(swUserPreferenceToggle_e.swInputDimValOnCreate, True)

        Return 0
    End Function

    '/// 円外径を拘束する
    '

    Function SetConcentric(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, r1 As Double) As Integer
        ' Selects the sketch origin point, then the first arc of radius r1 mm, and adds a
        ' concentric relation between them. It returns 2 when no sketch is active and 0 otherwise.
        Dim radius1 As Double

        Dim sksegment1 As Object
        Dim i, sksegmentcnt As Integer
        Dim swsketch As SolidWorks.Interop.sldworks.Sketch

        Dim skseg As SolidWorks.Interop.sldworks.SketchSegment
        Dim sgtype As Integer
        Dim blineinto As Boolean
        Dim swskarc As SolidWorks.Interop.sldworks.SketchArc

        swModel.ClearSelection2(True)

        swsketch = swModel.GetActiveSketch

        If swsketch Is Nothing Then
            SetConcentric = 2
            Exit Function
        Else
            sksegment1 = swsketch.GetSketchSegments
            sksegmentcnt = UBound(sksegment1)

            swModel.ClearSelection2(True)

            ' The origin point is looked up first by its Japanese-language name and then by its
            ' English one.
            blineinto = swModel.Extension.SelectByID2("Point1@原点", "EXTSKETCHPOINT", 0, 0, 0, True, 0, Nothing, 0)
            If blineinto = False Then
                blineinto = swModel.Extension.SelectByID2("Point1@Origin", "EXTSKETCHPOINT", 0, 0, 0, True, 0, Nothing, 0)
            End If

            For i = 0 To sksegmentcnt

                skseg = sksegment1(i)

                sgtype = skseg.GetType

                If sgtype = 1 Then

                    swskarc = skseg

                    radius1 = swskarc.GetRadius * 1000
                    If Math.Abs(radius1 - r1) < Tol1 Then

                        skseg.Select(True)

                        ' Only one arc per radius is made concentric. SetCoradial then ties the
                        ' remaining arcs of that radius to it.
                        Exit For
                    End If
                End If
            Next i

            swModel.SketchAddConstraints("sgCONCENTRIC")
        End If

        SetConcentric = 0
    End Function

    '/// 円外径を拘束する
    '

    Function SetCoradial(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, r1 As Double) As Integer
        ' Sets every arc within Tol1 of r1 mm to exactly r1, selects them all and adds one
        ' coradial relation, so all tip arcs (or all root arcs) share one centre and radius. It
        ' returns 1 when no sketch is active.
        Dim sksegment1 As Object
        Dim i, sksegmentcnt As Integer
        Dim swsketch As SolidWorks.Interop.sldworks.Sketch

        Dim skseg As SolidWorks.Interop.sldworks.SketchSegment
        Dim sgtype As Integer
        Dim swskarc As SolidWorks.Interop.sldworks.SketchArc

        Dim radius1 As Double

        swModel.ClearSelection2(True)

        swsketch = swModel.GetActiveSketch

        If swsketch Is Nothing Then
            SetCoradial = 1
            Exit Function
        Else
            sksegment1 = swsketch.GetSketchSegments
            sksegmentcnt = UBound(sksegment1)

            For i = 0 To sksegmentcnt

                skseg = sksegment1(i)

                sgtype = skseg.GetType

                If sgtype = 1 Then

                    swskarc = skseg
                    radius1 = swskarc.GetRadius * 1000

                    If Math.Abs(radius1 - r1) < Tol1 Then
                        ' Example: an arc read as 22.0000004 mm is within Tol1 of 22 and is set to
                        ' exactly 0.022 m before being selected.
                        swskarc.SetRadius(r1 * Tol1)
                        skseg.Select(True)
                    End If

                End If


            Next i
            swModel.SketchAddConstraints("sgCORADIAL")


        End If

        SetCoradial = 0
        '
    End Function

    ''' <summary>
    ''' Extrudes the current sketch by |extrudeVal| mm, converted to metres. Positive and negative
    ''' values call FeatureExtrusion2 with the same arguments except the third flag, which is set
    ''' only for negative depths.
    ''' </summary>
    Sub ExtrudeSketch(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, extrudeVal As Double)
        Dim swFeatMgr As SolidWorks.Interop.sldworks.FeatureManager

        swFeatMgr = swModel.FeatureManager

        If extrudeVal > 0 Then
            swFeatMgr.FeatureExtrusion2(True, _
                                                 False, _
                                                 False, _
                                                 0, _
                                                 0, _
                                                 extrudeVal * Tol1, _
                                                 0.01, _
                                                 False, _
                                                 False, _
                                                 False, _
                                                 False, _
                                                 0.0, _
                                                 0.0, _
                                                 False, _
                                                 False, False, False, True, True, True, 0, 0.0, False)
        Else
            extrudeVal = Math.Abs(extrudeVal)
            swFeatMgr.FeatureExtrusion2(True, _
                                                 False, _
                                                 True, _
                                                 0, _
                                                 0, _
                                                 extrudeVal * Tol1, _
                                                 0.01, _
                                                 False, _
                                                 False, _
                                                 False, _
                                                 False, _
                                                 0.0, _
                                                 0.0, _
                                                 False, _
                                                 False, False, False, True, True, True, 0, 0.0, False)
        End If
    End Sub
#Region "2次元CSV データをスプラインに変換するルーチン"
    ''// 2次元CSVのデータを読み込む

    Function ReadEntList(ByVal ListName As String) As String()
        ' Reads the merged CSV (code page 932, the same Shift_JIS the writers use) into one string
        ' per record. For an empty file it returns Nothing, because FileArray starts erased and
        ' grows by one element per record.
        Dim sw1 As New Microsoft.VisualBasic.FileIO.TextFieldParser(ListName, System.Text.Encoding.GetEncoding(932))
        Dim rec As String
        Dim fields As String()
        Dim FileArray() As String
        Dim RecCount As Integer
        Dim Entity As String

        With sw1
            .TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            .Delimiters = New String() {","}
            .HasFieldsEnclosedInQuotes = True
            .TrimWhiteSpace = False

            ' Starting at −1 makes the first ReDim Preserve create index 0.
            RecCount = -1

            Erase FileArray
            Entity = ""

            Do Until .EndOfData

                fields = .ReadFields()
                rec = ""
                Entity = fields(0)

                ' Each record is rebuilt with only the fields SetElement reads. A BSPLINE header
                ' is followed by its count of two-field point rows.
                Select Case Entity
                    Case "ARC"
                        rec = fields(0) + "," + fields(1) + "," + fields(2) + "," + fields(3) + "," + fields(4) + "," + fields(5)
                    Case "LINE"
                        rec = fields(0) + "," + fields(1) + "," + fields(2) + "," + fields(3) + "," + fields(4)
                    Case "BSPLINE"
                        rec = fields(0) + "," + fields(1)
                    Case Else
                        ' Point rows inside a BSPLINE block fall here and keep their x and y
                        ' fields.
                        rec = fields(0) + "," + fields(1)

                End Select

                RecCount = RecCount + 1
                ReDim Preserve FileArray(RecCount)
                FileArray(RecCount) = rec

            Loop
            Call .Close()
        End With
        Return FileArray

    End Function

    ''' <summary>
    ''' Rotates (x, y) counterclockwise about the origin by rang radians; callers pass negative
    ''' angles to turn clockwise. Example: (22, 0) turned by π/2 gives about (0, 22).
    ''' </summary>
    Function RotatePoint(ByVal x As Double, ByVal y As Double, ByVal rang As Double) As Gear_Point3DClass
        Dim tmpPoint As New Gear_Point3DClass
        tmpPoint.x = x * Math.Cos(rang) - y * Math.Sin(rang)
        tmpPoint.y = x * Math.Sin(rang) + y * Math.Cos(rang)

        Return tmpPoint


    End Function

    ''// 二点の角度を求める
    '

    Function CalcAng(ByVal v0 As Gear_Point3DClass, ByVal v1 As Gear_Point3DClass) As Double
        Dim s0 As Double
        Dim inpro As Double
        Dim v0Leng As Double
        Dim v1Leng As Double
        Dim cosTheta As Double


        ' The unsigned angle between two vectors from the origin, in 0..π, via the arccosine of
        ' the normalised dot product. Example: (1,0) and (0,1) give π/2. A zero-length vector
        ' gives 0/0 = NaN, and so does floating error that pushes cosTheta slightly past ±1.
        inpro = inner_product(v0, v1)

        v0Leng = vecLeng(v0)
        v1Leng = vecLeng(v1)

        cosTheta = inpro / (v0Leng * v1Leng)

        s0 = Math.Acos(cosTheta)

        Return s0
    End Function

    ''// 内積

    Function inner_product(ByVal v0 As Gear_Point3DClass, ByVal v1 As Gear_Point3DClass) As Double
        Dim s0 As Double

        ' Uses only x and y; z is ignored.
        s0 = v0.x * v1.x + v0.y * v1.y

        Return s0
    End Function

    ''// ベクトルの長さ
    '

    Function vecLeng(ByVal v0 As Gear_Point3DClass) As Double
        Dim s0 As Double
        ' Length in the xy-plane only.
        s0 = Math.Sqrt(v0.x ^ 2 + v0.y ^ 2)

        Return s0
    End Function

    ''// DEG->RAD変換
    '

    Function deg2rad(ByVal deg As Double) As Double
        ' Example: 180 → π, 20 → ≈0.349066.
        deg2rad = deg / 180 * Math.PI
    End Function

    ''// RAD->DEG変換
    '

    Function rad2deg(ByVal rad As Double) As Double
        ' Example: 0.093444 → ≈5.354.
        rad2deg = rad / Math.PI * 180
    End Function
    ''// 二点間の距離を求める
    '

    Function getdistance(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As Double
        ' Plain Euclidean distance in the plane.
        getdistance = Math.Sqrt((x1 - x0) ^ 2 + (y1 - y0) ^ 2)

    End Function

    ''' <summary>
    ''' Negates y, reflecting the point across the x-axis. Example: (19.1, −1.2) becomes (19.1,
    ''' 1.2).
    ''' </summary>
    Function YmirrPoint(ByVal x As Double, ByVal y As Double) As Gear_Point3DClass
        Dim tmpPoint As New Gear_Point3DClass
        tmpPoint.x = x
        tmpPoint.y = y * -1

        Return tmpPoint
    End Function


    ''' <summary>
    ''' Finds the polar angles of p1 and p2 around cp in [0, 2π) and the sweep between them. rot 2
    ''' measures clockwise from start to end and any other value counterclockwise; every caller in
    ''' this module passes 1.
    ''' </summary>
    Function SetArcAng(ByVal p1 As Gear_Point3DClass, _
                       ByVal p2 As Gear_Point3DClass, _
                       ByVal cp As Gear_Point3DClass, _
                       ByVal rot As Integer) As Gear_ArcAngClass
        Dim p1Tmp As New Gear_Point3DClass
        Dim p2Tmp As New Gear_Point3DClass
        Dim startang As Double
        Dim endang As Double
        Dim sweepang As Double
        Dim angle1 As Double
        Dim tmpArcAng As New Gear_ArcAngClass

        p1Tmp.x = p1.x - cp.x
        p1Tmp.y = p1.y - cp.y
        p2Tmp.x = p2.x - cp.x
        p2Tmp.y = p2.y - cp.y

        ' On the vertical line through cp, y > 0 gives π/2. y ≤ 0, including p on cp itself, gives
        ' 3π/2.
        If p1Tmp.x = 0 Then  'X0 = 0の場合はゼロ除算になるので回避
            If p1Tmp.y > 0 Then
                startang = Math.PI / 2
            Else
                startang = Math.PI / 2 * 3
            End If
        Else
            ' Atan alone spans only (−π/2, π/2), so the sign of x picks the quadrant. (−1,1): atan
            ' = −π/4, x<0 gives 3π/4. (1,−1) gives 7π/4. (−1,−1): atan = π/4, x<0 gives 5π/4.
            startang = Math.Atan(p1Tmp.y / p1Tmp.x)
            If startang = 0 And p1Tmp.x < 0 Then
                angle1 = Math.PI
            End If
            If startang = 0 And p1Tmp.x >= 0 Then
                angle1 = 0
            End If
            If startang > 0 And startang < Math.PI / 2 Then
                If p1Tmp.x < 0 Then
                    angle1 = startang + Math.PI
                Else
                    angle1 = startang
                End If
            End If
            If startang < 0 Then
                If p1Tmp.x > 0 Then
                    angle1 = (Math.PI * 2) + startang
                Else
                    angle1 = Math.PI + startang
                End If
            End If
            ' angle1 is shared by both points, but Atan never reaches ±π/2, so one of the branches
            ' above always assigns it before this line.
            startang = angle1
        End If

        If p2Tmp.x = 0 Then  'X1 = 0の場合はゼロ除算になるので回避
            If p2Tmp.y > 0 Then
                endang = Math.PI / 2
            Else
                endang = Math.PI / 2 * 3
            End If
        Else
            endang = Math.Atan(p2Tmp.y / p2Tmp.x)
            If endang = 0 And p2Tmp.x < 0 Then
                angle1 = Math.PI
            End If
            If endang = 0 And p2Tmp.x >= 0 Then
                angle1 = 0
            End If
            If endang > 0 And endang < Math.PI / 2 Then
                If p2Tmp.x < 0 Then
                    angle1 = endang + Math.PI
                Else
                    angle1 = endang
                End If
            End If
            If endang < 0 Then
                If p2Tmp.x > 0 Then
                    angle1 = (Math.PI * 2) + endang
                Else
                    angle1 = Math.PI + endang
                End If
            End If
            endang = angle1
        End If

        ' Counterclockwise example: start 358.19°, end 1.81°; start > end, so sweep = 360 − 358.19
        ' + 1.81 = 3.62°. Without wrap, start 10°, end 30° gives 20°.
        If rot = 2 Then
            If startang > endang Then
                sweepang = startang - endang
            Else
                sweepang = startang - (endang - (Math.PI * 2))
            End If
        Else
            If startang > endang Then
                sweepang = (Math.PI * 2) - startang + endang
            Else
                sweepang = endang - startang
            End If
        End If

        tmpArcAng.startAng = startang
        tmpArcAng.endAng = endang
        tmpArcAng.sweepAng = sweepang

        SetArcAng = tmpArcAng
    End Function


    ''' <summary>
    ''' Writes one log row for radius r: the pressure angle, the involute angle, the involute point
    ''' and its distance from the origin. For r ≥ rg the distance equals r, which makes the row a
    ''' cross-check; for r &lt; rg the values are NaN.
    ''' </summary>
    Sub LogWrite1(ByVal r As Double, ByVal rg As Double, ByVal swFile2 As StreamWriter, ByVal s0 As String)
        Dim w1(3) As Double
        Dim cp, cp2, cdx2, cdy2, deldistancepoint, ang_r As Double
        Dim pfai As Double
        Dim sohen1 As Double
        Dim theta As Double

        w1 = GetTheta_fai(r, rg)
        cp2 = w1(0)
        cp = w1(1)
        pfai = w1(2)
        sohen1 = w1(3)
        theta = cp2 + pfai
        ang_r = rad2deg(theta)
        cdx2 = rg * (Math.Cos(theta) + theta * Math.Sin(theta))
        cdy2 = rg * (Math.Sin(theta) - theta * Math.Cos(theta))
        deldistancepoint = getdistance(0, 0, cdx2, cdy2)
        swFile2.WriteLine(s0 + "," + r.ToString + ",角度," + cp.ToString + "," + sohen1.ToString + ",X," + cdx2.ToString + ",Y," + cdy2.ToString + "," + ang_r.ToString + ",距離," + deldistancepoint.ToString)
    End Sub

    ''' <summary>
    ''' Returns [α rad, α deg, inv α rad, inv α deg], where α is the pressure angle at radius r (cos
    ''' α = rg/r) and inv α = tan α − α. Example: r=20, rg≈18.794 gives α=20° and inv α≈0.014904 rad
    ''' (≈0.854°). r = rg gives zeros, and r &lt; rg gives NaN.
    ''' </summary>
    Function GetTheta_fai(ByVal r As Double, ByVal rg As Double) As Double()
        Dim theta1(3) As Double
        Dim cp, sohen1 As Double
        Dim pfai As Double

        'r=円半径 rg=基礎円半径

        theta1(0) = Math.Atan((Math.Sqrt(r ^ 2 - rg ^ 2)) / rg)
        cp = rad2deg(theta1(0))
        ' インボリュート関数
        pfai = Math.Tan(theta1(0)) - theta1(0)
        sohen1 = rad2deg(pfai)

        theta1(1) = cp
        theta1(2) = pfai
        theta1(3) = sohen1

        GetTheta_fai = theta1

    End Function

    ''' <summary>
    ''' Each call allocates a new point, so arrays filled from it never share instances.
    ''' </summary>
    Function SetPoint3DClass(ByVal x As Double, _
                             ByVal y As Double, _
                             ByVal z As Double) As Gear_Point3DClass
        Dim tmpPoint As New Gear_Point3DClass
        tmpPoint.x = x
        tmpPoint.y = y
        tmpPoint.z = z

        SetPoint3DClass = tmpPoint
    End Function

    ''' <summary>
    ''' Writes the LINE, ARC and SP rows, in that order, into the merged file, so DrawGeo draws
    ''' lines first, then arcs, then splines. If the LINE file does not exist, the merged file is
    ''' created empty.
    ''' </summary>
    Sub mergeFile(ByVal TempFile As Gear_TempFileClass)
        Dim sr_index As Integer = 0
        Dim logstr As String
        Dim sr As StreamReader
        Dim sw2 As New StreamWriter(TempFile.eFilePath_ALL, False, System.Text.Encoding.GetEncoding("Shift_JIS"))
        If File.Exists(TempFile.eFilePath_LINE) Then
            sr = New StreamReader(TempFile.eFilePath_LINE, System.Text.Encoding.Default)
            logstr = ""
            Do While logstr IsNot Nothing
                logstr = sr.ReadLine
                If logstr Is Nothing Then
                    sr.Close()
                    sr_index = sr_index + 1
                    Select Case sr_index
                        Case 1
                            ' The next file's first line is read in the same pass, so an empty
                            ' LINE file (calType 1) moves straight on to the ARC rows without
                            ' ending the loop.
                            sr = New StreamReader(TempFile.eFilePath_ARC, System.Text.Encoding.Default)
                            logstr = sr.ReadLine
                        Case 2
                            sr = New StreamReader(TempFile.eFilePath_SP, System.Text.Encoding.Default)
                            logstr = sr.ReadLine
                        ' After the SP file is used up the loop exits here, before the Nothing
                        ' line would be written.
                        Case Else
                            Exit Do
                    End Select
                End If
                sw2.WriteLine(logstr)
            Loop
        End If
        sw2.Close()
    End Sub

    ''' <summary>
    ''' Shows a wait cursor while the merged file is read and drawn; DoEvents lets the form repaint
    ''' the cursor change. StartPoint serves both as the offset for every entity and as the centre
    ''' of the pitch circle.
    ''' </summary>
    Function DrawGearSketch(ByVal FormMe As System.Windows.Forms.Form, _
                            ByVal Param As Gear_ParamClass, _
                            ByVal TempFile As Gear_TempFileClass, _
                            ByVal startang_rad As Double, _
                            ByVal startang_deg As Double, _
                            ByVal endang_rad As Double, _
                            ByVal endang_deg As Double, _
                            ByVal pointArray1() As Gear_Point3DClass, _
                            ByVal pointArray2() As Gear_Point3DClass, _
                            ByVal linearray1() As Gear_Point3DClass, _
                            ByVal linearray2() As Gear_Point3DClass, _
                            ByVal arcendpoint1() As Double, _
                            ByVal arcendpoint2() As Double, _
                            ByVal arcendpoint3() As Double, _
                            ByVal arcendpoint4() As Double, _
                            ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, _
                            ByVal StartPoint As Gear_Point3DClass) As Integer

        Dim Retcode As Integer

        '１行ずつ
        FormMe.Cursor = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        Dim tmpar() As String
        tmpar = ReadEntList(TempFile.eFilePath_ALL)

        Retcode = DrawGeo(tmpar, swModel, StartPoint, Param.RoundInt, Param, StartPoint)
        FormMe.Cursor = Cursors.Default
        System.Windows.Forms.Application.DoEvents()

        Return Retcode

    End Function

    ''' <summary>
    ''' Turns the records into sketch entities offset by sp. It returns 0 when drawn, or when there
    ''' was nothing to draw; −2 when the active sketch already has segments; −1 when no sketch is
    ''' active during drawing.
    ''' </summary>
    Function DrawGeo(ByVal LineArray() As String, _
                     ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, _
                     ByVal sp As Gear_Point3DClass, _
                     ByVal RoundInt As Integer, _
                     ByVal Param As Gear_ParamClass, _
                     ByVal StartPoint As Gear_Point3DClass) As Integer

        Dim arcstartp As Short
        Dim dxf() As Gear_GeoSetClass
        Dim EntityType, i, J, lop As Integer
        Dim pointarray() As Gear_Point3DClass
        Dim centerpoint As New Gear_Point3DClass
        Dim s0, s1 As Gear_Point3DClass
        Dim flag As Boolean
        Dim er As Integer

        Dim swsketch As SolidWorks.Interop.sldworks.Sketch
        Dim swskmanager As SolidWorks.Interop.sldworks.SketchManager

        er = 0

        If LineArray IsNot Nothing Then
            dxf = SetElement(LineArray, RoundInt)
            '
            swskmanager = swModel.SketchManager
            ' With no sketch open, InsertSketch2 starts one. If none opens, the check inside the
            ' loop shows the missing-plane message and returns −1.
            If swskmanager.ActiveSketch Is Nothing Then
                swModel.InsertSketch2(True)
            Else
                flag = CheckSketch(swModel)
                If Not flag Then
                    MessageBox.Show("スケッチ内に既存要素があるため作図は中止します！", "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    er = -2
                    Return er
                End If
            End If
            ' SetAddToDB(True) adds the entities directly to the model instead of through
            ' interactive snapping. It is switched off again after the loop.
            swModel.SetAddToDB(True)

            ' The pitch circle goes in first as construction geometry. SetDiameterDimension later
            ' finds it by radius d/2. Its radius differs from da/2 by m and from df/2 by 1.25m, so the
            ' radius matches in SetCoradial and SetConcentric never pick it for any module above Tol1.
            DrawPitchCir(swModel, Param.d, StartPoint)

            For i = 0 To UBound(dxf)
                EntityType = dxf(i).EntityType
                pointarray = Nothing
                s0 = New Gear_Point3DClass
                s1 = New Gear_Point3DClass
                swsketch = swModel.GetActiveSketch()
                If swsketch Is Nothing Then
                    MessageBox.Show("平面が選択されていません！", "平歯車作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    Return -1
                End If
                Select Case EntityType
                    ' Type 1 comes from SetLine: the offset is added in millimetres, then the
                    ' result is converted to metres.
                    Case 1
                        s0.x = (sp.x + dxf(i).StartPoint.x) * Tol1
                        s0.y = (sp.y + dxf(i).StartPoint.y) * Tol1
                        s1.x = (sp.x + dxf(i).EndPoint.x) * Tol1
                        s1.y = (sp.y + dxf(i).EndPoint.y) * Tol1
                        swskmanager.CreateLine(s0.x, s0.y, 0, s1.x, s1.y, 0)

                    ' Type 2 comes from SetArc2. Direction 1 draws counterclockwise from start to
                    ' end, matching the counterclockwise angles SetArcAng produced.
                    Case 2
                        centerpoint.x = sp.x + dxf(i).CenterPoint.x
                        centerpoint.y = sp.y + dxf(i).CenterPoint.y

                        s0.x = sp.x + dxf(i).StartPoint.x
                        s0.y = sp.y + dxf(i).StartPoint.y

                        s1.x = sp.x + dxf(i).EndPoint.x
                        s1.y = sp.y + dxf(i).EndPoint.y

                        arcstartp = 1

                        swskmanager.CreateArc(centerpoint.x * Tol1, centerpoint.y * Tol1, 0, s0.x * Tol1, s0.y * Tol1, 0, s1.x * Tol1, s1.y * Tol1, 0, arcstartp)
                        ' 取得したスケッチにArc要素を追加

                    Case 3

                        ' Type 3 comes from SetSpline; its n points are copied and then offset and
                        ' scaled in Make2DsketchSpline.
                        lop = dxf(i).n
                        ReDim Preserve pointarray(lop - 1)
                        For J = 0 To lop - 1

                            pointarray(J) = dxf(i).SplinePoint(J)

                        Next

                        Make2DsketchSpline(pointarray, swModel, swskmanager, sp)
                End Select
            Next i
            swModel.SetAddToDB(False)
        End If

        Return er

    End Function

    ''' <summary>
    ''' The parameter r receives a diameter, so the circle's radius is r/2. Example: d=40 gives a 20
    ''' mm circle, passed as 0.02 m, centred on sp and marked as construction geometry.
    ''' </summary>
    Function DrawPitchCir(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, _
                          ByVal r As Double, _
                          ByVal sp As Gear_Point3DClass) As Integer
        Dim startp1 As New Gear_Point3DClass
        startp1.x = sp.x
        startp1.y = sp.y

        Dim swskmanager As SolidWorks.Interop.sldworks.SketchManager
        Dim sg As SolidWorks.Interop.sldworks.SketchSegment
        swskmanager = swModel.SketchManager
        sg = swskmanager.CreateCircle(startp1.x * Tol1, startp1.y * Tol1, 0, (r * 0.5) * Tol1, 0, 0)
        ' With no active sketch nothing is drawn; DrawGeo's check then returns -1.
        If sg IsNot Nothing Then sg.ConstructionGeometry = True
        Return 0
    End Function

    ''' <summary>
    ''' True means drawing may go ahead: the active sketch has no segments, or reading them raised
    ''' an exception (as with no active sketch). False means existing geometry was found.
    ''' </summary>
    Function CheckSketch(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2) As Boolean
        Dim swSketch As SolidWorks.Interop.sldworks.Sketch
        Dim sg As Object
        swSketch = swModel.GetActiveSketch()
        Try
            sg = swSketch.GetSketchSegments
            If sg Is Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Converts merged records into Gear_GeoSetClass items in file order. LINE coordinates are
    ''' rounded to Roundint places. ARC ends are rebuilt from centre, radius and angles. A BSPLINE
    ''' row takes the following rows as its points.
    ''' </summary>
    Function SetElement(ByVal LineArray() As String, ByVal Roundint As Integer) As Gear_GeoSetClass()

        Dim arrangearry(5) As Double
        Dim radius As Double
        Dim centerpoint As New Gear_Point3DClass
        Dim endangle As Double
        Dim pl As String
        Dim pointArray() As Gear_GeoSetClass = Nothing
        Dim s0, s1 As New Gear_Point3DClass
        Dim j As Integer
        Dim rec As String
        Dim lop As Integer
        Dim tmpplarray(), tmpparray() As Double
        Dim startangle As Double
        Dim pointIndex As Integer = -1
        Dim splpnt As Integer = -1
        Dim words() As String
        Dim px, py As Double

        For j = 0 To UBound(LineArray)
            rec = LineArray(j)
            words = Split(rec, ",")
            pl = words(0)
            ' Rows whose first field matches no case, such as point rows outside a BSPLINE block,
            ' are skipped.
            Select Case pl
                Case "LINE"
                    px = Val(Trim(words(1)))
                    px = Math.Round(px, Roundint, MidpointRounding.AwayFromZero)

                    py = Val(Trim(words(2)))
                    py = Math.Round(py, Roundint, MidpointRounding.AwayFromZero)

                    s0 = SetPoint3DClass(px, py, 0)

                    px = Val(Trim(words(3)))
                    px = Math.Round(px, Roundint, MidpointRounding.AwayFromZero)

                    py = Val(Trim(words(4)))
                    py = Math.Round(py, Roundint, MidpointRounding.AwayFromZero)

                    s1 = SetPoint3DClass(px, py, 0)

                    pointIndex = pointIndex + 1
                    ReDim Preserve pointArray(pointIndex)
                    pointArray(pointIndex) = SetLine(s0, s1)

                Case "ARC"
                    centerpoint.x = Val(Trim(words(1)))
                    centerpoint.y = Val(Trim(words(2)))
                    radius = Val(Trim(words(3)))
                    startangle = Val(Trim(words(4)))
                    endangle = Val(Trim(words(5)))
                    ' mFlag False keeps the result in millimetres; SetArc2 does the rounding.
                    arrangearry = GetArcPoint2(centerpoint, radius, startangle, endangle, False)

                    pointIndex = pointIndex + 1
                    ReDim Preserve pointArray(pointIndex)
                    pointArray(pointIndex) = SetArc2(centerpoint, arrangearry, Roundint)

                Case "BSPLINE"
                    ' Moving j forward inside the block makes the outer For resume after the last
                    ' point row. Both arrays are resized to lop on every block, and all lop
                    ' entries are overwritten.
                    lop = CInt(Val(Trim(words(1))))
                    ReDim Preserve tmpplarray(lop - 1)
                    ReDim Preserve tmpparray(lop - 1)
                    For splpnt = 0 To lop - 1
                        j = j + 1
                        rec = LineArray(j)
                        words = Split(rec, ",")

                        tmpplarray(splpnt) = Val(Trim(words(0)))
                        tmpparray(splpnt) = Val(Trim(words(1)))
                    Next

                    pointIndex = pointIndex + 1
                    ReDim Preserve pointArray(pointIndex)
                    pointArray(pointIndex) = SetSpline(tmpplarray, tmpparray, lop, Roundint)

            End Select
        Next j

        SetElement = pointArray

    End Function

    ''' <summary>
    ''' Flattens the points into [x0, y0, z0, x1, …] in metres, with sp added to x and y; ten points
    ''' give 30 values. It returns the created segment, or Nothing when no points were collected.
    ''' </summary>
    Function Make2DsketchSpline(ByVal PointArray() As Gear_Point3DClass, _
                                ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2, _
                                ByVal swSketchManager As SolidWorks.Interop.sldworks.SketchManager, _
                    ByVal sp As Gear_Point3DClass) As SolidWorks.Interop.sldworks.SketchSegment
        Dim i As Integer
        Dim Points() As Double = Nothing
        Dim swSketchSegment As SolidWorks.Interop.sldworks.SketchSegment

        swSketchSegment = Nothing

        For i = 0 To UBound(PointArray)
            ReDim Preserve Points(i * 3 + 0)
            Points(i * 3 + 0) = (sp.x + PointArray(i).x) * Tol1
            ReDim Preserve Points(i * 3 + 1)
            Points(i * 3 + 1) = (sp.y + PointArray(i).y) * Tol1
            ReDim Preserve Points(i * 3 + 2)
            Points(i * 3 + 2) = PointArray(i).z * Tol1
        Next

        If Not Points Is Nothing Then
            swSketchSegment = swSketchManager.CreateSpline(Points)
        End If
        Make2DsketchSpline = swSketchSegment

    End Function

    ''' <summary>
    ''' Takes angles in degrees and returns [start x, y, end x, y, middle x, y]; the middle point is
    ''' at the plain average of the two angles. mFlag True converts to metres. Example: centre
    ''' (0,0), radius 22, 0° to 90° gives (22,0), (0,22) and about (15.556, 15.556).
    ''' </summary>
    Function GetArcPoint2(ByVal cp As Gear_Point3DClass, ByVal ArcRad As Double, ByVal startAng As Double, ByVal endAng As Double, ByVal mFlag As Boolean) As Double()
        Dim ArcAng(5) As Double
        Dim startHenkan, endHenkan, mm2mDiv As Double
        Dim nakaAng As Double
        startHenkan = deg2rad(startAng)
        endHenkan = deg2rad(endAng)
        nakaAng = (endHenkan + startHenkan) / 2
        If mFlag Then
            mm2mDiv = Tol1
        Else
            mm2mDiv = 1
        End If

        ArcAng(0) = (cp.x + ArcRad * Math.Cos(startHenkan)) * mm2mDiv
        ArcAng(1) = (cp.y + ArcRad * Math.Sin(startHenkan)) * mm2mDiv
        ArcAng(2) = (cp.x + ArcRad * Math.Cos(endHenkan)) * mm2mDiv
        ArcAng(3) = (cp.y + ArcRad * Math.Sin(endHenkan)) * mm2mDiv
        ArcAng(4) = (cp.x + ArcRad * Math.Cos(nakaAng)) * mm2mDiv
        ArcAng(5) = (cp.y + ArcRad * Math.Sin(nakaAng)) * mm2mDiv
        Return ArcAng
    End Function

    ''' <summary>
    ''' Start and end are rounded to RoundInt places, with midpoints rounded away from zero. The
    ''' middle point and the centre are copied unrounded. Type 2 marks an arc for DrawGeo.
    ''' </summary>
    Function SetArc2(ByVal cpt As Gear_Point3DClass, ByVal arcp() As Double, ByVal RoundInt As Integer) As Gear_GeoSetClass
        Dim arcgeoset As New Gear_GeoSetClass
        Dim startp1 As New Gear_Point3DClass
        Dim endp1 As New Gear_Point3DClass
        Dim midpoint As New Gear_Point3DClass
        Dim centerpoint As New Gear_Point3DClass

        startp1.x = Math.Round(arcp(0), RoundInt, MidpointRounding.AwayFromZero)
        startp1.y = Math.Round(arcp(1), RoundInt, MidpointRounding.AwayFromZero)
        arcgeoset.StartPoint = startp1

        endp1.x = Math.Round(arcp(2), RoundInt, MidpointRounding.AwayFromZero)
        endp1.y = Math.Round(arcp(3), RoundInt, MidpointRounding.AwayFromZero)
        arcgeoset.EndPoint = endp1

        midpoint.x = arcp(4)
        midpoint.y = arcp(5)
        arcgeoset.MidPoint = midpoint

        centerpoint.x = cpt.x
        centerpoint.y = cpt.y
        arcgeoset.CenterPoint = centerpoint

        arcgeoset.EntityType = 2

        SetArc2 = arcgeoset

    End Function

    ''' <summary>
    ''' Stores n rounded points, marks the item as type 3, and records the first point as
    ''' StartPoint. DrawGeo uses only n and SplinePoint.
    ''' </summary>
    Function SetSpline(ByVal pxarray() As Double, ByVal pyarray() As Double, ByVal n As Integer, ByVal RoundInt As Integer) As Gear_GeoSetClass
        Dim i As Integer
        Dim s0 As New Gear_Point3DClass

        Dim splinegeoset As New Gear_GeoSetClass
        For i = 0 To n - 1
            s0 = SetPoint3DClass(Math.Round(pxarray(i), RoundInt, MidpointRounding.AwayFromZero), Math.Round(pyarray(i), RoundInt, MidpointRounding.AwayFromZero), 0)
            splinegeoset.SplinePoint(i) = s0
        Next i

        s0 = SetPoint3DClass(Math.Round(pxarray(0), RoundInt, MidpointRounding.AwayFromZero), Math.Round(pyarray(0), RoundInt, MidpointRounding.AwayFromZero), 0)
        splinegeoset.StartPoint = s0
        'EndPoint
        s0 = SetPoint3DClass(pxarray(n - 1), pyarray(n - 1), 0)
        splinegeoset.EndPoint = s0

        splinegeoset.n = n

        splinegeoset.EntityType = 3

        SetSpline = splinegeoset
    End Function

    ''' <summary>
    ''' Stores the two given point instances as they are; type 1 marks a line for DrawGeo.
    ''' </summary>
    Function SetLine(ByVal spt As Gear_Point3DClass, ByVal ept As Gear_Point3DClass) As Gear_GeoSetClass
        Dim linegeoset As New Gear_GeoSetClass

        linegeoset.StartPoint = spt
        linegeoset.EndPoint = ept
        linegeoset.EntityType = 1

        SetLine = linegeoset
    End Function

    ''' <summary>
    ''' The gear centre defaults to the origin. Only when exactly one object is selected and its
    ''' type code is 11 is that sketch point's position used, converted from metres to millimetres.
    ''' Selection indices start at 1.
    ''' </summary>
    Function SetStartPoint(ByVal swModel As SolidWorks.Interop.sldworks.ModelDoc2) _
    As Gear_Point3DClass

        Dim p0 As New Gear_Point3DClass

        p0.x = 0
        p0.y = 0

        Dim swSelMgr As SolidWorks.Interop.sldworks.SelectionMgr
        Dim selCount As Integer
        Dim selType As Integer
        Dim SelObject As Object

        Dim swSketchPoint As SolidWorks.Interop.sldworks.SketchPoint

        swSelMgr = swModel.SelectionManager
        selCount = swSelMgr.GetSelectedObjectCount

        If selCount = 1 Then


            selType = swSelMgr.GetSelectedObjectType2(1)
            If selType = 11 Then
                SelObject = swSelMgr.GetSelectedObject5(1)

                swSketchPoint = SelObject

                p0.x = swSketchPoint.X * 1000
                p0.y = swSketchPoint.Y * 1000
            End If
        End If
        SetStartPoint = p0

    End Function

    ''' <summary>
    ''' A missing file counts as writable. An existing one counts only when File.Move onto its own
    ''' path raises no exception; otherwise the caller switches to a timestamped name.
    ''' </summary>
    Function FileWriteCheck(ByVal FilePath As String) As Boolean
        If System.IO.File.Exists(FilePath) Then
            Try
                System.IO.File.Move(FilePath, FilePath)
            Catch ex As System.Exception
                Return False
            End Try
        End If
        Return True
    End Function

#End Region

End Module

''' <summary>
''' 座標 (mm)
''' </summary>
Public Class Gear_Point3DClass
    Public x As Double
    Public y As Double
    Public z As Double
End Class

''' <summary>
''' 平歯車の諸元。VariableSet が値を入れる。
''' </summary>
Public Class Gear_ParamClass
    Public m As Double
    Public z As Integer
    Public a_deg As Double
    Public a_rad As Double
    Public d As Double
    Public da As Double
    Public df As Double
    Public db As Double
    Public rg As Double
    Public s As Double
    Public dr0 As Double
    Public pitch_r As Double
    Public pitchang_rad As Double
    Public pitchang_deg As Double
    Public sang_rad As Double
    Public sang_deg As Double
    ''' <summary>
    ''' The tests expect VariableSet to set this to 0 when the depth is 0, even with the extrusion
    ''' box checked.
    ''' </summary>
    Public extrudeFlag As Integer
    ''' <summary>
    ''' Millimetres: 10 gives a 0.01 m extrusion, and -10 the same depth reversed.
    ''' </summary>
    Public extrudeVal As Double
    Public lop As Integer
    Public calType As Integer
    Public RoundInt As Integer
End Class

''' <summary>
''' 作図データの一時ファイルとその書き込み用
''' </summary>
Public Class Gear_TempFileClass
    Public swFile_SP As System.IO.StreamWriter
    Public swFile_Line As System.IO.StreamWriter
    Public swFile_ARC As System.IO.StreamWriter
    Public swFile_Log As System.IO.StreamWriter
    Public eFilePath_SP As String
    Public eFilePath_LINE As String
    Public eFilePath_ARC As String
    Public eFilePath_ALL As String
End Class

''' <summary>
''' 円弧の開始角度、終了角度、スイープ角度 (rad)
''' </summary>
Public Class Gear_ArcAngClass
    ''' <summary>
    ''' The tests show startAng running counter-clockwise from +x in [0, 2π), and sweepAng going
    ''' counter-clockwise for direction 1 and clockwise for 2, so 350° to 10° sweeps 20° or 340°.
    ''' </summary>
    Public startAng As Double
    Public endAng As Double
    Public sweepAng As Double
End Class

''' <summary>
''' 作図要素。EntityType 1:線 2:円弧 3:スプライン
''' </summary>
Public Class Gear_GeoSetClass
    ''' <summary>
    ''' These codes differ from the values a sketch segment's GetType returns (0 line, 1 arc or
    ''' circle, 3 spline).
    ''' </summary>
    Public EntityType As Integer
    Public StartPoint As Gear_Point3DClass
    Public EndPoint As Gear_Point3DClass
    Public MidPoint As Gear_Point3DClass
    Public CenterPoint As Gear_Point3DClass
    Public n As Integer
    Private SplinePoints() As Gear_Point3DClass = {}

    ''' <summary>
    ''' スプラインの点。代入された番号まで配列を広げる。
    ''' </summary>
    Public Property SplinePoint(ByVal i As Integer) As Gear_Point3DClass
        Get
            Return SplinePoints(i)
        End Get
        Set(ByVal value As Gear_Point3DClass)
            ' Grows the array up to index i and keeps earlier points, so indexes may be assigned
            ' in any order; skipped slots stay Nothing, and reading past the last assigned index
            ' throws.
            If i > UBound(SplinePoints) Then ReDim Preserve SplinePoints(i)
            SplinePoints(i) = value
        End Set
    End Property
End Class

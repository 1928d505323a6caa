' Stand-in for the SolidWorks API (SolidWorks.Interop.sldworks), not SolidWorks itself: the CAD
' system is not to be had here, and this lets the add-in run. It keeps one part in memory, with
' what the add-in draws in it, and answers only from that. Lengths are in metres, as the API
' takes them. Only the members that the add-in and its host call.
Imports System.Collections.Generic
Imports System.Linq

Namespace SolidWorks.Interop.sldworks

    ''' <summary>
    ''' The application: the open part, the user's toggles and the add-in's one menu item.
    ''' </summary>
    Public Class SldWorks
        Private Doc As ModelDoc2
        Public ReadOnly UserPreferenceToggles As New Dictionary(Of Integer, Boolean)
        ' What the add-in registers, for a host to invoke as a click on the menu would.
        Public MenuCallbackObject As Object
        Public MenuCallback As String
        Public MenuText As String

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return Doc
            End Get
        End Property

        Public Function NewPart() As Object
            Doc = New ModelDoc2()
            Return Doc
        End Function

        Public Sub SetUserPreferenceToggle(ByVal UserPreferenceValue As Integer, ByVal OnFlag As Boolean)
            UserPreferenceToggles(UserPreferenceValue) = OnFlag
        End Sub

        Public Function SetAddinCallbackInfo2(ByVal ModuleHandle As Long, ByVal AddinCallbacks As Object, ByVal Cookie As Integer) As Boolean
            MenuCallbackObject = AddinCallbacks
            Return True
        End Function

        Public Function AddMenuItem5(ByVal DocumentType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer,
                                     ByVal MenuCallback As String, ByVal MenuEnableMethod As String, ByVal HintString As String, ByVal ImageList As Object) As Integer
            MenuText = MenuItem
            Me.MenuCallback = MenuCallback
            Return 1
        End Function
    End Class

    ''' <summary>
    ''' The part: its feature tree (the three planes first), the selection and the open sketch.
    ''' </summary>
    Public Class ModelDoc2
        Public ReadOnly Features As New List(Of Feature)
        Public ReadOnly SelectionManager As New SelectionMgr
        Public ReadOnly SketchManager As SketchManager
        Public ReadOnly Extension As ModelDocExtension
        Public ReadOnly FeatureManager As FeatureManager
        Friend ReadOnly Origin As New SketchPoint
        Friend ActiveSketch As Sketch
        Friend AddToDB As Boolean

        Public Sub New()
            SketchManager = New SketchManager With {.Doc = Me}
            Extension = New ModelDocExtension With {.Doc = Me}
            FeatureManager = New FeatureManager With {.Doc = Me}
            For Each planeName As String In {"Front Plane", "Top Plane", "Right Plane"}
                Features.Add(New Feature(Me, planeName, SelType.Plane))
            Next
        End Sub

        Public Function GetActiveSketch() As Sketch
            Return ActiveSketch
        End Function

        ''' <summary>
        ''' Opens a new sketch on the selected plane and adds it as the last feature; with no plane
        ''' selected it opens none.
        ''' </summary>
        Public Sub InsertSketch2(ByVal UpdateEditRebuild As Boolean)
            If Not SelectionManager.Objects.Exists(Function(o) TypeOf o Is Feature AndAlso CType(o, Feature).Kind = SelType.Plane) Then Return
            ActiveSketch = New Sketch
            Dim n As Integer = Features.Where(Function(f) f.Kind = SelType.Sketch).Count + 1
            Features.Add(New Feature(Me, "Sketch" & n, SelType.Sketch) With {.Sketch = ActiveSketch})
            SelectionManager.Objects.Clear()
        End Sub

        ''' <summary>
        ''' Makes the selected sketch feature the active sketch again; an active one stays.
        ''' </summary>
        Public Sub EditSketch()
            If ActiveSketch IsNot Nothing Then Return
            For Each o As Object In SelectionManager.Objects
                If TypeOf o Is Feature AndAlso CType(o, Feature).Sketch IsNot Nothing Then
                    ActiveSketch = CType(o, Feature).Sketch
                    Return
                End If
            Next
        End Sub

        Public Function ForceRebuild3(ByVal TopOnly As Boolean) As Boolean
            Return True
        End Function

        Public Sub ClearSelection2(ByVal All As Boolean)
            SelectionManager.Objects.Clear()
        End Sub

        Public Sub SetAddToDB(ByVal AddToDB As Boolean)
            Me.AddToDB = AddToDB
        End Sub

        ''' <summary>
        ''' Records a relation of the named kind over the selected sketch entities.
        ''' </summary>
        Public Sub SketchAddConstraints(ByVal IdStr As String)
            If ActiveSketch Is Nothing Then Return
            Dim n As Integer = SelectionManager.Objects.Where(Function(o) TypeOf o Is SketchSegment OrElse TypeOf o Is SketchPoint).Count
            ActiveSketch.Relations.Add(New KeyValuePair(Of String, Integer)(IdStr, n))
        End Sub

        ''' <summary>
        ''' Records a diameter dimension on the first selected arc or circle, and returns its value.
        ''' </summary>
        Public Function AddDiameterDimension(ByVal X As Double, ByVal Y As Double, ByVal Z As Double) As Object
            Dim arc As SketchArc = SelectionManager.Objects.OfType(Of SketchArc).FirstOrDefault
            If arc Is Nothing OrElse arc.Sketch Is Nothing Then Return Nothing
            arc.Sketch.Dimensions.Add(arc.GetRadius * 2)
            Return arc.GetRadius * 2
        End Function
    End Class

    Public Class ModelDocExtension
        Friend Doc As ModelDoc2

        ''' <summary>
        ''' Selects a plane ("PLANE") or the origin "Point1@Origin" ("EXTSKETCHPOINT") by name;
        ''' False for any other name.
        ''' </summary>
        Public Function SelectByID2(ByVal Name As String, ByVal Type As String, ByVal X As Double, ByVal Y As Double, ByVal Z As Double,
                                    ByVal Append As Boolean, ByVal Mark As Integer, ByVal Callout As Object, ByVal SelectOption As Integer) As Boolean
            Dim found As Object = Nothing
            If Type = "PLANE" Then found = Doc.Features.Find(Function(f) f.Kind = SelType.Plane AndAlso f.Name = Name)
            If Type = "EXTSKETCHPOINT" AndAlso Name = "Point1@Origin" Then found = Doc.Origin
            If found Is Nothing Then Return False
            Doc.SelectionManager.Add(found, Append)
            Return True
        End Function

        Public Function GetLastFeatureAdded() As Feature
            Return Doc.Features.Last
        End Function
    End Class

    ''' <summary>
    ''' Selection types as GetSelectedObjectType2 answers them.
    ''' </summary>
    Friend Enum SelType
        Plane = 4
        Segment = 9
        Point = 11
        Extrusion = 22
        Sketch = 24
    End Enum

    ''' <summary>
    ''' A plane, a sketch (Sketch set) or an extrusion (Depth and Reverse set).
    ''' </summary>
    Public Class Feature
        Private ReadOnly Doc As ModelDoc2
        Friend ReadOnly Kind As SelType
        Public ReadOnly Name As String
        Public Sketch As Sketch
        Public Depth As Double
        Public Reverse As Boolean

        Friend Sub New(ByVal Doc As ModelDoc2, ByVal Name As String, ByVal Kind As SelType)
            Me.Doc = Doc
            Me.Name = Name
            Me.Kind = Kind
        End Sub

        Public Function [Select](ByVal Append As Boolean) As Boolean
            Doc.SelectionManager.Add(Me, Append)
            Return True
        End Function
    End Class

    Public Class FeatureManager
        Friend Doc As ModelDoc2

        ''' <summary>
        ''' Extrudes the active sketch by D1, reversed when Dir is True, and closes the sketch. With
        ''' no active sketch it adds nothing and returns Nothing.
        ''' </summary>
        Public Function FeatureExtrusion2(ByVal Sd As Boolean, ByVal Flip As Boolean, ByVal Dir As Boolean, ByVal T1 As Integer, ByVal T2 As Integer,
                                          ByVal D1 As Double, ByVal D2 As Double, ByVal Dchk1 As Boolean, ByVal Dchk2 As Boolean,
                                          ByVal Ddir1 As Boolean, ByVal Ddir2 As Boolean, ByVal Dang1 As Double, ByVal Dang2 As Double,
                                          ByVal OffsetReverse1 As Boolean, ByVal OffsetReverse2 As Boolean,
                                          ByVal TranslateSurface1 As Boolean, ByVal TranslateSurface2 As Boolean,
                                          ByVal Merge As Boolean, ByVal UseFeatScope As Boolean, ByVal UseAutoSelect As Boolean,
                                          ByVal T0 As Integer, ByVal StartOffset As Double, ByVal FlipStartOffset As Boolean) As Feature
            If Doc.ActiveSketch Is Nothing Then Return Nothing
            Dim n As Integer = Doc.Features.Where(Function(f) f.Kind = SelType.Extrusion).Count + 1
            Dim feat As New Feature(Doc, "Boss-Extrude" & n, SelType.Extrusion) With {.Depth = D1, .Reverse = Dir}
            Doc.Features.Add(feat)
            Doc.ActiveSketch = Nothing
            Return feat
        End Function
    End Class

    Public Class SelectionMgr
        Friend ReadOnly Objects As New List(Of Object)

        Friend Sub Add(ByVal Obj As Object, ByVal Append As Boolean)
            If Not Append Then Objects.Clear()
            Objects.Add(Obj)
        End Sub

        Public Function GetSelectedObjectCount() As Integer
            Return Objects.Count
        End Function

        Public Function GetSelectedObjectType2(ByVal Index As Integer) As Integer
            Dim o As Object = Objects(Index - 1)
            If TypeOf o Is SketchPoint Then Return SelType.Point
            If TypeOf o Is SketchSegment Then Return SelType.Segment
            Return CType(o, Feature).Kind
        End Function

        Public Function GetSelectedObject5(ByVal Index As Integer) As Object
            Return Objects(Index - 1)
        End Function
    End Class

    ''' <summary>
    ''' Each Create method adds its segment to the active sketch and returns it. With no active
    ''' sketch it draws nothing and returns Nothing.
    ''' </summary>
    Public Class SketchManager
        Friend Doc As ModelDoc2

        Public ReadOnly Property ActiveSketch As Sketch
            Get
                Return Doc.ActiveSketch
            End Get
        End Property

        Public Function CreateLine(ByVal X1 As Double, ByVal Y1 As Double, ByVal Z1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal Z2 As Double) As SketchSegment
            Return Add(New SketchLine, 0, {X1, Y1, X2, Y2})
        End Function

        Public Function CreateArc(ByVal XC As Double, ByVal YC As Double, ByVal Zc As Double, ByVal Xp1 As Double, ByVal Yp1 As Double, ByVal Zp1 As Double,
                                  ByVal Xp2 As Double, ByVal Yp2 As Double, ByVal Zp2 As Double, ByVal Direction As Short) As SketchSegment
            Return Add(New SketchArc, 1, {XC, YC, Xp1, Yp1, Xp2, Yp2})
        End Function

        ''' <summary>
        ''' A circle is an arc whose start and end are the one given point.
        ''' </summary>
        Public Function CreateCircle(ByVal XC As Double, ByVal YC As Double, ByVal Zc As Double, ByVal Xp As Double, ByVal Yp As Double, ByVal Zp As Double) As SketchSegment
            Return Add(New SketchArc, 1, {XC, YC, Xp, Yp, Xp, Yp})
        End Function

        ''' <summary>
        ''' PointData holds x, y, z for each point.
        ''' </summary>
        Public Function CreateSpline(ByVal PointData As Object) As SketchSegment
            Dim xy As New List(Of Double)
            For i As Integer = 0 To UBound(PointData) Step 3
                xy.Add(PointData(i))
                xy.Add(PointData(i + 1))
            Next
            Return Add(New SketchSpline, 3, xy.ToArray)
        End Function

        Private Function Add(ByVal Seg As SketchSegment, ByVal SegType As Integer, ByVal xy() As Double) As SketchSegment
            Seg.Doc = Doc
            Seg.SegType = SegType
            For i As Integer = 0 To UBound(xy) Step 2
                Seg.Points.Add(New SketchPoint With {.X = xy(i), .Y = xy(i + 1)})
            Next
            Seg.Sketch = Doc.ActiveSketch
            If Seg.Sketch Is Nothing Then Return Nothing
            Seg.Sketch.Segments.Add(Seg)
            Return Seg
        End Function
    End Class

    ''' <summary>
    ''' The segments drawn in it, and the relations (kind, count of entities) and diameter
    ''' dimensions added to it.
    ''' </summary>
    Public Class Sketch
        Friend ReadOnly Segments As New List(Of SketchSegment)
        Public ReadOnly Relations As New List(Of KeyValuePair(Of String, Integer))
        Public ReadOnly Dimensions As New List(Of Double)

        ''' <summary>
        ''' Nothing when the sketch is empty.
        ''' </summary>
        Public Function GetSketchSegments() As Object
            If Segments.Count = 0 Then Return Nothing
            Return Segments.Cast(Of Object).ToArray
        End Function
    End Class

    ''' <summary>
    ''' A line (type 0), an arc or circle (1) or a spline (3), and its points: a line's ends, an
    ''' arc's centre, start and end, a spline's points in order.
    ''' </summary>
    Public Class SketchSegment
        Friend Doc As ModelDoc2
        Friend SegType As Integer
        Friend Sketch As Sketch
        Friend ReadOnly Points As New List(Of SketchPoint)
        Public ConstructionGeometry As Boolean

        Public Shadows Function [GetType]() As Integer
            Return SegType
        End Function

        Public Function [Select](ByVal Append As Boolean) As Boolean
            Doc.SelectionManager.Add(Me, Append)
            Return True
        End Function
    End Class

    Public Class SketchLine
        Inherits SketchSegment
    End Class

    Public Class SketchSpline
        Inherits SketchSegment
    End Class

    Public Class SketchArc
        Inherits SketchSegment

        Public Function GetRadius() As Double
            Return Math.Sqrt((Points(1).X - Points(0).X) ^ 2 + (Points(1).Y - Points(0).Y) ^ 2)
        End Function

        ''' <summary>
        ''' Moves the start and end along their rays from the centre.
        ''' </summary>
        Public Function SetRadius(ByVal Radius As Double) As Boolean
            Dim k As Double = Radius / GetRadius()
            For Each p As SketchPoint In {Points(1), Points(2)}
                p.X = Points(0).X + (p.X - Points(0).X) * k
                p.Y = Points(0).Y + (p.Y - Points(0).Y) * k
            Next
            Return True
        End Function
    End Class

    Public Class SketchPoint
        Public X As Double
        Public Y As Double
    End Class

End Namespace

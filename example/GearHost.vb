''' <summary>
''' Example host: does SolidWorks's part with the stand-in in stubs/ and no more. It opens a new
''' part, selects its Front Plane, loads the add-in and clicks its menu item, so the real dialog
''' opens; when the dialog has closed, it prints the part.
''' </summary>
Module GearHost

    <STAThread>
    Sub Main()
        Dim app As New SldWorks
        Dim part As ModelDoc2 = app.NewPart()
        part.Extension.SelectByID2("Front Plane", "PLANE", 0, 0, 0, False, 0, Nothing, 0)
        Dim addin As New Ckit
        addin.ConnectToSW(app, 1)
        CallByName(app.MenuCallbackObject, app.MenuCallback, CallType.Method)
        addin.DisconnectFromSW()

        For Each feat As Feature In part.Features
            Console.WriteLine(feat.Name)
            If feat.Sketch IsNot Nothing Then PrintSketch(feat.Sketch)
            If feat.Depth <> 0 Then Console.WriteLine("  depth {0} mm, {1}", feat.Depth * 1000, If(feat.Reverse, "reversed", "normal direction"))
        Next
    End Sub

    Sub PrintSketch(ByVal sk As Sketch)
        Dim segs As Object() = If(sk.GetSketchSegments, New Object() {})
        Dim arcs = segs.OfType(Of SketchArc)()
        Dim all = segs.OfType(Of SketchSegment)()
        Console.WriteLine("  {0} lines, {1} arcs, {2} splines", all.Count(Function(s) s.GetType = 0), arcs.Count, all.Count(Function(s) s.GetType = 3))
        For Each g In arcs.GroupBy(Function(a) Math.Round(a.GetRadius * 1000, 3)).OrderBy(Function(g1) g1.Key)
            Console.WriteLine("  arcs of radius {0} mm: {1}, construction geometry: {2}", g.Key, g.Count, g.Count(Function(a) a.ConstructionGeometry))
        Next
        For Each rel In sk.Relations
            Console.WriteLine("  relation {0} joining {1} entities", rel.Key, rel.Value)
        Next
        For Each dia As Double In sk.Dimensions
            Console.WriteLine("  diameter dimension {0} mm", Math.Round(dia * 1000, 3))
        Next
    End Sub

End Module

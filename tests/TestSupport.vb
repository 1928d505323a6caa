Imports System.Reflection

' The tests share the user settings and the temp files, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes the message boxes that open while it lives, keeping their texts, and hands the first
''' Form3 dialog that opens to OnDialog. A Windows Forms timer ticks inside their modal loops.
''' </summary>
Friend Class ModalDriver
    Implements IDisposable
    Public ReadOnly Messages As New List(Of String)
    ' True when the dialog was still open a tick after OnDialog, and so was closed here.
    Public StayedOpen As Boolean
    Public Acted As Boolean
    Private Acting As Boolean
    Private ReadOnly OnDialog As Action(Of Form3)
    Private WithEvents Clock As New Timer With {.Interval = 50}

    Sub New(Optional ByVal OnDialog As Action(Of Form3) = Nothing)
        Me.OnDialog = OnDialog
        Clock.Start()
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        Dim forms As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList
        Dim box As Form = forms.FirstOrDefault(Function(f) Not TypeOf f Is Form3)
        If box IsNot Nothing Then
            Messages.Add(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            box.Close()
            Return
        End If
        Dim dialog As Form3 = forms.OfType(Of Form3).FirstOrDefault
        If dialog Is Nothing OrElse Acting OrElse Not dialog.Visible Then Return
        If Acted Then
            StayedOpen = True
            dialog.Close()
            Return
        End If
        Acted = True
        Acting = True
        ' Run from the message queue, not inside this tick: the timer does not tick again while
        ' its own handler runs, and a message box that OnDialog opens needs it.
        dialog.BeginInvoke(New MethodInvoker(Sub()
                                                 If OnDialog IsNot Nothing Then OnDialog(dialog)
                                                 Acting = False
                                             End Sub))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub
End Class

Friend Module TestSupport
    ' The stand-in SolidWorks of the part that NewPart made last.
    Friend App As SldWorks

    ''' <summary>
    ''' Removes the saved settings, so each test starts from the defaults.
    ''' </summary>
    Sub ClearSettings()
        Try
            DeleteSetting("ZenvaRen")
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' A new stand-in part in a new stand-in SolidWorks, its Front Plane selected unless told not.
    ''' </summary>
    Function NewPart(Optional ByVal SelectPlane As Boolean = True) As ModelDoc2
        App = New SldWorks
        Dim part As ModelDoc2 = App.NewPart()
        If SelectPlane Then part.Extension.SelectByID2("Front Plane", "PLANE", 0, 0, 0, False, 0, Nothing, 0)
        Return part
    End Function

    ''' <summary>
    ''' Enters the values in a Form3's boxes and runs MakeGear with them as 実行 does.
    ''' </summary>
    Function MakeGearOn(ByVal part As ModelDoc2, ByVal m As String, ByVal z As String, ByVal a As String,
                        Optional ByVal depth As String = "10", Optional ByVal extrude As Boolean = False) As Object
        Using f As New Form3
            f.ComboBox_m.Text = m
            f.TextBox_z.Text = z
            f.TextBox_a.Text = a
            f.TextBox_extrude.Text = depth
            f.CheckBox_extrude.Checked = extrude
            Return MakeGear(App, part, f, f.ComboBox_m, f.TextBox_z, f.TextBox_a, f.TextBox_extrude, f.CheckBox_extrude)
        End Using
    End Function

    Function Segments(ByVal sk As Sketch) As List(Of SketchSegment)
        Return CType(If(sk.GetSketchSegments, New Object() {}), Object()).Cast(Of SketchSegment).ToList
    End Function

    ''' <summary>
    ''' How many arcs of the sketch have the radius, in mm.
    ''' </summary>
    Function ArcsOfRadius(ByVal sk As Sketch, ByVal r As Double) As Integer
        Return Segments(sk).OfType(Of SketchArc).Count(Function(arc) Math.Abs(arc.GetRadius * 1000 - r) < 0.000001)
    End Function

    Function SketchOf(ByVal part As ModelDoc2) As Sketch
        Return part.Features.First(Function(f) f.Sketch IsNot Nothing).Sketch
    End Function

End Module

' Tests of the VB recipes, called as the host calls them, against the stand-in host in stubs/.
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Aec.Recipe.Utilities
Imports Xunit

''' <summary>
''' Each test loads component values and typed point picks into the shared host, runs the rectangle
''' command the way the host would, then checks the placed references, the block definitions or the
''' recipe's return status. Draw resets that host state before every run, so results depend only on
''' the current call. Picks are read from console input, one point per line. Jig names select how
''' the picks turn into placements.
''' </summary>
Public Class Class1Tests
    ' Draws into an empty drawing with the component's values and the user's picks, and lists
    ' each placed reference as its position and its definition's entities.
    Private Shared Function Draw(ByVal values As String, Optional ByVal picks As String = "") As String()
        ' Clearing definitions matters because the label test draws twice and expects exactly one
        ' definition each time.
        Host.Reset()
        ' Pairs are separated by single spaces and split at "=", so a value can't contain either
        ' character, and a pair without "=" throws.
        For Each pair As String In values.Split(" "c)
            Host.Values(pair.Split("="c)(0)) = pair.Split("="c)(1)
        Next
        ' Picks are newline-separated "x,y" points, for example "0,0" then "20,0".
        Console.SetIn(New StringReader(picks))
        TestDtl_VB.Module1.DrawRectangle(Nothing)
        Return Host.CurrentSpace.Cast(Of BlockReference)().Select(Function(r) r.Position.ToString() & " " & String.Join(" | ", Host.BlockDefinitions(r.Name))).ToArray()
    End Function

    <Fact>
    Public Sub Test1ShowsTheGreeting()
        Dim opened As Boolean = False
        ' The greeting is modal, so this timer closes any open form every 100 ms to let Test1
        ' return.
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        opened = True
                                        f.Close()
                                    Next
                                End Sub
        Call New TestDtl_VB.Class1().Test1(Nothing)
        closer.Stop()
        Assert.True(opened)
    End Sub

    <Fact>
    Public Sub StampPlacesTheHatchedLabelledOutlineAtEachPick()
        Const outline As String = "Polyline closed (0,0) (12,0) (12,4) (0,4)"
        Dim definition As String = $"{outline} | Hatch ANSI31 filling {outline} | MText ""12x4"" at (6,4,0) height 0.8 BottomCenter"
        ' Label height is HeightFactor × SIZE_Y = 0.2 × 4 = 0.8. With Position=Top, the label sits
        ' at (12/2, 4), anchored BottomCenter.
        Assert.Equal({"(0,0,0) " & definition, "(20,0,0) " & definition},
            Draw("SIZE_X=12 SIZE_Y=4 jig=jigStamp hatch=true label/Position=Top label/HeightFactor=0.2", "0,0" & vbLf & "20,0"))
        Assert.Equal(PromptStatus.OK, Recipe.ReturnStatus)
    End Sub

    <Fact>
    Public Sub ArrayPlacesOneWidthApartTowardsTheSecondPick()
        ' The second pick lies 16 units to the left, and copies step by the 5-unit width, giving
        ' 0, -5 and -10.
        Dim placed As String() = Draw("SIZE_X=5 SIZE_Y=2 jig=jigArray hatch=false label/Position=Top label/HeightFactor=0.5", "0,0" & vbLf & "-16,0")
        Assert.Equal({"(0,0,0)", "(-5,0,0)", "(-10,0,0)"}, placed.Select(Function(p) p.Split(" "c)(0)))
        Assert.Equal(PromptStatus.OK, Recipe.ReturnStatus)
    End Sub

    <Fact>
    Public Sub BookendsPlacesTheRightHalfFirstTheLeftHalfLastAndTypicalsBetween()
        Const strokes As String = "Polyline closed (1,-1) (3,1) | Polyline closed (1,1) (3,3) | "
        Const right As String = "Polyline closed (2,0) (4,0) (4,2) (2,2) (1,1) (3,1) (2,0)"
        Const left As String = "Polyline closed (2,0) (0,0) (0,2) (2,2) (1,1) (3,1) (2,0)"
        Const typical As String = "Polyline closed (0,0) (4,0) (4,2) (0,2) | Hatch ANSI31 filling Polyline closed (0,0) (4,0) (4,2) (0,2) | MText ""4x2"" at (2,1,0) height 0.5 MiddleCenter"
        ' The ends sit at 0 and 20, and the typicals fill the 4-unit steps between them: 4, 8, 12
        ' and 16.
        Assert.Equal({$"(0,0,0) {strokes}{right} | Hatch ANSI31 filling {right}"}.
                Concat({4, 8, 12, 16}.Select(Function(x) $"({x},0,0) {typical}")).
                Concat({$"(20,0,0) {strokes}{left} | Hatch ANSI31 filling {left}"}),
            Draw("SIZE_X=4 SIZE_Y=2 jig=jigBookends hatch=true label/Position=Middle label/HeightFactor=0.25", "0,0" & vbLf & "20,0"))
        Assert.Equal(PromptStatus.OK, Recipe.ReturnStatus)
    End Sub

    <Fact>
    Public Sub LabelGoesBelowForBottomAndInTheMiddleOtherwise()
        Draw("SIZE_X=10 SIZE_Y=2 jig=none hatch=false label/Position=Bottom label/HeightFactor=0.5")
        ' With Bottom, the label hangs TopCenter just below y=0, at height 0.5 × 2 = 1.
        Assert.Equal("MText ""10x2"" at (5,-0.2,0) height 1 TopCenter", Host.BlockDefinitions.Values.Single().Last().ToString())
        ' Lowercase "top" is not taken as Top, so the label falls back to the middle.
        Draw("SIZE_X=10 SIZE_Y=2 jig=none hatch=false label/Position=top label/HeightFactor=0.5")
        Assert.Equal("MText ""10x2"" at (5,1,0) height 1 MiddleCenter", Host.BlockDefinitions.Values.Single().Last().ToString())
    End Sub

    <Fact>
    Public Sub AnUnknownJigBuildsTheDefinitionAndPlacesNothing()
        Assert.Empty(Draw("SIZE_X=6 SIZE_Y=3 jig=jigNone hatch=true label/Position=Top label/HeightFactor=0.1", "0,0"))
        ' The three entities are the outline, the hatch and the label.
        Assert.Equal(3, Host.BlockDefinitions.Values.Single().Count)
        Assert.Equal(PromptStatus.None, Recipe.ReturnStatus)
    End Sub

    <Fact>
    Public Sub AFailedRectangleIsAbortedAndItsErrorReachesTheCallerBeforeAnyPlacement()
        ' A zero height makes the rectangle fail, and the next two asserts show that nothing was
        ' left in the drawing.
        Assert.Throws(Of Autodesk.AutoCAD.Runtime.Exception)(Sub() Draw("SIZE_X=4 SIZE_Y=0 jig=jigStamp hatch=true label/Position=Top label/HeightFactor=0.2", "0,0"))
        Assert.Empty(Host.CurrentSpace)
        Assert.Empty(Host.BlockDefinitions)
        Assert.Equal(PromptStatus.None, Recipe.ReturnStatus)
    End Sub
End Class

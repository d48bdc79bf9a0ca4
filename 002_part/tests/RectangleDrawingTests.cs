// Tests of the C# recipes, called as the host calls them, against the stand-in host in stubs/.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Aec.Recipe.Utilities;
using Xunit;

public class RectangleDrawingTests
{
    // Draws into an empty drawing with the component's values and the user's picks, and lists
    // each placed reference as its position and its definition's entities.
    static string[] Draw(string values, string picks = "")
    {
        // Clearing values, definitions, placed entities and ReturnStatus gives each draw an empty
        // drawing, which the Single() lookups in later tests rely on.
        Host.Reset();
        // Each pair is split at '=', so a pair without '=' throws, and so does an empty values
        // string.
        foreach (string pair in values.Split(' '))
            Host.Values[pair.Split('=')[0]] = pair.Split('=')[1];
        // Picks are read as "x,y" lines. The empty default gives no pick, and end of input ends
        // picking.
        Console.SetIn(new StringReader(picks));
        RectangleDrawing.DrawRectangle(null);
        return Host.CurrentSpace.Cast<BlockReference>().Select(r => r.Position + " " + string.Join(" | ", Host.BlockDefinitions[r.Name])).ToArray();
    }

    [Fact]
    public void Test1ShowsTheGreeting()
    {
        bool opened = false;
        // Tick fires only while a message loop pumps on this thread, as in a modal form shown by
        // Test1. It then closes every open form so the call can return.
        Timer closer = new Timer { Interval = 100, Enabled = true };
        closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().ToArray()) { opened = true; f.Close(); } };
        RectangleDrawing.Test1(null);
        // Stopped so that no later message loop on this thread gets its forms closed.
        closer.Stop();
        Assert.True(opened);
    }

    [Fact]
    public void StampPlacesTheHatchedLabelledOutlineAtEachPick()
    {
        const string outline = "Polyline closed (0,0) (12,0) (12,4) (0,4)";
        // The label sits at the middle of the top edge, (6,4,0), and rests on it through
        // BottomCenter. Its height 0.8 is HeightFactor 0.2 × SIZE_Y 4.
        string definition = $"{outline} | Hatch ANSI31 filling {outline} | MText \"12x4\" at (6,4,0) height 0.8 BottomCenter";
        Assert.Equal(new[] { "(0,0,0) " + definition, "(20,0,0) " + definition },
            Draw("SIZE_X=12 SIZE_Y=4 jig=jigStamp hatch=true label/Position=Top label/HeightFactor=0.2", "0,0\n20,0\n"));
        Assert.Equal(PromptStatus.OK, Recipe.ReturnStatus);
    }

    [Fact]
    public void ArrayPlacesOneWidthApartTowardsTheSecondPick()
    {
        // The picks are 35 apart and the width is the outline's X extent of 10, so floor(35/10) =
        // 3 references are placed 10 apart toward the second pick.
        string[] placed = Draw("SIZE_X=10 SIZE_Y=2 jig=jigArray hatch=false label/Position=Top label/HeightFactor=0.5", "0,0\n0,-35\n");
        Assert.Equal(new[] { "(0,0,0)", "(0,-10,0)", "(0,-20,0)" }, placed.Select(p => p.Split(' ')[0]));
        Assert.Equal(PromptStatus.OK, Recipe.ReturnStatus);
    }

    [Fact]
    public void BookendsPlacesTheRightHalfFirstTheLeftHalfLastAndTypicalsBetween()
    {
        const string strokes = "Polyline closed (1,-1) (3,1) | Polyline closed (1,1) (3,3) | ";
        const string right = "Polyline closed (2,0) (4,0) (4,2) (2,2) (1,1) (3,1) (2,0)";
        const string left = "Polyline closed (2,0) (0,0) (0,2) (2,2) (1,1) (3,1) (2,0)";
        const string typical = "Polyline closed (0,0) (4,0) (4,2) (0,2) | Hatch ANSI31 filling Polyline closed (0,0) (4,0) (4,2) (0,2) | MText \"4x2\" at (2,1,0) height 0.5 MiddleCenter";
        // With the picks 20 apart and a typical 4 wide, the start piece goes at 0 and typicals at
        // 4 to 16, since the loop stops short of 20. The end piece goes at 20.
        Assert.Equal(new[] { $"(0,0,0) {strokes}{right} | Hatch ANSI31 filling {right}" }
                .Concat(new[] { 4, 8, 12, 16 }.Select(x => $"({x},0,0) {typical}"))
                .Concat(new[] { $"(20,0,0) {strokes}{left} | Hatch ANSI31 filling {left}" }),
            Draw("SIZE_X=4 SIZE_Y=2 jig=jigBookends hatch=true label/Position=Middle label/HeightFactor=0.25", "0,0\n20,0\n"));
        Assert.Equal(PromptStatus.OK, Recipe.ReturnStatus);
    }

    [Fact]
    public void LabelGoesBelowForBottomAndInTheMiddleOtherwise()
    {
        Draw("SIZE_X=10 SIZE_Y=2 jig=none hatch=false label/Position=Bottom label/HeightFactor=0.5");
        // Bottom puts the label 0.2 below the bottom edge, hanging from TopCenter. Its height is 1
        // = 0.5 × SIZE_Y 2.
        Assert.Equal("MText \"10x2\" at (5,-0.2,0) height 1 TopCenter", Host.BlockDefinitions.Values.Single().Last().ToString());
        Draw("SIZE_X=10 SIZE_Y=2 jig=none hatch=false label/Position=Left label/HeightFactor=0.5");
        // Left falls back to the centre (5,1) with MiddleCenter.
        Assert.Equal("MText \"10x2\" at (5,1,0) height 1 MiddleCenter", Host.BlockDefinitions.Values.Single().Last().ToString());
    }

    [Fact]
    public void AnUnknownJigBuildsTheDefinitionAndPlacesNothing()
    {
        Assert.Empty(Draw("SIZE_X=6 SIZE_Y=3 jig=jigNone hatch=true label/Position=Top label/HeightFactor=0.1", "0,0\n"));
        // The outline, hatch and label are built even though nothing is placed, and ReturnStatus
        // keeps the None set by Reset.
        Assert.Equal(3, Host.BlockDefinitions.Values.Single().Count);
        Assert.Equal(PromptStatus.None, Recipe.ReturnStatus);
    }

    [Fact]
    public void AFailedRectangleIsAbortedAndItsErrorReachesTheCallerBeforeAnyPlacement()
    {
        // SIZE_Y=0 gives a zero-area outline whose hatch throws. Nothing is stored or placed, and
        // ReturnStatus stays None.
        Assert.Throws<Autodesk.AutoCAD.Runtime.Exception>(() => Draw("SIZE_X=4 SIZE_Y=0 jig=jigStamp hatch=true label/Position=Top label/HeightFactor=0.2", "0,0\n"));
        Assert.Empty(Host.CurrentSpace);
        Assert.Empty(Host.BlockDefinitions);
        Assert.Equal(PromptStatus.None, Recipe.ReturnStatus);
    }
}

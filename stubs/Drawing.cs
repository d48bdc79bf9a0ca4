// Stand-in for the CAD host: its geometry, entities, errors, point input and state, only as far as
// the recipes, the host's part (Program.cs) and the tests use them. Not the real host.
using System;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.Geometry
{
    public struct Point2d
    {
        public Point2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
        public override string ToString() => FormattableString.Invariant($"({X},{Y})");
    }

    public struct Point3d
    {
        public Point3d(double[] xyz) : this(xyz[0], xyz[1], xyz[2]) { }
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public override string ToString() => FormattableString.Invariant($"({X},{Y},{Z})");
    }

    public class Point2dCollection : List<Point2d> { }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Entity
    {
        public string Layer { get; set; }
    }

    public class Polyline : Entity
    {
        public Point2dCollection Vertices { get; set; }
        public bool Closed { get; set; }
        public override string ToString() => $"Polyline {(Closed ? "closed" : "open")} {string.Join(" ", Vertices)}";
    }

    public enum HatchPatternType { PreDefined }

    public class Hatch : Entity
    {
        public HatchPatternType PatternType { get; private set; }
        public string PatternName { get; private set; }
        public Polyline Boundary { get; set; }

        public void SetHatchPattern(HatchPatternType type, string name)
        {
            PatternType = type;
            PatternName = name;
        }

        public override string ToString() => $"Hatch {PatternName} filling {Boundary}";
    }

    public enum AttachmentPoint { TopLeft = 1, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }

    public class MText : Entity
    {
        public string Contents { get; set; }
        public Point3d Location { get; set; }
        public double TextHeight { get; set; }
        public AttachmentPoint Attachment { get; set; }
        public override string ToString() => FormattableString.Invariant($"MText \"{Contents}\" at {Location} height {TextHeight} {Attachment}");
    }

    public class BlockReference : Entity
    {
        /// <summary>
        /// AutoCAD's BlockReference constructor takes the block table record's ObjectId. This one
        /// takes the definition's name, which serves as the key into Host.BlockDefinitions.
        /// </summary>
        public BlockReference(Point3d position, string name) { Position = position; Name = name; }
        public string Name { get; }
        public Point3d Position { get; }
        public override string ToString() => $"BlockReference {Name} at {Position}";
    }
}

namespace Autodesk.AutoCAD.Runtime
{
    public class Exception : System.Exception
    {
        public Exception(string message) : base(message) { }
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None, OK, Cancel, Error }

    /// <summary>
    /// AutoCAD's Editor is an instance class whose GetPoint returns a PromptPointResult carrying a
    /// status. Here it is static, reads standard input, always sets z to 0 and gives null at a
    /// blank line or end of input.
    /// </summary>
    public static class Editor
    {
        // The user's pick as "x,y" on standard input; null when the user picks no more.
        public static Point3d? GetPoint(string prompt)
        {
            Console.Write(prompt + ": ");
            string line = Console.ReadLine();
            if (string.IsNullOrWhiteSpace(line))
                return null;
            string[] xy = line.Split(',');
            return new Point3d(double.Parse(xy[0], CultureInfo.InvariantCulture), double.Parse(xy[1], CultureInfo.InvariantCulture), 0);
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Host
    {
        // The named values that the component manager hands a recipe: "SIZE_X", "jig", "label/Position".
        public static readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public static readonly Dictionary<string, List<Entity>> BlockDefinitions = new Dictionary<string, List<Entity>>();
        public static readonly List<Entity> CurrentSpace = new List<Entity>();

        public static string Value(string name)
        {
            string value;
            if (!Values.TryGetValue(name, out value))
                throw new Runtime.Exception("The component has no value " + name);
            return value;
        }

        public static void Reset()
        {
            Values.Clear();
            BlockDefinitions.Clear();
            CurrentSpace.Clear();
            Aec.Recipe.Utilities.Recipe.ReturnStatus = EditorInput.PromptStatus.None;
        }
    }
}

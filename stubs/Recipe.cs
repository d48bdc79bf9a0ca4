// Stand-in for the CAD host's recipe API: component builders, the component's values and the jigs,
// only as far as the recipes call them. Not the real host.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Aec.Recipe
{
    public class RecipeInformationAccess { }

    public abstract class ComponentBuilder
    {
        private Polyline previousBoundary;

        protected ComponentBuilder(RecipeInformationAccess info) { }

        public abstract void AddToDatabase(Entity entity);

        public void SetToDefaultProperties(Entity entity) => entity.Layer = "0";

        public void AddPolyline(Polyline polyline, Point2dCollection points, bool closed)
        {
            polyline.Vertices = points;
            polyline.Closed = closed;
            AddToDatabase(polyline);
            previousBoundary = polyline;
        }

        public void AddHatchToPreviousBoundary(Hatch hatch, bool associative)
        {
            Point2dCollection p = previousBoundary?.Vertices ?? new Point2dCollection();
            double twiceArea = p.Select((a, i) => a.X * p[(i + 1) % p.Count].Y - p[(i + 1) % p.Count].X * a.Y).Sum();
            if (Math.Abs(twiceArea) < 1e-12)
                throw new AutoCAD.Runtime.Exception("A boundary of zero area can't be hatched");
            hatch.Boundary = previousBoundary;
            AddToDatabase(hatch);
        }
    }

    public class ComponentBuilderBlockDefinition : ComponentBuilder
    {
        private static int lastNumber;
        private string name;
        private List<Entity> entities;
        private bool aborted;

        public ComponentBuilderBlockDefinition(RecipeInformationAccess info) : base(info) { }

        public void Start()
        {
            name = "*U" + ++lastNumber;
            entities = new List<Entity>();
            aborted = false;
        }

        public void Abort()
        {
            aborted = true;
            entities.Clear();
        }

        public void EndOrAbort()
        {
            if (!aborted)
                Host.BlockDefinitions[name] = entities;
        }

        public BlockReference GetNewReference() => new BlockReference(new Point3d(0, 0, 0), name);

        public override void AddToDatabase(Entity entity) => entities.Add(entity);
    }

    public class ComponentBuilderCurrentSpace : ComponentBuilder
    {
        public ComponentBuilderCurrentSpace(RecipeInformationAccess info) : base(info) { }

        public override void AddToDatabase(Entity entity) => Host.CurrentSpace.Add(entity);
    }
}

namespace Autodesk.Aec.Recipe.Utilities
{
    public static class Database
    {
        // Drawing units are the database's units.
        public static double GetFieldValueDoubleUnitDependent(string name) => double.Parse(Host.Value(name), CultureInfo.InvariantCulture);
    }

    public static class Palette
    {
        public static string GetPropertyValueString(string name) => Host.Value(name);
        public static bool GetPropertyValueBool(string name) => bool.Parse(Host.Value(name));
    }

    public static class Recipe
    {
        public static PromptStatus ReturnStatus { get; set; }
        public static string GetDataValueString(string group, string name) => Host.Value(group + "/" + name);
        public static double GetDataValueDouble(string group, string name) => double.Parse(Host.Value(group + "/" + name), CultureInfo.InvariantCulture);
    }

    public static class JigUtilities
    {
        public static PromptStatus StampIt(ComponentBuilderBlockDefinition builder)
        {
            BlockReference typical = builder.GetNewReference();
            ComponentBuilderCurrentSpace currentSpace = new ComponentBuilderCurrentSpace(null);
            int placed = 0;
            for (Point3d? at; (at = Editor.GetPoint("Insertion point")) != null; placed++)
                Place(currentSpace, typical, at.Value);
            return placed > 0 ? PromptStatus.OK : PromptStatus.Cancel;
        }

        public static PromptStatus LinearArrayIt(ComponentBuilderBlockDefinition builder)
        {
            BlockReference typical = builder.GetNewReference();
            Point3d start, end;
            PromptStatus status = GetStartAndEnd(out start, out end);
            if (status != PromptStatus.OK)
                return status;
            ComponentBuilderCurrentSpace currentSpace = new ComponentBuilderCurrentSpace(null);
            double length = Distance(start, end), width = Width(typical);
            for (int i = 0; i < Math.Max(1, (int)Math.Floor(length / width)); i++)
                Place(currentSpace, typical, Along(start, end, i * width));
            return status;
        }

        public static PromptStatus Bookends(ComponentBuilderCurrentSpace currentSpace, BlockReference startPiece, BlockReference endPiece, BlockReference typical, bool flag)
        {
            Point3d start, end;
            PromptStatus status = GetStartAndEnd(out start, out end);
            if (status != PromptStatus.OK)
                return status;
            Place(currentSpace, startPiece, start);
            double length = Distance(start, end), width = Width(typical);
            for (double along = width; along < length - 1e-9; along += width)
                Place(currentSpace, typical, Along(start, end, along));
            Place(currentSpace, endPiece, end);
            return status;
        }

        private static PromptStatus GetStartAndEnd(out Point3d start, out Point3d end)
        {
            start = end = default(Point3d);
            Point3d? first = Editor.GetPoint("Start point"), second = first == null ? null : Editor.GetPoint("End point");
            if (second == null)
                return PromptStatus.Cancel;
            start = first.Value;
            end = second.Value;
            return PromptStatus.OK;
        }

        private static void Place(ComponentBuilder space, BlockReference piece, Point3d at) =>
            space.AddToDatabase(new BlockReference(at, piece.Name));

        private static double Distance(Point3d a, Point3d b) => Math.Sqrt(Math.Pow(b.X - a.X, 2) + Math.Pow(b.Y - a.Y, 2));

        private static Point3d Along(Point3d start, Point3d end, double along)
        {
            double length = Distance(start, end), f = length == 0 ? 0 : along / length;
            return new Point3d(start.X + f * (end.X - start.X), start.Y + f * (end.Y - start.Y), 0);
        }

        // The X extent of the definition's polylines.
        private static double Width(BlockReference piece)
        {
            IEnumerable<double> xs = Host.BlockDefinitions[piece.Name].OfType<Polyline>().SelectMany(p => p.Vertices).Select(v => v.X);
            return xs.Max() - xs.Min();
        }
    }
}

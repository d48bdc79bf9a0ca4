// Stand-in for the CAD host's part that starts a recipe:
//   mono CadHost.exe <recipe assembly> <Type.Method> [name=value ...]
// loads the assembly, hands the recipe the values, calls the function and prints the drawing.
using System;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

public static class Program
{
    public static int Main(string[] args)
    {
        for (int i = 2; i < args.Length; i++)
            Host.Values[args[i].Substring(0, args[i].IndexOf('='))] = args[i].Substring(args[i].IndexOf('=') + 1);
        int dot = args[1].LastIndexOf('.');
        Type type = Assembly.LoadFrom(args[0]).GetType(args[1].Substring(0, dot), true);
        MethodInfo function = type.GetMethod(args[1].Substring(dot + 1));
        try
        {
            function.Invoke(function.IsStatic ? null : Activator.CreateInstance(type), new object[] { null });
        }
        catch (TargetInvocationException e)
        {
            Console.Error.WriteLine("error: " + e.InnerException.Message);
            return 1;
        }
        Console.WriteLine();
        foreach (var definition in Host.BlockDefinitions)
        {
            Console.WriteLine("block definition " + definition.Key);
            foreach (Entity entity in definition.Value)
                Console.WriteLine("  " + entity);
        }
        foreach (Entity entity in Host.CurrentSpace)
            Console.WriteLine(entity);
        Console.WriteLine("ReturnStatus " + Autodesk.Aec.Recipe.Utilities.Recipe.ReturnStatus);
        return 0;
    }
}

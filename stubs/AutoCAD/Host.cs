// Stand-in for the CAD host program: opens an empty drawing, loads the plug-ins named on its
// command line, and runs their commands, and its own POINT and LIST, as they are typed.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD
{
    public static class Host
    {
        private static readonly Dictionary<string, MethodInfo> commands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);

        public static int Main(string[] args)
        {
            // Plug-ins reference this program as they do the real host's assemblies.
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
                new AssemblyName(e.Name).Name == "acad" ? typeof(Host).Assembly : null;
            Open(args.Select(path => Assembly.LoadFrom(Path.GetFullPath(path))).ToArray());
            Console.WriteLine("Commands: " + string.Join(", ", commands.Keys));
            Run();
            return 0;
        }

        /// <summary>Opens a fresh, empty drawing and finds the plug-ins' commands.</summary>
        public static void Open(params Assembly[] plugins)
        {
            Application.DocumentManager.MdiActiveDocument = new Document();
            commands.Clear();
            foreach (var method in plugins.SelectMany(a => a.GetTypes()).SelectMany(t => t.GetMethods()))
            {
                var attribute = method.GetCustomAttribute<CommandMethodAttribute>();
                if (attribute != null) commands[attribute.GlobalName] = method;
            }
        }

        /// <summary>Reads commands from standard input until its end.</summary>
        public static void Run()
        {
            string line;
            while ((line = Editor.Ask("\nCommand: ")) != null)
            {
                if (line.Length > 0) Execute(line);
            }
            Console.WriteLine();
        }

        public static void Execute(string name)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            try
            {
                if (name.Equals("POINT", StringComparison.OrdinalIgnoreCase)) AddPoint(doc);
                else if (name.Equals("LIST", StringComparison.OrdinalIgnoreCase)) List(doc);
                else if (commands.TryGetValue(name, out var method))
                {
                    object target = null;
                    if (!method.IsStatic && !doc.CommandObjects.TryGetValue(method.DeclaringType, out target))
                        doc.CommandObjects[method.DeclaringType] = target = Activator.CreateInstance(method.DeclaringType);
                    method.Invoke(target, null);
                }
                else Console.WriteLine("Unknown command \"" + name.ToUpperInvariant() + "\".");
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("Error: " + ((ex as TargetInvocationException)?.InnerException ?? ex));
            }
        }

        private static void AddPoint(Document doc)
        {
            string line = Editor.Ask("Specify a point (x,y[,z]): ");
            if (line == null) return;
            double[] c = line.Split(',').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
            var model = (BlockTableRecord)((BlockTable)doc.Database.BlockTableId.GetObject(OpenMode.ForRead))[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForWrite);
            model.AppendEntity(new DBPoint(new Point3d(c[0], c[1], c.Length > 2 ? c[2] : 0)));
        }

        private static void List(Document doc)
        {
            // Lists every object without asking for a selection. AutoCAD's LIST first prompts
            // "Select objects" and lists only the chosen ones.
            foreach (var obj in doc.Database.Objects.Where(o => !(o is BlockTable || o is BlockTableRecord)))
                Console.WriteLine("{0:X} {1} {2}", obj.Handle, obj.DxfName, obj.Describe());
        }
    }
}

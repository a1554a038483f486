// Stand-in for the CAD host's managed API: only the types and members that the plug-ins call.
// Prompts are asked on the command line (standard input and output); there is no view.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.Runtime
{
    [AttributeUsage(AttributeTargets.Method)]
    public class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public string GlobalName { get; }
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    public struct Point2d
    {
        public Point2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
    }

    public struct Point3d
    {
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "{0:0.####},{1:0.####},{2:0.####}", X, Y, Z);
    }
}

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByAci = 195 }

    public class Color
    {
        public short ColorIndex { get; private set; }
        /// <summary>
        /// The method is ignored, so any call yields an index colour. AutoCAD's FromColorIndex
        /// reads the index according to the method given.
        /// </summary>
        public static Color FromColorIndex(ColorMethod method, short index) => new Color { ColorIndex = index };
        public override string ToString() => ColorIndex.ToString();
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
        public static object AcadApplication { get; } = new AcadApplication();

        /// <summary>
        /// The owner and persistSizeAndPosition are ignored here. AutoCAD parents the form to the
        /// given window and can remember the form's size and position.
        /// </summary>
        public static System.Windows.Forms.DialogResult ShowModalDialog(IntPtr owner, System.Windows.Forms.Form formToShow, bool persistSizeAndPosition)
            => formToShow.ShowDialog();
    }

    public class AcadApplication
    {
        // There is no view to zoom.
        public void ZoomExtents() { }
    }

    public class DocumentCollection
    {
        public Document MdiActiveDocument { get; internal set; }
    }

    public class Document
    {
        public Editor Editor { get; } = new Editor();
        public Database Database { get; } = new Database();
        internal Civil.ApplicationServices.CivilDocument CivilDocument;
        internal readonly Dictionary<Type, object> CommandObjects = new Dictionary<Type, object>();
        /// <summary>
        /// The returned lock holds nothing. AutoCAD's LockDocument locks the document until the
        /// lock is disposed.
        /// </summary>
        public IDisposable LockDocument() => new DocumentLock();
    }

    public class DocumentLock : IDisposable
    {
        public void Dispose() { }
    }

    public class Window
    {
        public IntPtr Handle => IntPtr.Zero;
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => ApplicationServices.Application.DocumentManager;
        public static Window MainWindow { get; } = new Window();
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead, ForWrite, ForNotify }

    public enum DxfCode { Start = 0 }

    public struct ObjectId
    {
        internal ObjectId(DBObject obj) { Object = obj; }
        internal DBObject Object { get; }
        public bool IsNull => Object == null;
        /// <summary>
        /// The mode is ignored, and no transaction is needed. AutoCAD's ObjectId.GetObject opens
        /// through the top transaction and throws when there is none.
        /// </summary>
        public DBObject GetObject(OpenMode mode) => Object ?? throw new InvalidOperationException("eNullObjectId");
    }

    public class DBObject
    {
        public long Handle { get; internal set; }
        public ObjectId ObjectId => new ObjectId(this);
        public virtual string DxfName => GetType().Name.ToUpperInvariant();
        /// <summary>
        /// This does nothing, because objects here carry no open mode. AutoCAD's UpgradeOpen turns
        /// an object opened for read into one opened for write.
        /// </summary>
        public void UpgradeOpen() { }
        public virtual string Describe() => "";
    }

    public class Entity : DBObject
    {
        /// <summary>
        /// This sets nothing. AutoCAD's SetDatabaseDefaults gives the entity the drawing's current
        /// layer, colour, linetype and similar settings.
        /// </summary>
        public void SetDatabaseDefaults() { }
    }

    public class DBPoint : Entity
    {
        public DBPoint(Geometry.Point3d position) { Position = position; }
        public Geometry.Point3d Position { get; set; }
        public override string DxfName => "POINT";
        public override string Describe() => "at " + Position;
    }

    public class Circle : Entity
    {
        public Geometry.Point3d Center { get; set; }
        public double Radius { get; set; }
        public override string Describe() => string.Format(CultureInfo.InvariantCulture, "center {0} radius {1:0.####}", Center, Radius);
    }

    public class BlockTableRecord : DBObject
    {
        public const string ModelSpace = "*Model_Space";
        internal Database Database;

        public ObjectId AppendEntity(Entity entity) => Database.Add(entity);
    }

    public class BlockTable : DBObject
    {
        internal BlockTableRecord Model;
        /// <summary>
        /// Only *Model_Space resolves, and every other name throws. A real drawing's block table
        /// also holds *Paper_Space and its block definitions.
        /// </summary>
        public ObjectId this[string name] => name == BlockTableRecord.ModelSpace ? Model.ObjectId : throw new KeyNotFoundException(name);
    }

    /// <summary>Holds every object of the drawing; changes take effect at once.</summary>
    public class Database
    {
        private long nextHandle = 0x20;
        private readonly List<DBObject> objects = new List<DBObject>();

        public Database()
        {
            var table = new BlockTable { Model = new BlockTableRecord { Database = this } };
            BlockTableId = Add(table);
            Add(table.Model);
        }

        public ObjectId BlockTableId { get; }
        public TransactionManager TransactionManager { get; } = new TransactionManager();
        public IEnumerable<DBObject> Objects => objects;

        internal ObjectId Add(DBObject obj)
        {
            if (obj.Handle == 0)
            {
                obj.Handle = nextHandle++;
                objects.Add(obj);
            }
            return obj.ObjectId;
        }
    }

    public class TransactionManager
    {
        public Transaction StartTransaction() => new Transaction();
    }

    /// <summary>Rolls nothing back: every change is already made.</summary>
    public class Transaction : IDisposable
    {
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        /// <summary>
        /// This does nothing, because AppendEntity has already put the object in the drawing. In
        /// AutoCAD this call ties the new object to the transaction, so that it is committed or
        /// aborted with it.
        /// </summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { }
        public void Commit() { }
        public void Dispose() { }
    }

    public struct TypedValue
    {
        public TypedValue(int typeCode, object value) { TypeCode = typeCode; Value = value; }
        public int TypeCode { get; }
        public object Value { get; }
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Error = -5001, Cancel = -5002, OK = 5100 }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string result) { Status = status; StringResult = result; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
    }

    public class KeywordCollection : List<string>
    {
        public string Default { get; set; }
    }

    public class PromptKeywordOptions
    {
        public PromptKeywordOptions(string message) { Message = message; }
        public string Message { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AllowNone { get; set; }
    }

    public class SelectionFilter
    {
        public SelectionFilter(TypedValue[] values) { Values = values; }
        internal TypedValue[] Values { get; }

        internal bool Passes(DBObject obj) => Values.Where(v => v.TypeCode == (int)DxfCode.Start)
            .All(v => string.Equals(obj.DxfName, (string)v.Value, StringComparison.OrdinalIgnoreCase));
    }

    public class SelectionSet
    {
        private readonly ObjectId[] ids;
        internal SelectionSet(ObjectId[] ids) { this.ids = ids; }
        public int Count => ids.Length;
        public ObjectId[] GetObjectIds() => (ObjectId[])ids.Clone();
    }

    public class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value) { Status = status; Value = value; }
        public PromptStatus Status { get; }
        public SelectionSet Value { get; }
    }

    public class Editor
    {
        public void WriteMessage(string message, params object[] parameter)
            => Console.Write(parameter.Length == 0 ? message : string.Format(message, parameter));

        /// <summary>Prints the prompt and reads a line; null when the user cancels (ESC) or the input ends.</summary>
        internal static string Ask(string prompt)
        {
            Console.Write(prompt);
            string line = Console.In.ReadLine()?.Trim();
            return line == null || line.Equals("ESC", StringComparison.OrdinalIgnoreCase) ? null : line;
        }

        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            var keywords = options.Keywords;
            string prompt = options.Message.TrimEnd() + " [" + string.Join("/", keywords) + "]"
                + (string.IsNullOrEmpty(keywords.Default) ? "" : " <" + keywords.Default + ">") + ": ";
            while (true)
            {
                string line = Ask(prompt);
                if (line == null) return new PromptResult(PromptStatus.Cancel, "");
                if (line.Length == 0 && !string.IsNullOrEmpty(keywords.Default)) return new PromptResult(PromptStatus.OK, keywords.Default);
                if (line.Length == 0 && options.AllowNone) return new PromptResult(PromptStatus.None, "");
                string keyword = keywords.FirstOrDefault(k => k.Equals(line, StringComparison.OrdinalIgnoreCase));
                if (keyword != null) return new PromptResult(PromptStatus.OK, keyword);
                Console.WriteLine("Invalid option keyword.");
            }
        }

        /// <summary>Reads ALL or the handles that LIST prints, and keeps the objects that pass the filter.</summary>
        public PromptSelectionResult GetSelection(SelectionFilter filter)
        {
            string line = Ask("Select objects: ");
            if (line == null) return new PromptSelectionResult(PromptStatus.Cancel, null);
            var entities = ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.Objects.OfType<Entity>();
            if (!line.Equals("ALL", StringComparison.OrdinalIgnoreCase))
            {
                var handles = new HashSet<string>(line.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries), StringComparer.OrdinalIgnoreCase);
                entities = entities.Where(e => handles.Contains(e.Handle.ToString("X")));
            }
            ObjectId[] ids = entities.Where(filter.Passes).Select(e => e.ObjectId).ToArray();
            Console.WriteLine(ids.Length + " found");
            return ids.Length == 0
                ? new PromptSelectionResult(PromptStatus.Error, null)
                : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(ids));
        }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    using DialogResult = System.Windows.Forms.DialogResult;

    /// <summary>A file dialog with the host's file dialogs switched off: it asks on the command line.</summary>
    public abstract class CommandLineFileDialog
    {
        private readonly string title, defaultName;

        protected CommandLineFileDialog(string title, string defaultName)
        {
            this.title = title;
            this.defaultName = defaultName;
        }

        public string Filename { get; private set; }

        public DialogResult ShowDialog()
        {
            string line = Editor.Ask(title + (string.IsNullOrEmpty(defaultName) ? "" : " <" + defaultName + ">") + ": ");
            Filename = string.IsNullOrEmpty(line) ? defaultName : line;
            return line == null || string.IsNullOrEmpty(Filename) ? DialogResult.Cancel : DialogResult.OK;
        }
    }

    public class OpenFileDialog : CommandLineFileDialog
    {
        public enum OpenFileDialogFlags { Default = 0 }

        public OpenFileDialog(string title, string defaultName, string extension, string dialogName, OpenFileDialogFlags flags)
            : base(title, defaultName) { }
    }

    public class SaveFileDialog : CommandLineFileDialog
    {
        public enum SaveFileDialogFlags { Default = 0 }

        public SaveFileDialog(string title, string defaultName, string extension, string dialogName, SaveFileDialogFlags flags)
            : base(title, defaultName) { }
    }
}

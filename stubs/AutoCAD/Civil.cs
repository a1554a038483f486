// Stand-in for the Civil edition's managed API: COGO points, point groups and point styles,
// with only the members that the plug-ins call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using AcadApplication = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.Civil.ApplicationServices
{
    public static class CivilApplication
    {
        public static CivilDocument ActiveDocument
        {
            get
            {
                var doc = AcadApplication.DocumentManager.MdiActiveDocument;
                return doc.CivilDocument ?? (doc.CivilDocument = new CivilDocument(doc.Database));
            }
        }
    }

    public class CivilDocument
    {
        internal CivilDocument(Database db)
        {
            CogoPoints = new CogoPointCollection(db);
            PointGroups = new PointGroupCollection(db, CogoPoints);
            Styles = new StylesRoot(db);
        }

        public CogoPointCollection CogoPoints { get; }
        public PointGroupCollection PointGroups { get; }
        public StylesRoot Styles { get; }
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public class CogoPoint : Entity
    {
        internal CogoPoint(uint number, Point3d location)
        {
            PointNumber = number;
            Easting = location.X;
            Northing = location.Y;
            Elevation = location.Z;
        }

        public uint PointNumber { get; }
        /// <summary>
        /// Easting and Northing cannot be changed after creation here, though Civil 3D's CogoPoint
        /// lets both be set.
        /// </summary>
        public double Easting { get; }
        public double Northing { get; }
        public double Elevation { get; set; }
        public string RawDescription { get; set; }
        public ObjectId LabelStyleId { get; set; }
        public override string DxfName => "AECC_COGO_POINT";
        public override string Describe() => string.Format(CultureInfo.InvariantCulture,
            "number {0} easting {1:0.###} northing {2:0.###} elevation {3:0.###} description \"{4}\"", PointNumber, Easting, Northing, Elevation, RawDescription);
    }

    public class CogoPointCollection
    {
        private readonly Database db;
        internal CogoPointCollection(Database db) { this.db = db; }

        internal IEnumerable<CogoPoint> Points => db.Objects.OfType<CogoPoint>();
        public int Count => Points.Count();

        /// <summary>Adds a point with the next free point number.</summary>
        public ObjectId Add(Point3d location, bool useNextPointNumber)
        {
            var used = new HashSet<uint>(Points.Select(p => p.PointNumber));
            uint number = 1;
            while (used.Contains(number)) number++;
            return db.Add(new CogoPoint(number, location));
        }

        public ObjectId GetPointByPointNumber(uint pointNumber)
            => (Points.FirstOrDefault(p => p.PointNumber == pointNumber) ?? throw new ArgumentException("No point " + pointNumber)).ObjectId;
    }

    public abstract class PointGroupQuery { }

    public class StandardPointGroupQuery : PointGroupQuery
    {
        /// <summary>
        /// This is the only criterion here. Civil 3D's standard query also has exclude numbers and
        /// include or exclude lists for descriptions, names and elevations.
        /// </summary>
        public string IncludeNumbers { get; set; }

        /// <summary>True when the number lies in one of the ranges, as in "1-3,5,7-8".</summary>
        internal bool Includes(uint number) => (IncludeNumbers ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(range => range.Split('-').Select(n => uint.Parse(n.Trim())).ToArray())
            .Any(bounds => number >= bounds[0] && number <= bounds[bounds.Length - 1]);
    }

    public class PointGroup : DBObject
    {
        private readonly CogoPointCollection points;
        private readonly bool allPoints;
        private PointGroupQuery query;
        private uint[] members = new uint[0];

        internal PointGroup(string name, CogoPointCollection points, bool allPoints)
        {
            Name = name;
            this.points = points;
            this.allPoints = allPoints;
        }

        public string Name { get; }
        public string Description { get; set; }
        public ObjectId PointStyleId { get; set; }
        public ObjectId PointLabelStyleId { get; set; }
        public int PointsCount => GetPointNumbers().Length;
        public override string DxfName => "AECC_POINT_GROUP";

        public uint[] GetPointNumbers() => allPoints ? points.Points.Select(p => p.PointNumber).ToArray() : (uint[])members.Clone();
        public void SetQuery(PointGroupQuery query) { this.query = query; }

        /// <summary>Makes the group's points those whose numbers the query includes.</summary>
        public void Update()
        {
            // Any other query type leaves the members unchanged.
            if (query is StandardPointGroupQuery standard)
                members = points.Points.Select(p => p.PointNumber).Where(standard.Includes).ToArray();
        }

        public override string Describe() => string.Format("name \"{0}\" description \"{1}\" style \"{2}\" points {3}",
            Name, Description, (PointStyleId.IsNull ? null : (PointStyle)PointStyleId.GetObject(OpenMode.ForRead))?.Name,
            string.Join(",", GetPointNumbers().OrderBy(n => n)));
    }

    public class PointGroupCollection : IEnumerable<ObjectId>
    {
        private readonly Database db;
        private readonly CogoPointCollection points;

        internal PointGroupCollection(Database db, CogoPointCollection points)
        {
            this.db = db;
            this.points = points;
            AllPointsPointGroupId = db.Add(new PointGroup("_All Points", points, true));
        }

        private IEnumerable<PointGroup> Groups => db.Objects.OfType<PointGroup>();
        public int Count => Groups.Count();
        public ObjectId AllPointsPointGroupId { get; }
        public bool Contains(string name) => Groups.Any(g => g.Name == name);

        public ObjectId Add(string name)
            => Contains(name) ? throw new ArgumentException("Duplicate group name " + name) : db.Add(new PointGroup(name, points, false));

        public IEnumerator<ObjectId> GetEnumerator() => Groups.Select(g => g.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public enum PointMarkerDisplayType { UseSymbolForMarker, UseCustomMarker, UseAutoCADPoint }
    public enum CustomMarkerType { CustomMarkerDot, CustomMarkerNone, CustomMarkerPlus, CustomMarkerX, CustomMarkerLineUp }
    public enum CustomMarkerSuperimposeType { None, Circle, Square, SquareCircle }

    public class DisplayStyle
    {
        public AutoCAD.Colors.Color Color { get; set; }
        public bool Visible { get; set; }
    }

    public class PointStyle : DBObject
    {
        private readonly DisplayStyle plan = new DisplayStyle(), model = new DisplayStyle();
        internal PointStyle(string name) { Name = name; }

        public string Name { get; }
        public PointMarkerDisplayType MarkerType { get; set; }
        public CustomMarkerType CustomMarkerStyle { get; set; }
        public CustomMarkerSuperimposeType CustomMarkerSuperimposeStyle { get; set; }
        public override string DxfName => "AECC_POINT_STYLE";

        public DisplayStyle GetMarkerDisplayStylePlan() => plan;
        public DisplayStyle GetMarkerDisplayStyleModel() => model;
        public override string Describe() => string.Format("name \"{0}\" marker {1} {2} superimpose {3} plan color {4} visible {5}",
            Name, MarkerType, CustomMarkerStyle, CustomMarkerSuperimposeStyle, plan.Color, plan.Visible);
    }

    public class PointStyleCollection : IEnumerable<ObjectId>
    {
        private readonly Database db;
        internal PointStyleCollection(Database db) { this.db = db; }

        private IEnumerable<PointStyle> Styles => db.Objects.OfType<PointStyle>();
        public bool Contains(string name) => Styles.Any(s => s.Name == name);

        public ObjectId Add(string name)
            => Contains(name) ? throw new ArgumentException("Duplicate style name " + name) : db.Add(new PointStyle(name));

        public IEnumerator<ObjectId> GetEnumerator() => Styles.Select(s => s.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class StylesRoot
    {
        internal StylesRoot(Database db) { PointStyles = new PointStyleCollection(db); }
        public PointStyleCollection PointStyles { get; }
    }
}

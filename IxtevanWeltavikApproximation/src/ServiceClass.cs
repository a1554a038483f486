/*
 * Handles the AutoCAD selection and reading steps for the circle-fitting commands. Select prompts
 * the user for entities of a given type, and GetData reads the chosen points as 2D coordinates.
 * Callers run Select first and pass its non-null result to GetData.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using System.Collections.Generic;

namespace Ixtevan.Weltavik.Approximation
{
    public static class ServiceClass
    {
        public static SelectionSet Select(string str)
        {
            Document ac_doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ac_ed = ac_doc.Editor;

            // A DxfCode.Start filter matches on the entity type name, so with "POINT" only point
            // entities can be picked.
            TypedValue[] ent_filter = new TypedValue[] { new TypedValue((int)DxfCode.Start, str) };
            SelectionFilter filter_ent = new SelectionFilter(ent_filter);

            PromptSelectionResult select_res = ac_ed.GetSelection(filter_ent);
            // The value is returned without checking the prompt status; callers treat null as no
            // selection.
            return select_res.Value;  
        }

        /// <summary>
        /// The positions of the selected POINT entities, in the order of the selection.
        /// </summary>
        public static List<Point2d> GetData(SelectionSet ss)
        {
            List<Point2d> data = new List<Point2d>();
            Database ac_db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            // One transaction covers all the reads and is committed after the loop.
            using (Transaction ts = ac_db.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in ss.GetObjectIds())
                {
                    DBPoint point = ts.GetObject(id, OpenMode.ForRead) as DBPoint;
                    // The Z coordinate is dropped when the position is copied into a Point2d.
                    data.Add(new Point2d(point.Position.X, point.Position.Y));
                }
                ts.Commit();
            }
            return data;
        }
    }
}

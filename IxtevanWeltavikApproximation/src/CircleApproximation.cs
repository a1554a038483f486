/*
 * Fits a circle by least squares to POINT entities the user selects, and draws it in model space.
 * Both commands start the same way: they select points through ServiceClass, need at least four,
 * turn them into 2D coordinates and pass them to their own solver. CAP1 builds a 2x2 linear system
 * from averages of the raw coordinates. CAP2 first shifts the points to their mean and solves on
 * the centred sums. Each solver skips drawing when its determinant is exactly zero; otherwise it
 * passes centre and radius to BuildCircle, which adds the circle in one committed transaction.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Ixtevan.Weltavik.Approximation
{
    public static class CircleApproximation
    {
        [CommandMethod("CAP1")]
        public static void CAP1()
        {
            SelectionSet ss = ServiceClass.Select("POINT");
            // Needs at least four points; with three or fewer, or a null selection, only a message
            // is written and nothing is drawn.
            if(ss != null && ss.Count > 3)
            {
                List<Point2d> data = ServiceClass.GetData(ss);
                ExecuteCap1(data);
            }
            else
            {
                Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
                ed.WriteMessage("\nThere must be more points");
            }
        }

        private static void ExecuteCap1(List<Point2d> data)
        {

            // The sums are taken as means over the n points and scaled back to plain sums by
            // n_count in the a and b terms below.
            double x_avg = data.Average(n => n.X);
            double y_avg = data.Average(n => n.Y);
            double x_sq_avg = data.Average(n => n.X * n.X);
            double y_sq_avg = data.Average(n => n.Y * n.Y);
            int n_count = data.Count();

            double x_avg_sq = x_avg * x_avg;
            double y_avg_sq = y_avg * y_avg;

            double x_cube_avg = data.Average(n => n.X * n.X * n.X);
            double y_cube_avg = data.Average(n => n.Y * n.Y * n.Y);

            double xy_avg = x_avg * y_avg;
            double xy_avg_avg = data.Average(n => n.X * n.Y);
            double xy_sq_avg = data.Average(n => n.X * n.Y * n.Y);
            double x_sq_y_avg = data.Average(n => n.X * n.X * n.Y);

            double a11 = 2 * n_count * (x_avg_sq - x_sq_avg);
            double a12 = 2 * n_count * (xy_avg - xy_avg_avg);
            double a21 = 2 * n_count * (y_avg_sq - y_sq_avg);
            double b1 = (x_cube_avg + xy_sq_avg - x_avg * (x_sq_avg + y_sq_avg)) * n_count;
            double b2 = (y_cube_avg + x_sq_y_avg - y_avg * (x_sq_avg + y_sq_avg)) * n_count;

            // Solves the 2x2 system for the centre by Cramer's rule; a12 stands in for both
            // off-diagonal terms. If the points are collinear the determinant is zero and, as in
            // CAP2, no circle is drawn.
            double det = a11 * a21 - a12 * a12;
            if (det == 0) return;
            double A = (a12 * b2 - b1 * a21) / det;
            double B = (a12 * b1 - a11 * b2) / det;

            // The radius is the square root of the mean squared distance from the points to (A,
            // B), expanded into the averages already computed.
            double radius = Math.Sqrt(x_sq_avg + y_sq_avg - 2 * (A * x_avg + B * y_avg) + A * A + B * B);
            BuildCircle(A, B, radius);
        }

        [CommandMethod("CAP2")]
        public static void CAP2()
        {
            SelectionSet ss = ServiceClass.Select("POINT");
            if (ss != null && ss.Count > 3)
            {
                List<Point2d> data = ServiceClass.GetData(ss);
                BuildCircle2(data);
            }
            else
            {
                Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
                ed.WriteMessage("\nThere must be more points");
            }
        }

        private static void BuildCircle2(List<Point2d> data)
        {
            double av_x = data.Average(n => n.X);
            double av_y = data.Average(n => n.Y);

            int count = data.Count;

            // Shifting to the mean removes the linear terms, so the centre solves a 2x2 system on
            // centred sums; this sequence is lazy, so each Sum below recomputes the shift.
            IEnumerable<Point2d> centData = data.Select(n => new Point2d(n.X - av_x, n.Y - av_y));

            double sumXSqr = centData.Sum(n => n.X * n.X);
            double sumXY = centData.Sum(n => n.X * n.Y);
            double sumXCube = centData.Sum(n => n.X * n.X * n.X);
            double sumYXSqr = centData.Sum(n => n.Y * n.X * n.X);
            double sumYSqr = centData.Sum(n => n.Y * n.Y);
            double sumYCube = centData.Sum(n => n.Y * n.Y * n.Y);
            double sumXYSqr = centData.Sum(n => n.X * n.Y * n.Y);

            // Zero when the centred points lie on one line or all coincide, and then nothing is
            // drawn.
            double denom = sumXSqr * sumYSqr - sumXY * sumXY;

            if (denom == 0) return;

            double C = (sumXCube + sumXYSqr) / 2;
            double D = (sumYCube + sumYXSqr) / 2;

            // Cramer's rule on [sumXSqr sumXY; sumXY sumYSqr] times (A, B) equals (C, D), which
            // gives the centre in centred coordinates. Example: (1,0), (0,1), (-1,0), (0,-1) give
            // sumXSqr 2, sumXY 0, sumYSqr 2 and C = D = 0, so A = B = 0.
            double A = (C * sumYSqr - D * sumXY) / denom;
            double B = (D * sumXSqr - C * sumXY) / denom;

            // Squared radius; for the example above this is 0 + 0 + (2 + 2) / 4 = 1, a unit circle
            // at the mean.
            double delta = A * A + B * B + (sumXSqr + sumYSqr) / count;

            double radius = Math.Sqrt(delta);
            // Moves the centre back from centred to drawing coordinates.
            double circX = A + av_x;
            double circY = B + av_y;

            BuildCircle(circX, circY, radius);
        }

        private static void BuildCircle(double x,double y,double radius)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            using (Transaction ts = db.TransactionManager.StartTransaction())
            {
                BlockTable block = ts.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                // Model space is opened for write because the new circle is appended to it.
                BlockTableRecord model = ts.GetObject(block[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                Circle cir = new Circle();
                // Takes layer, colour and similar properties from the database's current settings
                // before centre and radius are set; the circle lies at Z = 0.
                cir.SetDatabaseDefaults();
                cir.Center = new Point3d(x, y, 0);
                cir.Radius = radius;
                model.AppendEntity(cir);
                // Registers the new circle with the transaction; the Commit then keeps it, while
                // disposing the transaction without committing would roll it back.
                ts.AddNewlyCreatedDBObject(cir, true);
                ts.Commit();
            }
        }
    }
}

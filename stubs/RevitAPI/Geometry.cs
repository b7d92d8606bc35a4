// Plain stand-in for Autodesk Revit 2019's API, not Autodesk's code: geometry members this
// project calls, with plain vector arithmetic in feet.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class XYZ
    {
        public XYZ() { }
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public static XYZ BasisZ { get { return new XYZ(0, 0, 1); } }
        public bool IsAlmostEqualTo(XYZ o) { return Math.Abs(X - o.X) < 1e-9 && Math.Abs(Y - o.Y) < 1e-9 && Math.Abs(Z - o.Z) < 1e-9; }
        public static XYZ operator +(XYZ a, XYZ b) { return new XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
        public static XYZ operator -(XYZ a, XYZ b) { return new XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
        public static XYZ operator /(XYZ a, double d) { return new XYZ(a.X / d, a.Y / d, a.Z / d); }
        public static XYZ operator *(double d, XYZ a) { return new XYZ(a.X * d, a.Y * d, a.Z * d); }
        public override string ToString() { return "(" + ModelFile.Point(this) + ")"; }
    }

    public class Transform
    {
        internal XYZ X = new XYZ(1, 0, 0), Y = new XYZ(0, 1, 0), Z = new XYZ(0, 0, 1);
        internal Transform(XYZ origin) { Origin = origin; }
        public static Transform Identity { get { return new Transform(new XYZ()); } }
        public XYZ Origin { get; internal set; }
        public XYZ BasisX { get { return X; } }

        /// <summary>Rotation by angle (radians, right hand) about an axis through a point.</summary>
        public static Transform CreateRotationAtPoint(XYZ axis, double angle, XYZ origin)
        {
            double len = Math.Sqrt(axis.X * axis.X + axis.Y * axis.Y + axis.Z * axis.Z);
            double ux = axis.X / len, uy = axis.Y / len, uz = axis.Z / len, c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            var r = new Transform(new XYZ())
            {
                X = new XYZ(t * ux * ux + c, t * ux * uy + s * uz, t * ux * uz - s * uy),
                Y = new XYZ(t * ux * uy - s * uz, t * uy * uy + c, t * uy * uz + s * ux),
                Z = new XYZ(t * ux * uz + s * uy, t * uy * uz - s * ux, t * uz * uz + c)
            };
            r.Origin = origin - r.Rotate(origin);
            return r;
        }

        internal XYZ Rotate(XYZ p) { return p.X * X + p.Y * Y + p.Z * Z; }
        public XYZ OfPoint(XYZ p) { return Rotate(p) + Origin; }
    }

    public class BoundingBoxXYZ
    {
        public XYZ Min { get; set; }
        public XYZ Max { get; set; }

        internal static BoundingBoxXYZ Around(IEnumerable<XYZ> points)
        {
            var p = points.ToList();
            return new BoundingBoxXYZ
            {
                Min = new XYZ(p.Min(q => q.X), p.Min(q => q.Y), p.Min(q => q.Z)),
                Max = new XYZ(p.Max(q => q.X), p.Max(q => q.Y), p.Max(q => q.Z))
            };
        }
    }

    public class Location { }

    public class LocationPoint : Location
    {
        internal LocationPoint(XYZ p) { Point = p; }
        public XYZ Point { get; }
    }

    public class LocationCurve : Location
    {
        internal LocationCurve(Curve c) { Curve = c; }
        public Curve Curve { get; }
    }

    public class Curve
    {
        internal XYZ[] Ends;
        public bool IsBound { get { return Ends != null; } }
        /// <summary>
        /// An unbound curve or an index other than 0 or 1 fails here with a plain .NET null or
        /// index exception, not Revit's own argument exceptions.
        /// </summary>
        public XYZ GetEndPoint(int i) { return Ends[i]; }
    }

    public class Line : Curve { }

    /// <summary>An unbound arc: only its centre is kept.</summary>
    public class Arc : Curve
    {
        public XYZ Center { get; internal set; }
    }

    /// <summary>An element's geometry, kept as the corners of its box.</summary>
    public class GeometryElement
    {
        internal List<XYZ> Corners;
        public GeometryElement GetTransformed(Transform t) { return new GeometryElement { Corners = Corners.Select(t.OfPoint).ToList() }; }
        public BoundingBoxXYZ GetBoundingBox() { return BoundingBoxXYZ.Around(Corners); }
    }

    public class Options
    {
        /// <summary>
        /// Setting this has no effect in this stub: geometry carries no references either way,
        /// unlike Revit, where it makes the returned geometry carry references.
        /// </summary>
        public bool ComputeReferences { get; set; }
    }
}

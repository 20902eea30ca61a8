namespace GalneVio
{
    using System;

    /// <summary>
    /// A planar point. Two points are equal when both coordinates are exactly equal, which is
    /// how Network.AddVertex joins the end points of different parts into one vertex.
    /// </summary>
    public struct PointD : IEquatable<PointD>
    {
        public PointD(double x, double y) : this()
        {
            this.X = x;
            this.Y = y;
        }

        public double X { get; private set; }

        public double Y { get; private set; }

        public bool Equals(PointD other)
        {
            return this.X.Equals(other.X) && this.Y.Equals(other.Y);
        }

        public override bool Equals(object obj)
        {
            return obj is PointD && this.Equals((PointD) obj);
        }

        public override int GetHashCode()
        {
            return (this.X.GetHashCode() * 397) ^ this.Y.GetHashCode();
        }
    }
}

namespace GalneVio
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// One part of a shapefile record. Equality is reference identity: the algorithms use a
    /// polyline as "this part", and the parts of a multipart record share their DataIndex.
    /// </summary>
    public class Polyline
    {
        private readonly PointD[] points;

        public Polyline(PointD[] points, int dataIndex)
        {
            this.points = points;
            this.DataIndex = dataIndex;
        }

        /// <summary>
        /// The 0-based position of the record in the .shp file.
        /// </summary>
        public int DataIndex { get; private set; }

        public int Count
        {
            get { return this.points.Length; }
        }

        public PointD this[int index]
        {
            get { return this.points[index]; }
        }

        public PointD FromNode
        {
            get { return this.points[0]; }
        }

        public PointD ToNode
        {
            get { return this.points[this.points.Length - 1]; }
        }

        /// <summary>
        /// The planar length, the sum of the segment lengths.
        /// </summary>
        public double GetLength()
        {
            double length = 0.0;
            for (int i = 1; i < this.points.Length; i++)
            {
                length += Distance(this.points[i - 1], this.points[i]);
            }
            return length;
        }

        /// <summary>
        /// A new polyline with the points in reverse order and the same DataIndex.
        /// </summary>
        public Polyline Reverse()
        {
            PointD[] reversed = (PointD[]) this.points.Clone();
            Array.Reverse(reversed);
            return new Polyline(reversed, this.DataIndex);
        }

        /// <summary>
        /// The piece of the given length measured from FromNode (fromStart true) or from ToNode
        /// (false), ending at an interpolated cut point. The piece starts at the end it is measured
        /// from, so the false case runs backwards. The length is clamped to [0, GetLength()].
        /// </summary>
        public Polyline GetSubpolyline(double length, bool fromStart)
        {
            PointD[] source = fromStart ? this.points : this.Reverse().points;
            length = Math.Max(0.0, Math.Min(length, this.GetLength()));
            List<PointD> piece = new List<PointD> { source[0] };
            for (int i = 1; i < source.Length; i++)
            {
                double segment = Distance(source[i - 1], source[i]);
                if (segment >= length)
                {
                    double t = segment == 0.0 ? 0.0 : length / segment;
                    piece.Add(new PointD(source[i - 1].X + t * (source[i].X - source[i - 1].X),
                        source[i - 1].Y + t * (source[i].Y - source[i - 1].Y)));
                    break;
                }
                piece.Add(source[i]);
                length -= segment;
            }
            return new Polyline(piece.ToArray(), this.DataIndex);
        }

        private static double Distance(PointD a, PointD b)
        {
            double dx = b.X - a.X;
            double dy = b.Y - a.Y;
            return Math.Sqrt(dx * dx + dy * dy);
        }
    }
}

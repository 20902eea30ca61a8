namespace ET.ShapeFile
{
    /// <summary>
    /// The shape type codes of the ESRI shapefile format that this reader knows.
    /// </summary>
    public enum ShapeTypes
    {
        NullShape = 0,
        Point = 1,
        PolyLine = 3,
        PolyLineZ = 13
    }

    public struct Point
    {
        public Point(double x, double y) : this()
        {
            this.X = x;
            this.Y = y;
        }

        public double X { get; private set; }

        public double Y { get; private set; }
    }

    /// <summary>
    /// A bounding box, in the order the shapefile record stores it.
    /// </summary>
    public struct Box
    {
        public Box(double xMin, double yMin, double xMax, double yMax) : this()
        {
            this.XMin = xMin;
            this.YMin = yMin;
            this.XMax = xMax;
            this.YMax = yMax;
        }

        public double XMin { get; private set; }

        public double YMin { get; private set; }

        public double XMax { get; private set; }

        public double YMax { get; private set; }
    }

    /// <summary>
    /// A PolyLine record: its points in one array, and for each part the index of its first
    /// point. A new polyline has every part starting at point 0 until the reader sets them.
    /// </summary>
    public class Polyline
    {
        private readonly int[] parts;
        private readonly Point[] points;

        public Polyline(int numParts, int numPoints)
        {
            this.parts = new int[numParts];
            this.points = new Point[numPoints];
        }

        public int NumParts
        {
            get { return this.parts.Length; }
        }

        public int NumPoints
        {
            get { return this.points.Length; }
        }

        public Box BoundingBox { get; set; }

        public Point this[int index]
        {
            get { return this.points[index]; }
            set { this.points[index] = value; }
        }

        internal int[] Parts
        {
            get { return this.parts; }
        }

        /// <summary>
        /// The points of part i, from its first point up to the next part's first point.
        /// </summary>
        public Point[] GetPart(int i)
        {
            int end = i + 1 < this.parts.Length ? this.parts[i + 1] : this.points.Length;
            Point[] part = new Point[end - this.parts[i]];
            System.Array.Copy(this.points, this.parts[i], part, 0, part.Length);
            return part;
        }
    }
}

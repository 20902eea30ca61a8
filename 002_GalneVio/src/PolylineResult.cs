namespace GalneVio
{
    using GalneVio.SOLDETIXAlgorithms;

    /// <summary>
    /// Forward: the geometry runs the way the source polyline does; Backward: it runs the other way.
    /// </summary>
    public enum PolylineDirection
    {
        Forward,
        Backward
    }

    /// <summary>
    /// One piece of an algorithm's answer: a whole edge or a part of one, with its geometry.
    /// </summary>
    public class PolylineResult
    {
        /// <summary>
        /// A whole edge with a number the algorithm gives it, such as a stream order.
        /// </summary>
        public PolylineResult(NetworkEdge edge, int value)
            : this(edge.Polyline, edge.Polyline.DataIndex, edge.Tag, true, PolylineDirection.Forward, 0, NetworkInfluenceZone.NoMansZone)
        {
            this.Edge = edge;
            this.Value = value;
        }

        /// <summary>
        /// A whole edge passes wholeEdge true and partLength 0; a piece passes false and its own
        /// length.
        /// </summary>
        public PolylineResult(Polyline graphicPolyline, int dataIndex, double costs, bool wholeEdge, PolylineDirection direction,
            double partLength, NetworkInfluenceZone zone)
        {
            this.GraphicPolyline = graphicPolyline;
            this.DataIndex = dataIndex;
            this.Costs = costs;
            this.WholeEdge = wholeEdge;
            this.Direction = direction;
            this.PartLength = partLength;
            this.Zone = zone;
        }

        /// <summary>
        /// The edge, for results made from one; otherwise null.
        /// </summary>
        public NetworkEdge Edge { get; private set; }

        public int Value { get; private set; }

        public Polyline GraphicPolyline { get; private set; }

        public int DataIndex { get; private set; }

        public double Costs { get; private set; }

        public bool WholeEdge { get; private set; }

        public PolylineDirection Direction { get; private set; }

        public double PartLength { get; private set; }

        public NetworkInfluenceZone Zone { get; private set; }

        /// <summary>
        /// The cost from the origin or facility to the start of this piece.
        /// </summary>
        public double AccumulatedFromCosts { get; set; }
    }
}

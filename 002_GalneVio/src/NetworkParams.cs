namespace GalneVio
{
    public enum Direction
    {
        Bidirectional,
        FromTo,
        ToFrom,
        /// <summary>
        /// The part is left out of the network.
        /// </summary>
        None
    }

    public enum NetworkType
    {
        /// <summary>
        /// A stream network: cost is length and each part has a flow direction.
        /// </summary>
        SDN
    }

    public enum SDNTraceDirection
    {
        Upstream,
        Downstream
    }

    /// <summary>
    /// Where a network came from and which .dbf columns it used.
    /// </summary>
    public class NetworkParams
    {
        public string CostAttrName { get; set; }

        public string CostTFAttrName { get; set; }

        public string Direction { get; set; }

        public string DataSourceFullPath { get; set; }

        public NetworkType NetworkType { get; set; }
    }

    /// <summary>
    /// What the attribute callback decides for one part.
    /// </summary>
    public class PolylineAttributes
    {
        public double Costs { get; set; }

        public double TFCosts { get; set; }

        public Direction Direction { get; set; }

        public int FromNodeLevel { get; set; }

        public int ToNodeLevel { get; set; }
    }

    /// <summary>
    /// Called once per part, with the .dbf positioned on the part's record.
    /// </summary>
    public delegate PolylineAttributes FuncGetPolylineAttrbites(Polyline polyline, ET.ShapeFile.DBFReader dbf);
}

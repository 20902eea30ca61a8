namespace GalneVio.Tests
{
    /// <summary>
    /// The small shapefiles the tests share. Vertex ids follow from the record order, because
    /// each part adds its FromNode, then its ToNode.
    /// </summary>
    internal static class TestNetworks
    {
        /// <summary>
        /// Roads: a(0,0) b(10,0) c(20,0) d(10,-10) e(20,-10), ids 0 to 4, and apart from them
        /// f(40,0) g(50,0), ids 5 and 6. Record 3 is drawn from e to c.
        /// Columns: FT and TF costs, NEWC, NFT, NTF for UpdateNetworkCosts, and DIR (all two-way).
        /// </summary>
        public static string Roads(ShapefileFolder folder)
        {
            return folder.WriteLines("roads", new[] { "FT", "TF", "NEWC", "NFT", "NTF", "DIR" },
                new Record(new object[] { 10, 10, 1, 11, 21, "Both" }, new[] { 0.0, 0, 10, 0 }),
                new Record(new object[] { 10, 10, 2, 12, 22, "Both" }, new[] { 10.0, 0, 20, 0 }),
                new Record(new object[] { 10, 10, 3, 13, 23, "Both" }, new[] { 10.0, 0, 10, -10 }),
                new Record(new object[] { 7, 5, 4, 14, 24, "Both" }, new[] { 20.0, -10, 20, 0 }),
                new Record(new object[] { 20, 20, 5, 15, 25, "Both" }, new[] { 10.0, -10, 20, -10 }),
                new Record(new object[] { 3, 3, 6, 16, 26, "Both" }, new[] { 40.0, 0, 50, 0 }));
        }

        public static Network RoadNetwork(ShapefileFolder folder)
        {
            return ShapefileSupport.CreateFromShapefile(Roads(folder),
                new NetworkParams { CostAttrName = "FT", CostTFAttrName = "TF", Direction = "DIR" });
        }

        /// <summary>
        /// Streams: s1(0,20) and s2(20,20) flow into v(10,10), v into the outlet o(10,0); ids 0 to 3.
        /// Apart from them record 3 is drawn from o2(30,0) to s3(30,10) but flows To_From; ids 4, 5.
        /// </summary>
        public static Network StreamNetwork(ShapefileFolder folder)
        {
            string shp = folder.WriteLines("streams", new[] { "DIR" },
                new Record(new object[] { "From_To" }, new[] { 0.0, 20, 10, 10 }),
                new Record(new object[] { "From_To" }, new[] { 20.0, 20, 10, 10 }),
                new Record(new object[] { "From_To" }, new[] { 10.0, 10, 10, 0 }),
                new Record(new object[] { "To_From" }, new[] { 30.0, 0, 30, 10 }));
            return ShapefileSupport.CreateSDNFromShapefile(shp, "DIR");
        }
    }
}

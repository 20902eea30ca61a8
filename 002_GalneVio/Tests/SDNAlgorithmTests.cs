/*
 * xUnit tests for the stream-network algorithms: source and pour-point finding, stream tracing,
 * Strahler, topological and Shreve classification, catchment delineation and loop checks. Each
 * test writes its shapefiles into a ShapefileFolder that the using block deletes afterwards. It
 * builds the network with CreateSDNFromShapefile or TestNetworks.StreamNetwork, then compares the
 * algorithm's output with expected ids. Most comparisons sort by record or vertex id first; the
 * tracing and loop checks also fix the order in which results come back.
 */
namespace GalneVio.Tests
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using GalneVio.SDNAlgorithms;
    using Xunit;

    /// <summary>
    /// On TestNetworks.StreamNetwork: s1 (0) and s2 (2) flow into v (1), v into o (3); apart,
    /// s3 (5) into o2 (4). Records 0, 1, 2, 3 in that order.
    /// </summary>
    public class SDNAlgorithmTests
    {
        /// <summary>
        /// Sorting by DataIndex lines the values up with records 0, 1, 2 and so on, whatever order
        /// Execute returns them in.
        /// </summary>
        private static int[] ValuesByRecord(IEnumerable<PolylineResult> results)
        {
            return results.OrderBy(r => r.DataIndex).Select(r => r.Value).ToArray();
        }

        [Fact]
        public void FindSourcesAndPourPoints_GiveTheVerticesWithNoInflowAndNoOutflow()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.StreamNetwork(folder);

                // Sources 0, 2 and 5 have no in-edge, and outlets 3 and 4 have no out-edge.
                Assert.Equal(new[] { 0, 2, 5 }, new SDNFindSourcesAlgorithm(network).Execute().OrderBy(v => v));
                Assert.Equal(new[] { 3, 4 }, new SDNFindPourPointsAlgorithm(network).Execute().OrderBy(v => v));
            }
        }

        [Fact]
        public void TraceStream_FollowsTheFlowUpOrDownFromAVertex()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                SDNTraceStreamAlgorithm algorithm = new SDNTraceStreamAlgorithm(TestNetworks.StreamNetwork(folder));

                // Order is checked as returned. Upstream from o (3), v-o (record 2) comes first,
                // then the two sources' records; downstream from s1 (0), s1-v comes first and then
                // v-o.
                Assert.Equal(new[] { 2, 0, 1 }, algorithm.Execute(3, SDNTraceDirection.Upstream).Select(r => r.DataIndex));
                Assert.Equal(new[] { 0, 2 }, algorithm.Execute(0, SDNTraceDirection.Downstream).Select(r => r.DataIndex));
            }
        }

        [Fact]
        public void StreamClassify_GivesStrahlerAndTopologicalOrders()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.StreamNetwork(folder);

                // Strahler: the two order-1 sources meet at v, which makes v-o order 2, while the
                // lone s3-o2 stays at 1. Topological: links ending at an outlet get 1, and the
                // links one step above them get 2.
                Assert.Equal(new[] { 1, 1, 2, 1 }, ValuesByRecord(new SDNStreamClassifyStrahler(network).Execute()));
                Assert.Equal(new[] { 2, 2, 1, 1 }, ValuesByRecord(new SDNStreamClassifyTopological(network).Execute()));
            }
        }

        [Fact]
        public void StreamClassifyShreve_CountsTheHeadwaterLinksAboveEachLink()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // A and B join into E, C and D (drawn against its flow) into F, E and F into G; H apart.
                string shp = folder.WriteLines("tree", new[] { "DIR" },
                    new Record(new object[] { "From_To" }, new[] { 0.0, 30, 10, 20 }),
                    new Record(new object[] { "From_To" }, new[] { 20.0, 30, 10, 20 }),
                    new Record(new object[] { "From_To" }, new[] { 30.0, 30, 40, 20 }),
                    new Record(new object[] { "To_From" }, new[] { 40.0, 20, 50, 30 }),
                    new Record(new object[] { "From_To" }, new[] { 10.0, 20, 25, 10 }),
                    new Record(new object[] { "From_To" }, new[] { 40.0, 20, 25, 10 }),
                    new Record(new object[] { "From_To" }, new[] { 25.0, 10, 25, 0 }),
                    new Record(new object[] { "From_To" }, new[] { 80.0, 0, 80, 10 }));
                // Only the direction column is read, and each edge costs its length.
                Network network = ShapefileSupport.CreateSDNFromShapefile(shp, "DIR");

                // Shreve adds up the values of the links flowing in: A + B = 2 for E, C + D = 2
                // for F, and E + F = 4 for G. The lone H and every headwater link are 1. D still
                // counts as a headwater because To_From makes it flow toward F's start.
                Assert.Equal(new[] { 1, 1, 1, 1, 2, 2, 4, 1 }, ValuesByRecord(new SDNStreamClassifyShreve(network).Execute()));
            }
        }

        [Fact]
        public void DelineateCatchments_GivesEachPolylineItsOutletsValue()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Dictionary<Polyline, object> catchments = new SDNDelineateCatchmentsAlgorithm(TestNetworks.StreamNetwork(folder))
                    .Execute(new Dictionary<int, object> { { 3, "A" }, { 4, "B" } });

                // Records 0, 1 and 2 all drain to outlet 3 and take its "A"; record 3 drains to 4.
                Assert.Equal(new object[] { "A", "A", "A", "B" }, catchments.OrderBy(p => p.Key.DataIndex).Select(p => p.Value));

                // s flows into v, v and w are joined both ways, and v flows into the outlet o (3).
                string shp = folder.WriteLines("twoway", new[] { "DIR" },
                    new Record(new object[] { "From_To" }, new[] { 0.0, 20, 10, 10 }),
                    new Record(new object[] { "Both" }, new[] { 10.0, 10, 20, 10 }),
                    new Record(new object[] { "From_To" }, new[] { 10.0, 10, 10, 0 }));
                SDNDelineateCatchmentsAlgorithm algorithm = new SDNDelineateCatchmentsAlgorithm(ShapefileSupport.CreateSDNFromShapefile(shp, "DIR"));
                // Running Execute on a task and waiting at most ten seconds makes the test fail,
                // instead of block, if Execute does not return around the two-way v-w pair.
                Task<Dictionary<Polyline, object>> walk = Task.Run(() => algorithm.Execute(new Dictionary<int, object> { { 3, "A" } }));

                Assert.True(walk.Wait(TimeSpan.FromSeconds(10)));
                // w's record gets "A" too, since it is reached through the Both record.
                Assert.Equal(new object[] { "A", "A", "A" }, walk.Result.OrderBy(p => p.Key.DataIndex).Select(p => p.Value));
            }
        }

        [Fact]
        public void LoopCheck_FindsALoopWithNoSourceOnEveryCall()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // Three one-way records form the ring (0,0) -> (10,0) -> (10,10) -> (0,0), so
                // every vertex has an in-edge.
                string shp = folder.WriteLines("ring", new[] { "DIR" },
                    new Record(new object[] { "From_To" }, new[] { 0.0, 0, 10, 0 }),
                    new Record(new object[] { "From_To" }, new[] { 10.0, 0, 10, 10 }),
                    new Record(new object[] { "From_To" }, new[] { 10.0, 10, 0, 0 }));
                SDNLoopCheck check = new SDNLoopCheck(ShapefileSupport.CreateSDNFromShapefile(shp, "DIR"));

                Assert.Equal(new[] { 0 }, check.HasLoops());
                // Calling GetLoopPolylines on the same instance, after HasLoops, still reports the
                // loop: start vertex 0 and its records in ring order.
                Tuple<int, IEnumerable<PolylineResult>> loop = check.GetLoopPolylines().Single();
                Assert.Equal(0, loop.Item1);
                Assert.Equal(new[] { 0, 1, 2 }, loop.Item2.Select(r => r.DataIndex));

                // Two branches that split and merge again close no cycle.
                shp = folder.WriteLines("diamond", new[] { "DIR" },
                    new Record(new object[] { "From_To" }, new[] { 0.0, 20, 10, 10 }),
                    new Record(new object[] { "From_To" }, new[] { 0.0, 20, -10, 10 }),
                    new Record(new object[] { "From_To" }, new[] { 10.0, 10, 0, 0 }),
                    new Record(new object[] { "From_To" }, new[] { -10.0, 10, 0, 0 }));
                check = new SDNLoopCheck(ShapefileSupport.CreateSDNFromShapefile(shp, "DIR"));

                // Both branches reach (0,0) from (0,20), but no edge leads back, so neither call
                // reports anything.
                Assert.Empty(check.HasLoops());
                Assert.Empty(check.GetLoopPolylines());
            }
        }
    }
}

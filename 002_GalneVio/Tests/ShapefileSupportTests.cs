/*
 * xUnit tests for ShapefileSupport and NetworkCache. They cover building a Network from polyline
 * shapefiles with a per-part callback or with named cost and direction columns, building a stream
 * network, and refusing a point shapefile. They also cover leaving out parts with direction None,
 * rewriting edge costs from other columns, and a cache round trip. Each test writes its shapefile
 * into a ShapefileFolder that is deleted at the end of its using block. Edge sets are compared
 * through the Edges helper, so the graph's own edge order does not matter.
 */
namespace GalneVio.Tests
{
    using System;
    using System.IO;
    using System.Linq;
    using NetTopologySuite.IO.Esri;
    using Xunit;

    public class ShapefileSupportTests
    {
        private static string[] Edges(Network network)
        {
            // Each edge becomes "source->target:cost rindex". The cost is rounded to three
            // decimals, so a length of 10 times the square root of 2 compares as 14.142; sorting
            // the strings makes the comparison order-free.
            return network.Graph.Edges.Select(e => e.Source + "->" + e.Target + ":" + Math.Round(e.Tag, 3) + " r" + e.Polyline.DataIndex)
                .OrderBy(s => s).ToArray();
        }

        [Fact]
        public void CreateFromShapefile_WithCallback_GivesEachPartItsEdgesAndJoinsSharedEnds()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // PolyLineZ; record 1 is a null shape; record 2 has two parts.
                string shp = folder.Write("parts", ShapeType.PolyLineZM, new[] { "NAME", "DIR" },
                    new Record(new object[] { "one", "From_To" }, new[] { 0.0, 0, 5, 0 }),
                    new Record(new object[] { "none", "From_To" }),
                    new Record(new object[] { "two", "Bidirectional" }, new[] { 5.0, 0, 5, 5 }, new[] { 5.0, 5, 0, 5, 0, 0 }));
                var names = new System.Collections.Generic.List<string>();

                // The callback runs once per part with a shape: the null record 1 never reaches
                // it, and the two parts of record 2 each do. It gives a part its length as the
                // forward cost and twice that as the backward cost.
                Network network = ShapefileSupport.CreateFromShapefile(shp, (polyline, dbf) => {
                    names.Add((string) dbf["NAME"]);
                    return new PolylineAttributes {
                        Costs = polyline.GetLength(),
                        TFCosts = 2 * polyline.GetLength(),
                        Direction = ShapefileSupport.StringToDirection((string) dbf["DIR"])
                    };
                });

                Assert.Equal("parts", network.Name);
                Assert.Equal(new[] { "one", "two", "two" }, names);
                // Only part ends become vertices: (0,0), (5,0) and (5,5) get ids 0, 1 and 2 in
                // order of appearance, and (0,5) inside the second part is not a vertex.
                Assert.Equal(3, network.Graph.VertexCount);
                // Record 0 is one-way, so it yields only 0->1. The first part of record 2 (length
                // 5) gives 1->2 at 5 and 2->1 at 10. The second part, drawn from (5,5) to (0,0)
                // with length 10, gives 2->0 at 10 and 0->2 at 20.
                Assert.Equal(new[] { "0->1:5 r0", "0->2:20 r2", "1->2:5 r2", "2->0:10 r2", "2->1:10 r2" }, Edges(network));
                // The two edges of a two-way part share one polyline.
                Assert.Same(network.Graph.OutEdges(1).Single(e => e.Target == 2).Polyline,
                    network.Graph.OutEdges(2).Single(e => e.Target == 1).Polyline);
            }
        }

        [Fact]
        public void CreateFromShapefile_WithParams_ReadsTheCostAndDirectionColumnsOfEachRecord()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // a(0,0) b(10,0) c(20,0) d(30,0) e(40,0), ids 0 to 4, joined one way, the other, both and not at all.
                string shp = folder.WriteLines("oneway", new[] { "FT", "TF", "DIR" },
                    new Record(new object[] { 10, 7, "From_To" }, new[] { 0.0, 0, 10, 0 }),
                    new Record(new object[] { 10, 7, "To_From" }, new[] { 10.0, 0, 20, 0 }),
                    new Record(new object[] { 10, 7, "Both" }, new[] { 20.0, 0, 30, 0 }),
                    new Record(new object[] { 10, 7, "None" }, new[] { 30.0, 0, 40, 0 }));
                Network network = ShapefileSupport.CreateFromShapefile(shp, new NetworkParams { CostAttrName = "FT", CostTFAttrName = "TF", Direction = "DIR" });

                // From_To gives the forward edge at FT 10, To_From the reverse edge at TF 7, Both
                // one of each, and None no edge at all.
                Assert.Equal(new[] { "0->1:10 r0", "2->1:7 r1", "2->3:10 r2", "3->2:7 r2" }, Edges(network));
                Assert.Equal("FT", network.Params.CostAttrName);
                // A freshly built vertex has Level -1.
                Assert.Equal(-1, network.GetVertexAt(0).Level);
            }
        }

        [Fact]
        public void CreateSDNFromShapefile_CostsEachEdgeItsLengthAndReadsTheDirectionColumn()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.StreamNetwork(folder);

                // The To_From record 3 runs from s3 (5) to o2 (4) and costs its length too.
                Assert.Equal(new[] { "0->1:14.142 r0", "1->3:10 r2", "2->1:14.142 r1", "5->4:10 r3" }, Edges(network));
                // The SDN build records its network type, its direction column and the shapefile's
                // full path in Params.
                Assert.Equal(NetworkType.SDN, network.Params.NetworkType);
                Assert.Equal("DIR", network.Params.Direction);
                Assert.EndsWith("streams.shp", network.Params.DataSourceFullPath);
            }
        }

        [Fact]
        public void CreateFromShapefile_RefusesAPointShapefile()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                string shp = folder.Write("points", ShapeType.Point, new[] { "DIR" },
                    new Record(new object[] { "From_To" }, new[] { 1.0, 2 }));

                // Assert.Throws<Exception> passes only for exactly System.Exception, not a
                // subtype, so this also fixes the thrown type.
                Exception e = Assert.Throws<Exception>(() => ShapefileSupport.CreateSDNFromShapefile(shp, "DIR"));
                Assert.Equal("Shapefile does not contain Polyline type", e.Message);
            }
        }

        [Fact]
        public void CreateFromShapefile_LeavesOutAPartWithDirectionNone()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                string shp = folder.WriteLines("none", new[] { "DIR" },
                    new Record(new object[] { "From_To" }, new[] { 0.0, 0, 1, 0 }),
                    new Record(new object[] { "None" }, new[] { 1.0, 0, 1, 1 }),
                    new Record(new object[] { "From_To" }, new[] { 1.0, 0, 2, 0 }));

                Network network = ShapefileSupport.CreateSDNFromShapefile(shp, "DIR");

                // The None part is left out together with its ends: (1,1) never becomes a vertex,
                // which leaves 3.
                Assert.Equal(3, network.Graph.VertexCount);
                Assert.Equal(new[] { "0->1:1 r0", "1->2:1 r2" }, Edges(network));
            }
        }

        [Fact]
        public void UpdateNetworkCosts_GivesEachEdgeTheValueInItsOwnRow()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.RoadNetwork(folder);

                // This rereads the NEWC column of roads.shp. Each edge, in either direction, takes
                // the value in its own polyline's row, and the edge count stays at 12, so only
                // costs change.
                ShapefileSupport.UpdateNetworkCosts(network, Path.Combine(folder.Folder, "roads.shp"), "NEWC");

                Assert.All(network.Graph.Edges, e => Assert.Equal(e.Polyline.DataIndex + 1, e.Tag));
                Assert.Equal(12, network.Graph.EdgeCount);
            }
        }

        [Fact]
        public void UpdateNetworkCosts_WithTwoColumns_GivesForwardEdgesTheFromToColumnAndReverseEdgesTheToFrom()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.RoadNetwork(folder);

                ShapefileSupport.UpdateNetworkCosts(network, Path.Combine(folder.Folder, "roads.shp"), "NFT", "NTF");

                // An edge whose source point is its polyline's FromNode runs forward and expects
                // the NFT value, 11 + index; any other edge expects the NTF value, 21 + index.
                Assert.All(network.Graph.Edges, e => Assert.Equal(
                    (network.GetVertexAt(e.Source).Point.Equals(e.Polyline.FromNode) ? 11 : 21) + e.Polyline.DataIndex, e.Tag));
            }
        }

        [Fact]
        public void NetworkCache_GivesBackTheWholeNetworkAndDeletesItsFile()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.RoadNetwork(folder);
                Network loaded;
                string file;

                // LoadFromCache is called while the cache is open. Disposing the cache at the end
                // of the block deletes its file, which is checked below.
                using (NetworkCache cache = new NetworkCache(network))
                {
                    file = cache.FileName;
                    loaded = cache.LoadFromCache();
                }

                Assert.False(File.Exists(file));
                Assert.Equal("roads", loaded.Name);
                // The name and the cost and direction columns come back, but DataSourceFullPath is
                // null after loading.
                Assert.Equal(new[] { "FT", "TF", "DIR", null },
                    new[] { loaded.Params.CostAttrName, loaded.Params.CostTFAttrName, loaded.Params.Direction, loaded.Params.DataSourceFullPath });
                // All 7 vertices keep their points and come back with Level -1.
                Assert.Equal(Enumerable.Range(0, 7).Select(i => Tuple.Create(network.GetVertexAt(i).Point, -1)),
                    Enumerable.Range(0, 7).Select(i => Tuple.Create(loaded.GetVertexAt(i).Point, loaded.GetVertexAt(i).Level)));
                // Edges come back in the same order, with the same ends, cost, record index and
                // polyline end point.
                Assert.Equal(network.Graph.Edges.Select(e => Tuple.Create(e.Source, e.Target, e.Tag, e.Polyline.DataIndex, e.Polyline.ToNode)),
                    loaded.Graph.Edges.Select(e => Tuple.Create(e.Source, e.Target, e.Tag, e.Polyline.DataIndex, e.Polyline.ToNode)));
                // Both edges of the two-way record 3 (e = 4, c = 2) still share one polyline.
                Assert.Same(loaded.Graph.OutEdges(4).Single(e => e.Target == 2).Polyline, loaded.Graph.OutEdges(2).Single(e => e.Target == 4).Polyline);
            }
        }
    }
}

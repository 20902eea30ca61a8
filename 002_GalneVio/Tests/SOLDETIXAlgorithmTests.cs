/*
 * xUnit tests for the routing algorithms: shortest and ranked paths, an origin-destination matrix,
 * reachability checks, unreachable zones, influence zones and no-man's land. They run on
 * TestNetworks.RoadNetwork and on small one-way shapefiles. Each test builds its network inside a
 * ShapefileFolder that is deleted at the end of the using block. The influence-zone tests call
 * Execute once per zone on one InfluenceZoneAlgorithm and only then read the served area or the
 * no-man's land. Their expected lengths follow from costs that grow in proportion to the length
 * travelled along a polyline.
 */
namespace GalneVio.Tests
{
    using System.Collections.Generic;
    using System.Linq;
    using GalneVio.SOLDETIXAlgorithms;
    using Xunit;

    public class SOLDETIXAlgorithmTests
    {
        [Fact]
        public void DijkstraShortestPath_GivesTheCheapestRouteWithItsCostsSoFar()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                Network network = TestNetworks.RoadNetwork(folder);

                // ToList is needed because the path is read several times and indexed below.
                List<PolylineResult> path = new DijkstraShortestPathAlgorithm(network).Execute(0, 4).ToList();

                // a-b-c-e costs 10 + 10 + 5 (the to-from cost of record 3), a-b-d-e would cost 40.
                Assert.Equal(new[] { 0, 1, 3 }, path.Select(r => r.DataIndex));
                // AccumulatedFromCosts is the cost reached before each step: 0, then 10, then 10 +
                // 10.
                Assert.Equal(new[] { 0.0, 10, 20 }, path.Select(r => r.AccumulatedFromCosts));
                Assert.Equal(5, path[2].Costs);
                // Record 3 is drawn from e to c; its result runs from c to e.
                Assert.Equal(PolylineDirection.Backward, path[2].Direction);
                // The result's graphic polyline is turned to the travel direction, so its ToNode
                // is e at (20,-10), not the drawn end.
                Assert.Equal(new PointD(20, -10), path[2].GraphicPolyline.ToNode);
            }
        }

        [Fact]
        public void DijkstraShortestPath_GivesNullWhenThereIsNoRoute()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // Vertex 5 lies in a part that vertex 0 cannot reach, so Execute returns null
                // rather than an empty path.
                Assert.Null(new DijkstraShortestPathAlgorithm(TestNetworks.RoadNetwork(folder)).Execute(0, 5));
            }
        }

        [Fact]
        public void RankedShortestPaths_GivesTheRoutesCheapestFirst()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // This asks for the two cheapest routes from 0 to 4, and each one is turned into
                // an array so it can be read twice.
                List<NetworkEdge[]> paths = new RankedShortestPathsAlgorithm(TestNetworks.RoadNetwork(folder)).Execute(0, 4, 2)
                    .Select(p => p.ToArray()).ToList();

                Assert.Equal(2, paths.Count);
                Assert.Equal(new[] { 0, 1, 3 }, paths[0].Select(e => e.Polyline.DataIndex));
                Assert.Equal(new[] { 0, 2, 4 }, paths[1].Select(e => e.Polyline.DataIndex));
                // Tag holds each edge's cost, so summing it gives the second route's total.
                Assert.Equal(40, paths[1].Sum(e => e.Tag));
            }
        }

        [Fact]
        public void ODMatrix_GivesADistanceForEachReachablePairOfOtherVertices()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                IEnumerable<ODMatrixResult> rows = new ODMatrixAlgorithm(TestNetworks.RoadNetwork(folder))
                    .Execute(new[] { 0, 5 }, new[] { 0, 4, 6 });

                // Origins 0 and 5 with destinations 0, 4 and 6 give six pairs. 0-0 is left out as
                // the same vertex, and 0-6, 5-0 and 5-4 as unreachable. The two remaining rows are
                // compared as sorted strings.
                Assert.Equal(new[] { "0-4:25", "5-6:3" }, rows.Select(r => r.Origin + "-" + r.Destination + ":" + r.Distance).OrderBy(s => s));
                // Path is the first edge of the route.
                Assert.Equal(new PointD(10, 0), rows.Single(r => r.Origin == 0).Path.ToNode);
            }
        }

        [Fact]
        public void BreadthFirstCheckPath_GivesTheTargetsTheSourceReaches()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // Of the targets 4, 5 and 0, the source reaches 4 and itself, but not 5.
                Assert.Equal(new[] { 0, 4 }, new BreadthFirstCheckPathAlgorithm(TestNetworks.RoadNetwork(folder)).Execute(0, new[] { 4, 5, 0 }));
            }
        }

        [Fact]
        public void UnreachableZones_GivesTheVerticesAndPolylinesNoSourceReaches()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                UnreachableZonesAlgorithm algorithm = new UnreachableZonesAlgorithm(TestNetworks.RoadNetwork(folder));

                // Vertices 5 and 6, and record 5 between them, lie where source 0 does not reach.
                Assert.Equal(new[] { 5, 6 }, algorithm.FindUnreachableVertices(new[] { 0 }).OrderBy(v => v));
                Assert.Equal(new[] { 5 }, algorithm.FindUnreachablePolylines(new[] { 0 }).Select(r => r.DataIndex));
            }
        }

        /// <summary>
        /// One-way a(0,0) -> b(100,0) -> c(200,0) with cost 10 each, and a spur b -> d(100,50) of cost 2.
        /// </summary>
        private static Network OneWayZones(ShapefileFolder folder)
        {
            // FT and TF are equal, but From_To gives each record a forward edge only, so a zone
            // cannot run back from b to a or from d to b.
            string shp = folder.WriteLines("zones", new[] { "FT", "TF", "DIR" },
                new Record(new object[] { 10, 10, "From_To" }, new[] { 0.0, 0, 100, 0 }),
                new Record(new object[] { 10, 10, "From_To" }, new[] { 100.0, 0, 200, 0 }),
                new Record(new object[] { 2, 2, "From_To" }, new[] { 100.0, 0, 100, 50 }));
            return ShapefileSupport.CreateFromShapefile(shp, new NetworkParams { CostAttrName = "FT", CostTFAttrName = "TF", Direction = "DIR" });
        }

        [Fact]
        public void InfluenceZone_GivesTheServedPolylinesAndWhereTheServiceEnds()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                InfluenceZoneAlgorithm algorithm = new InfluenceZoneAlgorithm(OneWayZones(folder));
                NetworkInfluenceZone zone = new NetworkInfluenceZone(1);

                // Influence 15 from a: a-b uses 10, and b-d's cost of 2 fits whole. The 5 left at
                // b covers 5/10 of b-c's length of 100, that is 50, ending at (150,0).
                algorithm.Execute(0, 15, zone);
                InfluenceZoneResult result = algorithm.GetInfluenceZoneArea(zone);

                // a-b and b-d whole; 5 of influence left at b serves half of b-c.
                List<PolylineResult> polylines = result.Polylines.OrderBy(r => r.DataIndex).ToList();
                Assert.Equal(new[] { 0, 1, 2 }, polylines.Select(r => r.DataIndex));
                Assert.Equal(new[] { true, false, true }, polylines.Select(r => r.WholeEdge));
                Assert.Equal(new[] { new PointD(100, 0), new PointD(150, 0) }, new[] { polylines[1].GraphicPolyline.FromNode, polylines[1].GraphicPolyline.ToNode });
                // The served piece of b-c is 50 long and costs 5. Its AccumulatedFromCosts is 15:
                // the 10 to reach b plus those 5.
                Assert.Equal(new[] { 50.0, 5, 15 }, new[] { polylines[1].PartLength, polylines[1].Costs, polylines[1].AccumulatedFromCosts });
                // The service ends inside b-c and at d, which has no out-edges.
                Assert.Equal(new[] { new PointD(100, 50), new PointD(150, 0) }, result.EndVertices.Select(v => v.Point).OrderBy(p => p.X).ThenByDescending(p => p.Y));
            }
        }

        [Fact]
        public void InfluenceZone_NoMansLand_GivesTheUnservedPolylinesAndPieces()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // Two-way a(0,0)-b(100,0) and b-e(100,100), cost 10 each; c(200,0)-d(300,0) apart.
                string shp = folder.WriteLines("nml", new[] { "FT", "TF", "DIR" },
                    new Record(new object[] { 10, 10, "Both" }, new[] { 0.0, 0, 100, 0 }),
                    new Record(new object[] { 10, 10, "Both" }, new[] { 100.0, 0, 100, 100 }),
                    new Record(new object[] { 10, 10, "Both" }, new[] { 200.0, 0, 300, 0 }));
                Network network = ShapefileSupport.CreateFromShapefile(shp, new NetworkParams { CostAttrName = "FT", CostTFAttrName = "TF", Direction = "DIR" });
                InfluenceZoneAlgorithm algorithm = new InfluenceZoneAlgorithm(network);
                // Influence 3 from a covers 30 of a-b's length of 100, since the record costs 10.
                // Influence 2 from b covers 20 along each record that meets b.
                algorithm.Execute(0, 3, new NetworkInfluenceZone(1));
                algorithm.Execute(1, 2, new NetworkInfluenceZone(2));

                // GetNoMansLand is read after both zones have run, so it holds what neither zone
                // reached.
                List<PolylineResult> nml = algorithm.GetNoMansLand().Polylines.OrderBy(r => r.DataIndex).ToList();

                Assert.Equal(new[] { 0, 1, 2 }, nml.Select(r => r.DataIndex));
                // a serves 30 and b 20 of a-b, which leaves 30 to 80 unserved, at cost 5.
                Assert.Equal(new[] { 30.0, 80 }, new[] { nml[0].GraphicPolyline.FromNode.X, nml[0].GraphicPolyline.ToNode.X }.OrderBy(x => x));
                Assert.Equal(new[] { 50.0, 5 }, new[] { nml[0].PartLength, nml[0].Costs });
                // b serves 20 of b-e; the 80 at e's end are unserved.
                Assert.Equal(new[] { new PointD(100, 100), new PointD(100, 20) }, new[] { nml[1].GraphicPolyline.FromNode, nml[1].GraphicPolyline.ToNode });
                Assert.Equal(new[] { 80.0, 8 }, new[] { nml[1].PartLength, nml[1].Costs });
                // Record 2, c-d, touches no served vertex and so comes back whole.
                Assert.True(nml[2].WholeEdge);
            }
        }

        [Fact]
        public void InfluenceZone_NoMansLand_KeepsWhatNoZoneCanTravelOnOneWayLines()
        {
            using (ShapefileFolder folder = new ShapefileFolder())
            {
                // One-way a(0,0) -> b(100,0) and c(200,0) -> b, cost 10 each.
                string shp = folder.WriteLines("oneway", new[] { "FT", "TF", "DIR" },
                    new Record(new object[] { 10, 10, "From_To" }, new[] { 0.0, 0, 100, 0 }),
                    new Record(new object[] { 10, 10, "From_To" }, new[] { 200.0, 0, 100, 0 }));
                InfluenceZoneAlgorithm algorithm = new InfluenceZoneAlgorithm(
                    ShapefileSupport.CreateFromShapefile(shp, new NetworkParams { CostAttrName = "FT", CostTFAttrName = "TF", Direction = "DIR" }));
                // Vertex 1 is b, and both records point into b, so zone 2 has no out-edge to
                // travel and serves nothing.
                algorithm.Execute(0, 3, new NetworkInfluenceZone(1));
                algorithm.Execute(1, 2, new NetworkInfluenceZone(2));

                List<PolylineResult> nml = algorithm.GetNoMansLand().Polylines.OrderBy(r => r.DataIndex).ToList();

                Assert.Equal(new[] { 0, 1 }, nml.Select(r => r.DataIndex));
                // a serves 30 of a-b; b cannot travel back, so 30 to 100 are unserved, at cost 7.
                Assert.Equal(new[] { 30.0, 100 }, new[] { nml[0].GraphicPolyline.FromNode.X, nml[0].GraphicPolyline.ToNode.X }.OrderBy(x => x));
                // 70 of the 100 length units are unserved, at a cost of 7, the same share of the
                // record's cost of 10.
                Assert.Equal(new[] { 70.0, 7 }, new[] { nml[0].PartLength, nml[0].Costs });
                // No zone can travel c-b.
                Assert.True(nml[1].WholeEdge);
            }
        }
    }
}

/*
 * Command-line entry point that builds a Network from a polyline shapefile through
 * ShapefileSupport, runs one algorithm on it and prints the outcome. Main picks the mode from the
 * first argument and the argument count: path runs DijkstraShortestPathAlgorithm between two
 * vertex ids, and strahler runs SDNStreamClassifyStrahler over a stream network. Both modes print
 * the network's vertex and edge counts first, and every point and cost goes through the Format
 * helpers. The exit code is 0 on success and 1 on a usage mismatch or any exception, with the
 * reason written to standard error.
 */
namespace GalneVio.Example
{
    using System;
    using System.Globalization;
    using System.Linq;
    using GalneVio.SDNAlgorithms;
    using GalneVio.SOLDETIXAlgorithms;

    /// <summary>
    /// path: builds a network from a polyline shapefile, its cost column(s) and its direction
    /// column and prints the shortest path between two vertex ids. strahler: builds a stream
    /// network from a shapefile and its direction column and prints each part's Strahler order.
    /// </summary>
    internal static class Program
    {
        private const string Usage = "usage: GalneVio.Example.exe path <lines.shp> <cost column> [<to-from cost column>] <direction column> <from vertex> <to vertex>\n"
            + "       GalneVio.Example.exe strahler <streams.shp> <direction column>";

        private static int Main(string[] args)
        {
            try
            {
                // Path takes 6 or 7 arguments, and taking the last four from the end lets the
                // optional to-from column sit in between. With 6 arguments args[Length - 4] is
                // args[2], so the cost column is passed twice; with 7 it is args[3].
                if (args.Length >= 6 && args.Length <= 7 && args[0] == "path")
                {
                    // A vertex id that is not an integer makes int.Parse throw, and the catch
                    // below turns that into exit code 1.
                    ShortestPath(args[1], args[2], args[args.Length - 4], args[args.Length - 3], int.Parse(args[args.Length - 2]), int.Parse(args[args.Length - 1]));
                    return 0;
                }
                if (args.Length == 3 && args[0] == "strahler")
                {
                    Strahler(args[1], args[2]);
                    return 0;
                }
                Console.Error.WriteLine(Usage);
                return 1;
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("error: " + e.Message);
                return 1;
            }
        }

        /// <summary>
        /// With one cost column, both directions cost the same.
        /// </summary>
        private static void ShortestPath(string shp, string costColumn, string tfCostColumn, string directionColumn, int from, int to)
        {
            Network network = ShapefileSupport.CreateFromShapefile(shp,
                new NetworkParams { CostAttrName = costColumn, CostTFAttrName = tfCostColumn, Direction = directionColumn });
            PrintSize(network);
            Console.WriteLine("shortest path from vertex {0} {1} to vertex {2} {3}:", from, Format(network.GetVertexAt(from).Point),
                to, Format(network.GetVertexAt(to).Point));
            var path = new DijkstraShortestPathAlgorithm(network).Execute(from, to);
            if (path == null)
            {
                Console.WriteLine("  no route");
                return;
            }
            double total = 0;
            foreach (PolylineResult step in path)
            {
                Console.WriteLine("  record {0}: {1} -> {2}, cost {3}", step.DataIndex, Format(step.GraphicPolyline.FromNode),
                    Format(step.GraphicPolyline.ToNode), Format(step.Costs));
                // Each step's AccumulatedFromCosts is the cost before that step, so the last
                // step's value plus its own cost is the route total. For example, steps costing
                // 10, 10 and 5 end with 20 + 5 = 25.
                total = step.AccumulatedFromCosts + step.Costs;
            }
            Console.WriteLine("total cost " + Format(total));
        }

        private static void Strahler(string shp, string directionColumn)
        {
            Network network = ShapefileSupport.CreateSDNFromShapefile(shp, directionColumn);
            PrintSize(network);
            // Sorting by DataIndex prints the records in file order; Value holds the Strahler
            // order.
            foreach (PolylineResult part in new SDNStreamClassifyStrahler(network).Execute().OrderBy(r => r.DataIndex))
            {
                // The endpoints come from the edge's source and target vertices, so a To_From
                // record prints in flow order, not drawing order.
                Console.WriteLine("record {0}: {1} -> {2}, Strahler order {3}", part.DataIndex, Format(network.GetVertexAt(part.Edge.Source).Point),
                    Format(network.GetVertexAt(part.Edge.Target).Point), part.Value);
            }
        }

        private static void PrintSize(Network network)
        {
            Console.WriteLine("{0}: {1} vertices, {2} edges", network.Name, network.Graph.VertexCount, network.Graph.EdgeCount);
        }

        private static string Format(PointD point)
        {
            return "(" + Format(point.X) + ", " + Format(point.Y) + ")";
        }

        private static string Format(double value)
        {
            // This gives at most three decimals, no trailing zeros and a '.' separator in any
            // culture: 14.14213 prints as 14.142 and 10.0 as 10.
            return value.ToString("0.###", CultureInfo.InvariantCulture);
        }
    }
}

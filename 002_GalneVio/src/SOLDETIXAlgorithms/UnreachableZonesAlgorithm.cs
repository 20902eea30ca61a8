/*
 * Finds what no source can reach: a breadth-first search per source adds its discovered vertices
 * to one shared set, and the graph's other vertices are unreachable. Their out-edges are then
 * turned into one PolylineResult per polyline.
 */
using System.Collections.Generic;
using System.Linq;
using QuickGraph.Algorithms.Search;

namespace GalneVio.SOLDETIXAlgorithms
{
    public class UnreachableZonesAlgorithm : BaseNetworkAlgorithm
    {
        public UnreachableZonesAlgorithm(Network network) : base(network) { }
        /// <summary>
        /// 查找不可达顶点
        /// </summary>
        /// <param name="sources"></param>
        /// <returns></returns>
        public IEnumerable<int> FindUnreachableVertices(IEnumerable<int> sources)
        {
            HashSet<int> reachableVertext = new HashSet<int>();
            foreach(var source in sources)
            {
                BreadthFirstSearchAlgorithm<int, NetworkEdge> bfs
                    = new BreadthFirstSearchAlgorithm<int, NetworkEdge>(Network.Graph);
                bfs.DiscoverVertex += u=> reachableVertext.Add(u);
                bfs.Compute(source);
            }


            // With no sources the set stays empty, and every vertex is returned.
            return Network.Graph.Vertices.Except(reachableVertext).ToArray();
        }

        public IEnumerable<PolylineResult> FindUnreachablePolylines(IEnumerable<int> sources)
        {
            var resultVertext = FindUnreachableVertices(sources);
             // Grouping by polyline merges the two opposite edges of a two-way line and keeps the
             // result of the first one.
             return resultVertext.
                 SelectMany(a => this.Network.Graph.OutEdges(a)).
                 GroupBy(a => a.Polyline).
                 Select(a => this.Network.GetPolylineResult(a.First())).
                 ToArray();
        }
    }
}

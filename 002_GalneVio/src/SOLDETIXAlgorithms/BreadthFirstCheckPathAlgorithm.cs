/*
 * Returns the targets reachable from a source: a breadth-first search records each vertex it
 * discovers, and those are then matched against the targets.
 */
using System.Collections.Generic;
using System.Linq;
using QuickGraph.Algorithms.Search;

namespace GalneVio.SOLDETIXAlgorithms
{
    public class BreadthFirstCheckPathAlgorithm : BaseNetworkAlgorithm
    {
        public BreadthFirstCheckPathAlgorithm(Network network) : base(network) { }
             public IEnumerable<int> Execute(int source, IEnumerable<int> targets)
        {
             var reachablevertext = new List<int>(this.Network.Graph.VertexCount);
           BreadthFirstSearchAlgorithm<int, NetworkEdge>  bfs=new BreadthFirstSearchAlgorithm<int, NetworkEdge>(this.Network.Graph);
            bfs.DiscoverVertex += u => reachablevertext.Add(u);
            bfs.Compute(source);
            // Results follow discovery order without repeats, and targets that were never
            // discovered simply drop out.
            return reachablevertext.Intersect(targets).ToArray();
        }
    }
}

/*
 * Lists up to count shortest paths from source to target, ranked by QuickGraph's Hoffman–Pavley
 * algorithm with edge Tag as weight.
 */
using System.Collections.Generic;
using QuickGraph.Algorithms;
using QuickGraphAlg = global::QuickGraph.Algorithms;

namespace GalneVio.SOLDETIXAlgorithms
{
    /// <summary>
    /// k最短路径优先算法
    /// </summary>
    public class RankedShortestPathsAlgorithm : BaseNetworkAlgorithm
    {
        public RankedShortestPathsAlgorithm(Network network) : base(network) { }
        
        public IEnumerable<IEnumerable<NetworkEdge>> Execute(int source, int target, int count)
        {
            // The ranking algorithm needs in-edges as well as out-edges, so the graph is wrapped
            // in a bidirectional adapter.
            var bidirectionalGraph = new QuickGraph.BidirectionAdapterGraph<int, NetworkEdge>(this.Network.Graph);
            var algorithm = new QuickGraphAlg.RankedShortestPath.HoffmanPavleyRankedShortestPathAlgorithm<int, NetworkEdge>(bidirectionalGraph, (a) => a.Tag);
            
            algorithm.ShortestPathCount = count;
           algorithm.Compute(source, target);
            return algorithm.ComputedShortestPaths;
        }
    }
}

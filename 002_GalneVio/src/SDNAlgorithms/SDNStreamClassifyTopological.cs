/*
 * Numbers edges by their distance in edges from an outlet. Walks run upstream from every pour
 * point, raising each edge's source to one more than its target, and Math.Max keeps the largest
 * value across walks. An edge into an outlet reports 1, and the edge above it reports 2.
 */
namespace GalneVio.SDNAlgorithms
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class SDNStreamClassifyTopological : BaseSDNTraverseAlgorithm
    {
        public SDNStreamClassifyTopological(Network network) : base(network)
        {
        }

        public IEnumerable<PolylineResult> Execute()
        {
            int[] accumlates = new int[Enumerable.Count<int>(this.Network.Graph.Vertices)];
            for (int i = 0; i < accumlates.Length; i++)
            {
                accumlates[i] = 1;
            }
            base.TraverseUpStreamAll(delegate (int startNode, NetworkEdge edge, double costToEdge) {
                accumlates[edge.Source] = Math.Max(accumlates[edge.Source], accumlates[edge.Target] + 1);
            });
            return (from _ in this.Network.Graph.Edges select new PolylineResult(_, accumlates[_.Target]));
        }
    }
}

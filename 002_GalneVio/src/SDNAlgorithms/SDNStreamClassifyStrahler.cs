/*
 * Assigns Strahler stream orders, with every vertex starting at order 1. Each time a downstream
 * walk crosses an edge, the target's order is recomputed from the orders at the sources of all
 * edges entering it. It rises by one only when the highest order arrives on two or more of them,
 * so inputs 2 and 2 give 3 while 2 and 1 give 2. Each edge reports the order at its source.
 */
namespace GalneVio.SDNAlgorithms
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class SDNStreamClassifyStrahler : BaseSDNTraverseAlgorithm
    {
        public SDNStreamClassifyStrahler(Network network) : base(network)
        {
        }

        public IEnumerable<PolylineResult> Execute()
        {
            int[] accumlates = new int[Enumerable.Count<int>(this.Network.Graph.Vertices)];
            for (int i = 0; i < accumlates.Length; i++)
            {
                accumlates[i] = 1;
            }
            base.TraverseDownStreamAll(delegate (int startNode, NetworkEdge edge, double costToEdge) {
                int[] orders = (from e in this.Network.Graph.Edges
                    where e.Target == edge.Target
                    select accumlates[e.Source]).ToArray<int>();
                int maxOrder = orders.Max();
                accumlates[edge.Target] = (orders.Count<int>(o => o == maxOrder) > 1) ? (maxOrder + 1) : maxOrder;
            });
            return (from _ in this.Network.Graph.Edges select new PolylineResult(_, accumlates[_.Source]));
        }
    }
}

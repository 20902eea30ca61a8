namespace GalneVio.SDNAlgorithms
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class SDNStreamClassifyShreve : BaseSDNTraverseAlgorithm
    {
        public SDNStreamClassifyShreve(Network network) : base(network)
        {
        }

        public IEnumerable<PolylineResult> Execute()
        {
            int[] accumlates = new int[Enumerable.Count<int>(this.Network.Graph.Vertices)];
            // The count at each vertex is the number of source walks that traverse its incoming
            // edges. Each edge is reported with the count at its target.
            base.TraverseDownStreamAll((startNode, edge, costToEdge) => accumlates[edge.Target]++);
            return (from _ in this.Network.Graph.Edges select new PolylineResult(_, accumlates[_.Target]));
        }
    }
}

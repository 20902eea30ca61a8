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
            // The count at each vertex is the number of source walks that leave it, that is the
            // headwater links above it. Each edge is reported with the count at its source.
            base.TraverseDownStreamAll((startNode, edge, costToEdge) => accumlates[edge.Source]++);
            return (from _ in this.Network.Graph.Edges select new PolylineResult(_, accumlates[_.Source]));
        }
    }
}

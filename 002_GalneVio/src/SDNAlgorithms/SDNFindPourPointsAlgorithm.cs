/*
 * Returns the vertices that are the source of no edge, the network's outlets; Except also drops
 * duplicate vertex numbers.
 */
namespace GalneVio.SDNAlgorithms
{
    using System.Collections.Generic;
    using System.Linq;

    public class SDNFindPourPointsAlgorithm : BaseNetworkAlgorithm
    {
        public SDNFindPourPointsAlgorithm(Network network) : base(network)
        {
        }

        public IEnumerable<int> Execute()
        {
            return this.Network.Graph.Vertices.Except<int>(from _ in this.Network.Graph.Edges select _.Source);
        }
    }
}

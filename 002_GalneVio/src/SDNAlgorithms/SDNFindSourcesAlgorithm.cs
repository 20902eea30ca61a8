/*
 * Returns the vertices that are the target of no edge, where downstream walks start; Except also
 * drops duplicate vertex numbers.
 */
namespace GalneVio.SDNAlgorithms
{
    using System.Collections.Generic;
    using System.Linq;

    public class SDNFindSourcesAlgorithm : BaseNetworkAlgorithm
    {
        public SDNFindSourcesAlgorithm(Network network) : base(network)
        {
        }

        public IEnumerable<int> Execute()
        {
            return this.Network.Graph.Vertices.Except<int>(from _ in this.Network.Graph.Edges select _.Target);
        }
    }
}

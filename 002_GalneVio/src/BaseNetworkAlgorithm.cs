/*
 * Base for network algorithms; keeps the network that subclasses read.
 */
namespace GalneVio
{
    public abstract class BaseNetworkAlgorithm
    {
        protected BaseNetworkAlgorithm(Network network)
        {
            this.Network = network;
        }

        protected Network Network { get; private set; }
    }
}

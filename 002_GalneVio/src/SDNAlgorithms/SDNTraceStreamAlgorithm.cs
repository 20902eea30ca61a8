/*
 * Lists, in breadth-first order, the polyline result of every edge reached by walking upstream or
 * downstream from a start vertex. Any direction other than Upstream walks downstream, and each
 * reachable edge appears once.
 */
namespace GalneVio.SDNAlgorithms
{
    using System.Collections.Generic;

    public class SDNTraceStreamAlgorithm : BaseSDNTraverseAlgorithm
    {
        public SDNTraceStreamAlgorithm(Network network) : base(network)
        {
        }

        public IEnumerable<PolylineResult> Execute(int startNode, SDNTraceDirection direction)
        {
            List<PolylineResult> path = new List<PolylineResult>();
            BaseSDNTraverseAlgorithm.VisitNodeAction action = delegate (NetworkEdge edge, double costToEdge) {
                path.Add(this.Network.GetPolylineResult(edge));
            };
            if (direction == SDNTraceDirection.Upstream)
            {
                this.TraverseUpStream(startNode, action);
                return path;
            }
            this.TraverseDownStream(startNode, action);
            return path;
        }
    }
}

/*
 * Assigns each polyline to one of the given outlets by walking upstream from each outlet in turn
 * and tagging every polyline it reaches with that outlet's value. A cost array shared by all the
 * walks keeps, per vertex, the largest upstream cost found so far. A polyline that is already
 * tagged moves to a later outlet only if that walk reaches its source with a higher cost.
 */
namespace GalneVio.SDNAlgorithms
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.CompilerServices;

    public class SDNDelineateCatchmentsAlgorithm : BaseNetworkAlgorithm
    {
        public SDNDelineateCatchmentsAlgorithm(Network network) : base(network)
        {
        }

        public Dictionary<Polyline, object> Execute(Dictionary<int, object> outlets)
        {
            Dictionary<Polyline, object> catchments = new Dictionary<Polyline, object>();
            double[] costs = new double[this.Network.Graph.VertexCount];
            for (int i = 0; i < costs.Length; i++)
            {
                costs[i] = 0.0;
            }
            // A visited set per outlet keeps each vertex from being enqueued more than once.
            foreach (int outlet in outlets.Keys)
            {
                Queue<int> queue = new Queue<int>();
                HashSet<int> visited = new HashSet<int>();
                visited.Add(outlet);
                queue.Enqueue(outlet);
                while (queue.Count > 0)
                {
                    int node = queue.Dequeue();
                    foreach (NetworkEdge edge in from e in this.Network.Graph.Edges
                        where e.Target == node
                        select e)
                    {
                        if (visited.Add(edge.Source))
                        {
                            queue.Enqueue(edge.Source);
                        }
                        // The cost at the target comes from the shared array, which earlier
                        // outlets may already have raised. Example: if outlet A left the source at
                        // 5 and outlet B's walk reaches it at 7, the polyline is retagged to B and
                        // the source's cost becomes 7.
                        double cost = costs[edge.Target] + edge.Tag;
                        if (!catchments.ContainsKey(edge.Polyline))
                        {
                            catchments.Add(edge.Polyline, outlets[outlet]);
                            costs[edge.Source] = Math.Max(costs[edge.Source], cost);
                        }
                        else if (cost > costs[edge.Source])
                        {
                            costs[edge.Source] = cost;
                            catchments[edge.Polyline] = outlets[outlet];
                        }
                    }
                }
            }
            return catchments;
        }
    }
}

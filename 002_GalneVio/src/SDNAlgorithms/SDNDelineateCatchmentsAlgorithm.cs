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

        /// <summary>
        /// Assigns each polyline to an outlet's value. When catchments overlap, the outlet with the
        /// greater accumulated upstream cost at the edge's source wins.
        /// </summary>
        public Dictionary<Polyline, object> Execute(Dictionary<int, object> outlets)
        {
            Dictionary<Polyline, object> dictionary = new Dictionary<Polyline, object>();
            double[] numArray = new double[this.Network.Graph.VertexCount];
            for (int i = 0; i < numArray.Length; i++)
            {
                numArray[i] = 0.0;
            }
            // A visited set per outlet keeps each vertex from being enqueued more than once.
            foreach (int num2 in outlets.Keys)
            {
                Queue<int> queue = new Queue<int>();
                HashSet<int> visited = new HashSet<int>();
                visited.Add(num2);
                queue.Enqueue(num2);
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
                        // Cost from the outlet to this edge's source, built up along the upstream
                        // walk.
                        double num4 = numArray[edge.Target] + edge.Tag;
                        if (!dictionary.ContainsKey(edge.Polyline))
                        {
                            dictionary.Add(edge.Polyline, outlets[num2]);
                            numArray[edge.Source] = Math.Max(numArray[edge.Source], num4);
                        }
                        else if (num4 > numArray[edge.Source])
                        {
                            numArray[edge.Source] = num4;
                            dictionary[edge.Polyline] = outlets[num2];
                        }
                    }
                }
            }
            return dictionary;
        }
    }
}

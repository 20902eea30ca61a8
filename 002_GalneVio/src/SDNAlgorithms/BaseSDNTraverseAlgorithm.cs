/*
 * Provides breadth-first walks over the network's directed graph for the SDN algorithms that
 * derive from it. TraverseDownStream follows edges from source to target, and TraverseUpStream
 * follows them backwards. Each calls a visitor for every edge leaving, or entering, a vertex when
 * that vertex is first dequeued, passing the summed edge Tag along the path by which the walk
 * reached it. The All variants repeat a walk from every vertex with no in-edges, or from every
 * vertex with no out-edges, with fresh visited state each time. An edge below a confluence is
 * therefore visited once per start above it.
 */
namespace GalneVio.SDNAlgorithms
{
    using System.Collections.Generic;
    using System.Linq;

    public class BaseSDNTraverseAlgorithm : BaseNetworkAlgorithm
    {
        public BaseSDNTraverseAlgorithm(Network network) : base(network)
        {
        }

        /// <summary>
        /// Vertex numbers index an array sized VertexCount, so they must lie in 0..VertexCount-1. A
        /// vertex may be enqueued more than once, but only its first dequeue expands it. The cost
        /// handed on is therefore that of the path found first in FIFO order, which need not be the
        /// smallest. Each expansion scans every edge of the graph.
        /// </summary>
        protected void TraverseDownStream(int inlet, VisitNodeAction action)
        {
            Queue<VertexCost> queue = new Queue<VertexCost>();
            bool[] visited = new bool[this.Network.Graph.VertexCount];
            for (int i = 0; i < visited.Length; i++)
            {
                visited[i] = false;
            }
            queue.Enqueue(new VertexCost(inlet, 0.0));
            while (queue.Count > 0)
            {
                VertexCost visitingVertex = queue.Dequeue();
                if (!visited[visitingVertex.Vertex])
                {
                    visited[visitingVertex.Vertex] = true;
                    foreach (NetworkEdge edge in from e in this.Network.Graph.Edges
                        where e.Source == visitingVertex.Vertex
                        select e)
                    {
                        // costToEdge is the cost at the edge's source and leaves out the edge's
                        // own Tag: on a chain inlet→a→b with Tags 2 and 3, the two edges get 0 and
                        // 2.
                        action(edge, visitingVertex.Cost);
                        queue.Enqueue(new VertexCost(edge.Target, visitingVertex.Cost + edge.Tag));
                    }
                }
            }
        }

        protected void TraverseDownStreamAll(VisitNodeWithStartAction action)
        {
            foreach (int inlet in new SDNFindSourcesAlgorithm(this.Network).Execute())
            {
                this.TraverseDownStream(inlet, (edge, costToEdge) => action(inlet, edge, costToEdge));
            }
        }

        /// <summary>
        /// Mirrors TraverseDownStream over in-edges: costs accumulate from the outlet toward the
        /// headwaters, and the visitor gets the cost at the edge's target.
        /// </summary>
        protected void TraverseUpStream(int outlet, VisitNodeAction action)
        {
            Queue<VertexCost> queue = new Queue<VertexCost>();
            bool[] visited = new bool[this.Network.Graph.VertexCount];
            for (int i = 0; i < visited.Length; i++)
            {
                visited[i] = false;
            }
            queue.Enqueue(new VertexCost(outlet, 0.0));
            while (queue.Count > 0)
            {
                VertexCost visitingVertex = queue.Dequeue();
                if (!visited[visitingVertex.Vertex])
                {
                    visited[visitingVertex.Vertex] = true;
                    foreach (NetworkEdge edge in from e in this.Network.Graph.Edges
                        where e.Target == visitingVertex.Vertex
                        select e)
                    {
                        action(edge, visitingVertex.Cost);
                        queue.Enqueue(new VertexCost(edge.Source, visitingVertex.Cost + edge.Tag));
                    }
                }
            }
        }

        protected void TraverseUpStreamAll(VisitNodeWithStartAction action)
        {
            foreach (int outlet in new SDNFindPourPointsAlgorithm(this.Network).Execute())
            {
                this.TraverseUpStream(outlet, (edge, costToEdge) => action(outlet, edge, costToEdge));
            }
        }

        public delegate void VisitNodeAction(NetworkEdge edge, double costToEdge);

        public delegate void VisitNodeWithStartAction(int startNode, NetworkEdge edge, double costToEdge);

        /// <summary>
        /// Pairs a vertex with the cost accumulated on reaching it in a walk.
        /// </summary>
        public struct VertexCost
        {
            private int vertex;
            private double cost;
            public VertexCost(int v, double c) : this()
            {
                this.Vertex = v;
                this.Cost = c;
            }

            public int Vertex
            {
                get
                {
                    return this.vertex;
                }
                set
                {
                    this.vertex = value;
                }
            }
            public double Cost
            {
                get
                {
                    return this.cost;
                }
                set
                {
                    this.cost = value;
                }
            }
        }
    }
}

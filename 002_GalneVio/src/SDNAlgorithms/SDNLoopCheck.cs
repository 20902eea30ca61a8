/*
 * Finds vertices that lie on directed cycles and lists the polylines of a cycle through each.
 * HasLoops runs breadth-first walks from every source vertex, then from any vertex still
 * uncovered, so cycles with no source above them are searched as well. GetLoopPolylines calls
 * HasLoops and, for each vertex found, asks the shortest-path algorithm for a route that closes
 * the cycle. The covered field is shared by the walks of one HasLoops call and is reset at its
 * start.
 */
namespace GalneVio.SDNAlgorithms
{
    using GalneVio.SOLDETIXAlgorithms;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.CompilerServices;

    public class SDNLoopCheck : BaseNetworkAlgorithm
    {
        private bool[] covered;

        public SDNLoopCheck(Network network) : base(network)
        {
            this.covered = new bool[this.Network.Graph.VertexCount];
        }

        public IEnumerable<Tuple<int, IEnumerable<PolylineResult>>> GetLoopPolylines()
        {
            List<Tuple<int, IEnumerable<PolylineResult>>> result = new List<Tuple<int, IEnumerable<PolylineResult>>>();
            IEnumerable<int> loopNodes = this.HasLoops();
            DijkstraShortestPathAlgorithm spAl = new DijkstraShortestPathAlgorithm(this.Network);
            foreach (int ni in loopNodes)
            {
                // closed records whether any out-edge of ni led back to ni; the in-edges are tried
                // only if none did.
                bool closed = false;
                foreach (NetworkEdge outEdge in this.Network.Graph.OutEdges(ni))
                {
                    // A route is sought from the out-edge's target back to ni. When one exists,
                    // the out-edge is put in front so the list runs around the whole cycle. One
                    // entry is added for every out-edge that closes.
                    List<PolylineResult> list = spAl.Execute(outEdge.Target, ni)?.ToList<PolylineResult>();
                    if (list != null)
                    {
                        list.Insert(0, this.Network.GetPolylineResult(outEdge));
                        result.Add(new Tuple<int, IEnumerable<PolylineResult>>(ni, list));
                        closed = true;
                    }
                }
                if (!closed)
                {
                    foreach (NetworkEdge inEdge in from e in this.Network.Graph.Edges
                        where e.Target == ni
                        select e)
                    {
                        // The fallback looks for a route from ni to the in-edge's source and
                        // reports it under that source vertex rather than under ni.
                        List<PolylineResult> list = spAl.Execute(ni, inEdge.Source)?.ToList<PolylineResult>();
                        if (list != null)
                        {
                            list.Insert(0, this.Network.GetPolylineResult(inEdge));
                            result.Add(new Tuple<int, IEnumerable<PolylineResult>>(inEdge.Source, list));
                        }
                    }
                }
            }
            return result;
        }

        public IEnumerable<int> HasLoops()
        {
            SDNFindSourcesAlgorithm algorithm = new SDNFindSourcesAlgorithm(this.Network);
            HashSet<int> set = new HashSet<int>();
            bool[] reached = new bool[this.Network.Graph.VertexCount];
            this.covered = new bool[this.Network.Graph.VertexCount];
            foreach (int source in algorithm.Execute())
            {
                // The field covered tracks coverage across all walks of this call, while reached
                // is cleared for each walk.
                this.bfs(set, reached, source);
            }
            // Each bfs call marks at least its start vertex covered, so this loop ends;
            // Array.IndexOf picks the lowest-numbered uncovered vertex.
            while (this.covered.Any<bool>(f => !f))
            {
                this.bfs(set, reached, Array.IndexOf<bool>(this.covered, false));
            }
            return set.ToArray<int>();
        }

        /// <summary>
        /// A breadth-first walk. A vertex reached again is reported when it lies on a cycle, that
        /// is when it can be reached from one of its own out-edges, so a merge of two branches
        /// (a diamond shape) is not a loop vertex.
        /// </summary>
        private void bfs(HashSet<int> existedLoopNodes, bool[] reached, int startNode)
        {
            for (int i = 0; i < reached.Length; i++)
            {
                reached[i] = false;
            }
            Queue<int> queue = new Queue<int>();
            queue.Enqueue(startNode);
            while (queue.Count > 0)
            {
                int node = queue.Dequeue();
                if (reached[node])
                {
                    // Targets are enqueued without a reached check, so a vertex reached again
                    // shows up here on a later dequeue; the set keeps an already reported vertex
                    // from being tested again.
                    if (!existedLoopNodes.Contains(node) && this.Network.Graph.OutEdges(node).Any(e => new BreadthFirstCheckPathAlgorithm(this.Network).Execute(e.Target, new[] { node }).Any()))
                    {
                        existedLoopNodes.Add(node);
                    }
                }
                else
                {
                    reached[node] = true;
                    this.covered[node] = true;
                    IEnumerable<NetworkEdge> outEdges = null;
                    if (this.Network.Graph.TryGetOutEdges(node, out outEdges))
                    {
                        foreach (NetworkEdge edge in outEdges)
                        {
                            queue.Enqueue(edge.Target);
                        }
                    }
                }
            }
        }
    }
}

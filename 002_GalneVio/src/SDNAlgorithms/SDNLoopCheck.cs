namespace GalneVio.SDNAlgorithms
{
    using GalneVio.SOLDETIXAlgorithms;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.CompilerServices;

    public class SDNLoopCheck : BaseNetworkAlgorithm
    {
        private bool[] flags;

        public SDNLoopCheck(Network network) : base(network)
        {
            this.flags = new bool[this.Network.Graph.VertexCount];
        }

        /// <summary>
        /// For each loop vertex, this tries to close a cycle using an out-edge followed by the
        /// shortest path back. If none closes, it tries the shortest path from the vertex back to
        /// the source of each in-edge.
        /// </summary>
        public IEnumerable<Tuple<int, IEnumerable<PolylineResult>>> GetLoopPolylines()
        {
            List<Tuple<int, IEnumerable<PolylineResult>>> result = new List<Tuple<int, IEnumerable<PolylineResult>>>();
            IEnumerable<int> loopNodes = this.HasLoops();
            DijkstraShortestPathAlgorithm spAl = new DijkstraShortestPathAlgorithm(this.Network);
            foreach (int ni in loopNodes)
            {
                bool flag = false;
                using (IEnumerator<NetworkEdge> enumerator = this.Network.Graph.OutEdges(ni).GetEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        NetworkEdge current = enumerator.Current;
                        // A null result means there is no path back, so this edge closes no cycle.
                        List<PolylineResult> list = spAl.Execute(current.Target, ni)?.ToList<PolylineResult>();
                        if (list != null)
                        {
                            list.Insert(0, this.Network.GetPolylineResult(current));
                            result.Add(new Tuple<int, IEnumerable<PolylineResult>>(ni, list));
                            flag = true;
                        }
                    }
                }
                if (!flag)
                {
                    foreach (NetworkEdge edge2 in from _ in this.Network.Graph.Edges
                        where _.Target == ni
                        select _)
                    {
                        List<PolylineResult> list2 = spAl.Execute(ni, edge2.Source)?.ToList<PolylineResult>();
                        if (list2 != null)
                        {
                            list2.Insert(0, this.Network.GetPolylineResult(edge2));
                            result.Add(new Tuple<int, IEnumerable<PolylineResult>>(edge2.Source, list2));
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Collects the vertices that are reached more than once within a single walk. Walks start
        /// from every source, then from any vertex not yet reached, so cycles with no source are
        /// still found.
        /// </summary>
        public IEnumerable<int> HasLoops()
        {
            SDNFindSourcesAlgorithm algorithm = new SDNFindSourcesAlgorithm(this.Network);
            HashSet<int> set = new HashSet<int>();
            IEnumerable<int> enumerable = algorithm.Execute();
            bool[] flags = new bool[this.Network.Graph.VertexCount];
            this.flags = new bool[this.Network.Graph.VertexCount];
            using (IEnumerator<int> enumerator = enumerable.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    int num = enumerator.Current;
                    // The field flags track coverage across all walks of this call, while the local
                    // flags are cleared for each walk.
                    this.dfs(set, flags, num);
                }
            }
            while (this.flags.Any<bool>(f => !f))
            {
                int item = Array.IndexOf<bool>(this.flags, false);
                this.dfs(set, flags, item);
            }
            return set.ToArray<int>();
        }

        /// <summary>
        /// Despite its name, this is a breadth-first walk. A vertex reached again through a second
        /// path is reported even without a cycle, so a merge of two branches (a diamond shape) also
        /// counts as a loop vertex.
        /// </summary>
        private void dfs(HashSet<int> existedLoopNodes, bool[] flags, int startNode)
        {
            int num;
            for (num = 0; num < flags.Length; num++)
            {
                flags[num] = false;
            }
            Queue<int> queue = new Queue<int>();
            queue.Enqueue(startNode);
            while (queue.Count > 0)
            {
                int node = queue.Dequeue();
                if (flags[node])
                {
                    if (!existedLoopNodes.Contains(node))
                    {
                        existedLoopNodes.Add(node);
                    }
                }
                else
                {
                    flags[node] = true;
                    this.flags[node] = true;
                    IEnumerable<NetworkEdge> enumerable = null;
                    if (this.Network.Graph.TryGetOutEdges(node, out enumerable))
                    {
                        foreach (NetworkEdge edge in enumerable)
                        {
                            int target = edge.Target;
                            queue.Enqueue(target);
                        }
                    }
                }
            }
        }
    }
}

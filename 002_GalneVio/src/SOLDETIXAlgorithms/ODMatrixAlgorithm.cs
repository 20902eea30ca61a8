/*
 * Builds an origin–destination table: one Dijkstra run per origin, in parallel, with edge Tag as
 * cost, then one row per reachable destination with the summed cost. Unreachable pairs get no row,
 * and rows come back in no fixed order because origins finish concurrently.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using QuickGraph.Algorithms;

namespace GalneVio.SOLDETIXAlgorithms
{
    /// <summary>
    /// OD矩阵结果
    /// </summary>
    public class ODMatrixResult
    {
        /// <summary>
        /// 起点
        /// </summary>
        public int Origin { get; set; }
        /// <summary>
        /// 终点
        /// </summary>
        public int Destination { get; set; }
        /// <summary>
        /// 距离
        /// </summary>
        public double Distance { get; set; }
        /// <summary>
        /// 路径
        /// </summary>
        public Polyline Path { get; set; }
    }
    /// <summary>
    /// OD矩阵算法 
    /// </summary>
    public class ODMatrixAlgorithm : BaseNetworkAlgorithm
    {
        public ODMatrixAlgorithm(Network network) : base(network)
        {

        }
        /// <summary>
        /// 执行OD矩阵算法
        /// </summary>
        /// <param name="origins">出发点</param>
        /// <param name="destinations">目的点</param>
        public IEnumerable<ODMatrixResult> Execute(IEnumerable<int> origins, IEnumerable<int> destinations)
        {
           var results = new List<ODMatrixResult>();
           System.Threading.Tasks.Parallel.ForEach(origins, (origin) =>
            {
                // Each origin builds one shortest-path tree, and every destination is read from
                // it.
                var tryGetPath = this.Network.Graph.ShortestPathsDijkstra(a => a.Tag, origin);
                IEnumerable<NetworkEdge> path;
                foreach (var dest in destinations)
                {
                    if (tryGetPath(dest, out path))
                    {
                        double cost = 0;
                        foreach (var edge in path)
                        {
                            cost += edge.Tag;
                        }
                        // List<T> is not thread-safe; the lock keeps the parallel origin tasks
                        // from corrupting it.
                        lock (results)
                        {
                            // Path holds the graphic polyline of the route's first edge only, as
                            // returned by GetPolylineResult.
                            results.Add(new ODMatrixResult() { Distance = cost, Origin = origin, Destination = dest,Path=this.Network.GetPolylineResult(path.FirstOrDefault()).GraphicPolyline});
                        }
                    }
                }
            });
            // Returned only after Parallel.ForEach has finished every origin.
            return results;
        }
    }
}

/*
 * Finds the cheapest route between two vertices with QuickGraph's Dijkstra, using each edge's Tag
 * as cost. It turns every edge of the route into a PolylineResult that carries the cost reached
 * before that edge.
 */
using QuickGraph.Algorithms;
using System.Collections.Generic;
using System;

namespace GalneVio.SOLDETIXAlgorithms
{
    public class DijkstraShortestPathAlgorithm : BaseNetworkAlgorithm
    {
        public DijkstraShortestPathAlgorithm(Network network) : base(network) { }
        /// <summary>
        ///执行Dijkstra最短路径算法 
        /// </summary>
        /// <param name="fromNode"></param>
        /// <param name="toNode"></param>
        /// <returns></returns>
        public IEnumerable<PolylineResult> Execute(int fromNode, int toNode)
        {
            var edgeCost = new Func<NetworkEdge, double>(a => a.Tag);
            var tryGetPath = this.Network.Graph.ShortestPathsDijkstra(edgeCost, fromNode);
           IEnumerable<NetworkEdge> path;
            if (tryGetPath(toNode, out path))
            {
               var result=new List<PolylineResult>();
               double cost = 0;
                foreach (var edge in path)
                {
                   var polylineResult=this.Network.GetPolylineResult(edge);
                    // Cost is stored before the edge is added, so it marks the edge's start: tags
                    // 2, 3 and 5 give 0, 2 and 5.
                    polylineResult.AccumulatedFromCosts = cost;
                    result.Add(polylineResult);
                   cost += edge.Tag;
                }
                return result;
            }
            else
            {
                // Null, not an empty list, signals that there is no route.
                return null;
            }
            
        }
    }
}

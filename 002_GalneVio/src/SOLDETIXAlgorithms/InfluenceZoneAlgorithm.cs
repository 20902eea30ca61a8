/*
 * Splits a network into influence zones. Each Execute call seeds one zone at a vertex with an
 * influence budget, runs Dijkstra on edge Tag, and claims every vertex whose leftover budget
 * (influence minus distance) beats what it already holds. Calls therefore accumulate, and the
 * shared arrays remember, per vertex, the winning zone and its leftover. GetInfluenceZoneArea
 * turns one zone's vertices into whole or partly served polylines plus end points, and
 * GetNoMansLand collects the edges and edge pieces that no budget covers. Reset clears the
 * per-vertex state between scenarios.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GalneVio.SOLDETIXAlgorithms;
using QuickGraph.Algorithms.ShortestPath;
using QuickGraphAlg = global::QuickGraph.Algorithms;

namespace GalneVio.SOLDETIXAlgorithms
{
    /// <summary>
    /// A zone id. Equality compares Value, so a zone built with -1 equals NoMansZone and is treated
    /// as no man's land.
    /// </summary>
    public struct NetworkInfluenceZone
    {
        public int Value { get; set; }

        public NetworkInfluenceZone(int value) : this()
        {
            this.Value = value;
        }

        public static NetworkInfluenceZone NoMansZone
        {
            get
            {
                return new NetworkInfluenceZone(-1);
            }
        }

        public override string ToString()
        {
            return Value.ToString();
        }
    }

    /// <summary>
    /// Result of an area query: public read-only views that the algorithm fills through the
    /// internal members.
    /// </summary>
    public sealed class InfluenceZoneResult
    {
        private List<PolylineResult> _polylines;

        private List<NetworkVertex> _endVertices;

        public InfluenceZoneResult()
        {
            _polylines = new List<PolylineResult>();
            _endVertices = new List<NetworkVertex>();
        }

        public IEnumerable<PolylineResult> Polylines
        {
            get
            {
                return this._polylines;
            }
        }

        public IEnumerable<NetworkVertex> EndVertices
        {
            get
            {
                return this._endVertices;
            }
        }

        internal List<PolylineResult> InternalPolylines
        {
            get
            {
                return this._polylines;
            }
        }

        internal void AddPolyline(PolylineResult netPolyline)
        {
            this._polylines.Add(netPolyline);
        }

        internal void AddEndVertex(NetworkVertex endVertex)
        {
            this._endVertices.Add(endVertex);
        }
    }

    /// <summary>
    /// 势力范围算法
    /// </summary>
    public sealed class InfluenceZoneAlgorithm : BaseNetworkAlgorithm
    {
        public InfluenceZoneAlgorithm(Network network)
            : base(network)
        {
            // The per-vertex arrays are indexed by vertex id, so ids must lie in 0..VertexCount-1.
            _vertexZones = new NetworkInfluenceZone[network.Graph.VertexCount];
            _remainingInfluenceValues = new double[network.Graph.VertexCount];
            // Remembers the influence each zone was last seeded with; GetInfluenceZoneArea
            // subtracts a vertex's leftover from it to recover the distance from the seed.
            _zoneInfluenceMapping = new Dictionary<NetworkInfluenceZone, double>();
            this.ResetValues();
        }
        /// <summary>
        /// 用于保存给定顶点的势力所属
        /// </summary>
        private NetworkInfluenceZone[] _vertexZones;
        /// <summary>
        /// 潜在的潜在势力能力值
        /// </summary>
        private double[] _remainingInfluenceValues;
        /// <summary>
        /// 字典表用于保存区域编号与强度之间的关系
        /// </summary>
        private Dictionary<NetworkInfluenceZone, double> _zoneInfluenceMapping;

        /// <summary>
        /// Marks every vertex unclaimed with zero leftover; the zone-to-influence map is left as it
        /// is.
        /// </summary>
        private void ResetValues()
        {
            for (int i = 0; i < _vertexZones.Length; i++) {
                _vertexZones[i] = NetworkInfluenceZone.NoMansZone;
            }
            for (int i = 0; i < _remainingInfluenceValues.Length; i++) {
                _remainingInfluenceValues[i] = 0;
            }
        }

        /// <summary>
        /// 重新设置算法
        /// </summary>
        public void Reset()
        {
            // Call this before a new set of Execute calls; without it, zones from earlier calls
            // keep their claims.
            this.ResetValues();
        }
        /// <summary>
        /// 执行算法
        /// </summary>
        /// <param name="vertex"></param>
        /// <param name="influence"></param>
        /// <param name="zone"></param>
        public void Execute(int vertex, double influence, NetworkInfluenceZone zone)
        {
            // The seed is claimed outright, even over a zone that already held it with more
            // leftover.
            this._vertexZones[vertex] = zone;
            this._remainingInfluenceValues[vertex] = influence;
            
      
            // Seeding the same zone again replaces its recorded influence, and later cost figures
            // for that zone use the new value.
            if (this._zoneInfluenceMapping.ContainsKey(zone))
                this._zoneInfluenceMapping[zone] = influence;
            else
                this._zoneInfluenceMapping.Add(zone, influence);
            Func<NetworkEdge, double> edgeCost = (a) => a.Tag;


            var distanceAlgorithm = new DijkstraShortestPathAlgorithm<int, NetworkEdge>(Network.Graph,
                edgeCost, QuickGraphAlg.DistanceRelaxers.ShortestDistance);
            // Distances follow edge direction, and vertices the search cannot reach are left
            // untouched.
            distanceAlgorithm.Compute(vertex);
            foreach (var target in this.Network.Graph.Vertices)
            {
               double distance;
                if (distanceAlgorithm.TryGetDistance(target, out distance))
                {
                    // Leftover budget at the target: influence 10 at distance 4 leaves 6.
                    double dist = influence - distance;
                    // Only a strictly greater leftover wins. Because leftovers start at 0, only
                    // vertices closer than the influence are claimed, and on a tie the earlier
                    // zone keeps the vertex. Example: zone A leaves 6, and zone B with influence 8
                    // at distance 1 leaves 7 and takes over.
                    if (this._remainingInfluenceValues[target] < dist)
                    {
                        this._remainingInfluenceValues[target] = dist;
                        this._vertexZones[target] = zone;
                    }
                }
            }
        }

        /// <summary>
        /// 获取势力范围面积
        /// </summary>
        /// <param name="zone">势力范围编号</param>
        public InfluenceZoneResult GetInfluenceZoneArea(NetworkInfluenceZone zone)
        {
            // No man's land has no seed or recorded influence, so it is handled by GetNoMansLand
            // instead.
            if (zone.Equals(NetworkInfluenceZone.NoMansZone))
                return this.GetNoMansLand();

            var serviceVertices = this.Network.Graph.Vertices.Where(a => _vertexZones[a].Equals(zone));
            var result = new InfluenceZoneResult();
            //按折线段收集结果（用于检验重叠冗余）
            var polylines = new HashSet<PolylineResult>();
            // Tracks polylines already emitted whole, so a two-way line reached from both of its
            // ends is output once.
            var polylineSerial = new HashSet<Polyline>();

            //对每个服务顶点与这个顶点出边进行组合
            foreach (var serviceVertex in serviceVertices)
            {
                foreach (var edge in this.Network.Graph.OutEdges(serviceVertex))
                {
                    //折线段长度
                    double edgeLength = edge.Tag;
                    if (this._vertexZones[edge.Target].Equals(zone) && //目标点被服务，而原点可能同时被服务，也可能是终点
                        edgeLength <= this._remainingInfluenceValues[serviceVertex]) //折线长度小于可能服务值
                    {
                        //如果未处理到
                        if (!polylineSerial.Contains(edge.Polyline))
                        {
                            //线段剩余服务能力:线段边界的服务值。。重叠了不处理
                            double IP1Remaining = this._remainingInfluenceValues[serviceVertex];
                            // The end with the smaller leftover is farther from the seed;
                            // fromNodeServiced stays true when that end is the source, and also on
                            // a tie. Example: source 6 and target 3 give IP1Remaining 3 and false.
                            bool fromNodeServiced = true;
                            if (IP1Remaining > this._remainingInfluenceValues[edge.Target])
                            {
                                IP1Remaining = this._remainingInfluenceValues[edge.Target];
                                fromNodeServiced = false;
                            }
                            //根据几何关系判断方向//判断顶点与折线点异同
                            bool reverseGeometryDirection =
                                (fromNodeServiced && edge.Polyline.FromNode.Equals(this.Network.GetVertexAt(edge.Source).Point))
                                || (!fromNodeServiced && !edge.Polyline.FromNode.Equals(this.Network.GetVertexAt(edge.Source).Point));
                            // The geometry is reversed when it starts at the end with the smaller
                            // leftover (the source on a tie), so the kept line begins at the end
                            // nearer the seed.
                            var tempPolyline = edge.Polyline;
                            if (reverseGeometryDirection)
                            {
                                tempPolyline = tempPolyline.Reverse();
                            }

                            // Full edges carry the whole Tag as weight, the true flag, Forward and
                            // a length of 0; partial edges below pass false and the served length
                            // instead.
                            var tempPolylineResult = new PolylineResult(tempPolyline, edge.Polyline.DataIndex, edge.Tag, true,
                                PolylineDirection.Forward, 0, zone);
                            // Cost at the far end: a zone influence of 10 minus an IP1Remaining of
                            // 3 gives 7.
                            tempPolylineResult.AccumulatedFromCosts = this._zoneInfluenceMapping[zone] - IP1Remaining;
                            //结果合并并紧缩线段
                            polylines.Add(tempPolylineResult);
                            polylineSerial.Add(edge.Polyline);
                        }

                    }
                    else
                    {
                        //部分未被服务情之：线段末端存在同类服务，且服务强度大于折线段距离，则忽略不处理
                       
                        double actDistance = this._remainingInfluenceValues[serviceVertex];
                        // Here the edge is cut: either its target belongs to another zone or to
                        // none, or the source's leftover runs out before the edge's Tag.
                        bool duplicated = this.IsTwoWay(edge);

                        // Skips a two-way line that was already emitted whole, or one whose target
                        // end, in the same zone, covers it alone; that case is left to the
                        // opposite edge leaving the target.
                        if (duplicated
                            && (polylineSerial.Contains(edge.Polyline)
                            || (this._vertexZones[serviceVertex].Equals(this._vertexZones[edge.Target])
                            && this._remainingInfluenceValues[edge.Target] >= edgeLength)))
                            continue;
                        //处理部分服务区域
                        if (duplicated)
                        {
                            // On a two-way line both ends push into the edge, so the split uses
                            // the sum of the two leftovers.
                            actDistance += this._remainingInfluenceValues[edge.Target];
                        }
                        // The divisor is never less than the Tag. Example: Tag 10, geometric
                        // length 200, leftover 4, one-way: ratio 4/10, serviceLength 80 and
                        // serviceWeight 4. Two-way with 8 at the target: ratio 4/12, giving about
                        // 66.7 and 3.33.
                        actDistance = (actDistance > edgeLength ? actDistance : edgeLength);
                        //线段被服务长度
                        double lengthRatio = edge.Polyline.GetLength();
                        double serviceLength = lengthRatio * (this._remainingInfluenceValues[serviceVertex] / actDistance);
                        double serviceWeight = edge.Tag * (this._remainingInfluenceValues[serviceVertex] / actDistance);

                        //根据方向取子线
                        bool reverseGeometryDir = edge.Polyline.FromNode.Equals(this.Network.GetVertexAt(edge.Source).Point);
                        // The GetSubpolyline flag and the Forward/Backward direction both follow
                        // whether the stored geometry starts at the source vertex's point.
                        var tempPolyline = edge.Polyline.GetSubpolyline(serviceLength, reverseGeometryDir);

                        PolylineDirection direction = reverseGeometryDir ? PolylineDirection.Forward : PolylineDirection.Backward;
                        var tempPolylineResult = new PolylineResult(tempPolyline, edge.Polyline.DataIndex, serviceWeight,
                                false, direction, serviceLength, zone);
                        // Cost at the cut point is the distance to the source plus the served
                        // weight: influence 10, leftover 4 and weight 4 give 10, the point where
                        // the budget runs out.
                        tempPolylineResult.AccumulatedFromCosts = this._zoneInfluenceMapping[zone] -
                                                        this._remainingInfluenceValues[serviceVertex]
                                                        + serviceWeight;
                        //结果合并并紧缩线段
                        polylines.Add(tempPolylineResult);
                        //将动态服务顶点记录
                        result.AddEndVertex(new NetworkVertex(tempPolylineResult.GraphicPolyline.ToNode,
                                                              this.Network.GetVertexAt(serviceVertex).Level));//将顶点开始坐标转换为终止坐标，否则渲染的时候出现空隙
                    }
                }

                    // Dead ends also count as end vertices: a vertex with no out-edges, or with a
                    // single one leading to a neighbour with more leftover, which is nearer the
                    // seed. Taking two edges is enough to tell zero, one or more apart.
                    var availableOutEdges = this.Network.Graph.OutEdges(serviceVertex).Take(2).ToArray();
                    if (availableOutEdges.Length == 0 ||
                        availableOutEdges.Length == 1 && this._remainingInfluenceValues[availableOutEdges.First().Target] > this._remainingInfluenceValues[serviceVertex])
                    {
                        result.AddEndVertex(this.Network.GetVertexAt(serviceVertex));
                    }

            }
            result.InternalPolylines.AddRange(polylines);
            return result;
        }

        /// <summary>
        /// 获取未被服务区域
        /// </summary>
        public InfluenceZoneResult GetNoMansLand()
        {
            var result = new InfluenceZoneResult();
            //按折线段收集结果
            var polylines = new HashSet<PolylineResult>();
            // Used by the first loop only, so the two unserved edges of a two-way line produce one
            // result.
            var polylineSerial = new HashSet<Polyline>();

            // No man's land starts with the edges that leave an unreached vertex and that no zone
            // travels. Each is kept as a whole polyline, and each polyline once.
            var serviceVertices = this.Network.Graph.Vertices.Where(a => _vertexZones[a].Equals(NetworkInfluenceZone.NoMansZone));
            foreach (var serviceVertex in serviceVertices)
            {
                foreach (var edge in this.Network.Graph.OutEdges(serviceVertex))
                {
                    // The target is unreached too, or the polyline runs one way only, into the served
                    // target.
                    if (_vertexZones[edge.Target].Equals(NetworkInfluenceZone.NoMansZone)
                        || !this.IsTwoWay(edge))
                    {
                        var tempPolylineResult = this.Network.GetPolylineResult(edge);
                        if (!polylines.Contains(tempPolylineResult))
                        {
                            //过滤重复的折线段
                            if (!polylineSerial.Contains(edge.Polyline))
                            {
                                polylines.Add(tempPolylineResult);
                                polylineSerial.Add(edge.Polyline);
                            }
                        }
                    }

                }
            }
            // Second, each edge leaving a claimed vertex into an unclaimed one contributes the
            // part that the source's leftover does not cover. The first loop excludes the opposite
            // edge of such a two-way line, so the line is not also emitted whole.
            var partialEdges = this.Network.Graph.Edges
                .Where(a => !_vertexZones[a.Source].Equals(NetworkInfluenceZone.NoMansZone)
                && _vertexZones[a.Target].Equals(NetworkInfluenceZone.NoMansZone));

            foreach (var partialEdge in partialEdges)
            {
                double influenceSource = this._remainingInfluenceValues[partialEdge.Source];
                // The unserved remainder is proportional: Tag 10, leftover 4 and length 200 give
                // 120 and a weight of 6.
                double lengthSource = partialEdge.Polyline.GetLength() * ((partialEdge.Tag - influenceSource) / partialEdge.Tag);
                double weight = partialEdge.Tag - influenceSource;
                // Here the flag and the direction follow whether the geometry starts at the
                // target, the unserved end, which is the opposite of the zone-area case.
                bool reverseGeometryDir = partialEdge.Polyline.FromNode.Equals(this.Network.GetVertexAt(partialEdge.Target).Point);
                var tempPolyline = partialEdge.Polyline.GetSubpolyline(lengthSource, reverseGeometryDir);
                var tempDirection = reverseGeometryDir ? PolylineDirection.Forward : PolylineDirection.Backward;

                var tempPolylineResult = new PolylineResult(tempPolyline, partialEdge.Polyline.DataIndex, weight,
                                              false, tempDirection, lengthSource, NetworkInfluenceZone.NoMansZone);
                polylines.Add(tempPolylineResult);
            }

            // An edge with both ends served can still have an unserved middle when the two
            // remaining influences together fall short of its tag. The target's influence counts
            // only when the polyline can be travelled from the target too.
            Func<NetworkEdge, double> targetInfluence = a => this.IsTwoWay(a) ? this._remainingInfluenceValues[a.Target] : 0;
            var partialZones = this.Network.Graph.Edges
                .Where(a => !_vertexZones[a.Source].Equals(NetworkInfluenceZone.NoMansZone)
                && !_vertexZones[a.Target].Equals(NetworkInfluenceZone.NoMansZone)
                && this._remainingInfluenceValues[a.Source] + targetInfluence(a) < a.Tag);

            // Both directions of a two-way line pass the test with the same sum, so this set keeps
            // the first and drops the second.
            HashSet<Polyline> polylineSet = new HashSet<Polyline>();
            foreach (var partialZone in partialZones)
            {
                if (!polylineSet.Contains(partialZone.Polyline))
                {
                    polylineSet.Add(partialZone.Polyline);

                    double influenceSource = this._remainingInfluenceValues[partialZone.Source];
                    double influenceTarget = targetInfluence(partialZone);
                    bool reverseGeometryDir = partialZone.Polyline.FromNode.Equals(this.Network.GetVertexAt(partialZone.Source).Point);
                    // The pieces are proportional to leftover over Tag: Tag 10, length 200 and
                    // leftovers 3 and 2 give 60 and 40, leaving 100 unserved with a weight of 5.
                    // On a one-way line the target piece is 0.
                    double lengthSource = partialZone.Polyline.GetLength() * (influenceSource / partialZone.Tag);
                    double lengthTarget = partialZone.Polyline.GetLength() * (influenceTarget / partialZone.Tag);
                    double lengthNML = partialZone.Polyline.GetLength() - lengthSource - lengthTarget;

                    // Two nested cuts isolate the middle. In the example, the first keeps 160 when
                    // the geometry starts at the source (140 otherwise), and the second keeps the
                    // 100.
                    var tempPolyline = reverseGeometryDir
                                           ? partialZone.Polyline.GetSubpolyline(partialZone.Polyline.GetLength() - lengthTarget, true).GetSubpolyline(lengthNML, false)
                                           : partialZone.Polyline.GetSubpolyline(partialZone.Polyline.GetLength() - lengthSource, true).GetSubpolyline(lengthNML, false);

                    double tempWeight = partialZone.Tag - influenceSource - influenceTarget;

                    // Middle pieces are always tagged Forward and NoMansZone, whatever their
                    // geometry's direction.
                    var tempPolylineResult = new PolylineResult(tempPolyline, partialZone.Polyline.DataIndex,
                                                  tempWeight, false, PolylineDirection.Forward, lengthNML, NetworkInfluenceZone.NoMansZone);
                    polylines.Add(tempPolylineResult);
                }
            }
            result.InternalPolylines.AddRange(polylines);
            return result;
        }

        /// <summary>
        /// True when an opposite edge shares this edge's polyline, meaning the line can be
        /// travelled both ways.
        /// </summary>
        private bool IsTwoWay(NetworkEdge edge)
        {
            IEnumerable<NetworkEdge> edges;
            // Only an opposite edge on the same polyline counts; a reverse edge drawn on a
            // different line does not make this one two-way.
            return this.Network.Graph.TryGetEdges(edge.Target, edge.Source, out edges) && edges.Any(a => a.Polyline.Equals(edge.Polyline));
        }
    }
}

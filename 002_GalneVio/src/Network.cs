namespace GalneVio
{
    using System.Collections.Generic;
    using System.Linq;
    using GalneVio.SOLDETIXAlgorithms;
    using QuickGraph;

    public class NetworkVertex
    {
        public NetworkVertex(PointD point, int level)
        {
            this.Point = point;
            this.Level = level;
        }

        public PointD Point { get; private set; }

        /// <summary>
        /// The node level of this end (for example a grade level): ends at the same point join
        /// only when their levels are equal too.
        /// </summary>
        public int Level { get; private set; }
    }

    /// <summary>
    /// A directed edge whose Tag is its cost. It keeps reference identity, so a parallel edge
    /// between the same two vertices is never taken for this one.
    /// </summary>
    public class NetworkEdge : TaggedEdge<int, double>
    {
        public NetworkEdge(int source, int target, double cost, Polyline polyline)
            : base(source, target, cost)
        {
            this.Polyline = polyline;
        }

        public Polyline Polyline { get; private set; }
    }

    public class Network
    {
        private readonly List<NetworkVertex> vertices = new List<NetworkVertex>();
        private readonly Dictionary<KeyValuePair<PointD, int>, int> vertexIds = new Dictionary<KeyValuePair<PointD, int>, int>();

        public Network()
        {
            // The default graph allows parallel edges, so two parts between the same two vertices
            // both stay.
            this.Graph = new AdjacencyGraph<int, NetworkEdge>();
        }

        public string Name { get; set; }

        public NetworkParams Params { get; set; }

        /// <summary>
        /// Vertex ids run from 0 to VertexCount - 1 in the order the vertices were added.
        /// </summary>
        public AdjacencyGraph<int, NetworkEdge> Graph { get; private set; }

        /// <summary>
        /// Returns the id of the vertex at this point and level, adding it when there is none yet.
        /// </summary>
        public int AddVertex(NetworkVertex vertex)
        {
            KeyValuePair<PointD, int> key = new KeyValuePair<PointD, int>(vertex.Point, vertex.Level);
            int id;
            if (!this.vertexIds.TryGetValue(key, out id))
            {
                id = this.vertices.Count;
                this.vertices.Add(vertex);
                this.vertexIds.Add(key, id);
                this.Graph.AddVertex(id);
            }
            return id;
        }

        /// <summary>
        /// Adds one directed edge. Every caller passes false for the flag; what true meant is not
        /// known, so it is not used.
        /// </summary>
        public void AddEdge(int source, int target, double cost, bool flag, Polyline polyline)
        {
            this.Graph.AddEdge(new NetworkEdge(source, target, cost, polyline));
        }

        public NetworkVertex GetVertexAt(int id)
        {
            return this.vertices[id];
        }

        /// <summary>
        /// A new result for the whole edge, its geometry turned to run from Source to Target.
        /// </summary>
        public PolylineResult GetPolylineResult(NetworkEdge edge)
        {
            bool forward = this.GetVertexAt(edge.Source).Point.Equals(edge.Polyline.FromNode);
            return new PolylineResult(forward ? edge.Polyline : edge.Polyline.Reverse(), edge.Polyline.DataIndex, edge.Tag, true,
                forward ? PolylineDirection.Forward : PolylineDirection.Backward, 0, NetworkInfluenceZone.NoMansZone);
        }
    }

    public static class NetworkGraphExtensions
    {
        /// <summary>
        /// True when the edge is among the out-edges of the vertex.
        /// </summary>
        public static bool IsOutEdge(this AdjacencyGraph<int, NetworkEdge> graph, int vertex, NetworkEdge edge)
        {
            return graph.ContainsVertex(vertex) && graph.OutEdges(vertex).Contains(edge);
        }
    }
}

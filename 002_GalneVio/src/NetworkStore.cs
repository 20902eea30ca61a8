/*
 * Saves a Network to a binary file and loads it back. ReadNetwork must read every field in the
 * same order and type that WriteNetwork writes it. Strings and the params block carry a presence
 * flag in front, so null values survive the round trip. Each polyline is written once, and every
 * edge refers to its polyline by index.
 */
namespace GalneVio
{
    using System.Collections.Generic;
    using System.IO;

    /// <summary>
    /// Writes a network to a private binary file and reads it back whole: name, params, vertices
    /// in id order, each polyline once, and the edges in order, so that the two edges of a
    /// two-way part share one polyline again after reading.
    /// </summary>
    public static class NetworkStore
    {
        public static void WriteNetwork(Network network, string fileName)
        {
            // File.Create replaces any existing file.
            using (BinaryWriter writer = new BinaryWriter(File.Create(fileName)))
            {
                WriteString(writer, network.Name);
                NetworkParams p = network.Params;
                // The flag lets ReadNetwork leave Params null when there were none.
                writer.Write(p != null);
                if (p != null)
                {
                    WriteString(writer, p.CostAttrName);
                    WriteString(writer, p.CostTFAttrName);
                    WriteString(writer, p.Direction);
                    WriteString(writer, p.DataSourceFullPath);
                    // The enum is stored as its int value.
                    writer.Write((int) p.NetworkType);
                }
                // Vertices are written in id order. Reading them back through AddVertex assigns
                // ids in order of addition, so every vertex gets its old id again.
                writer.Write(network.Graph.VertexCount);
                for (int i = 0; i < network.Graph.VertexCount; i++)
                {
                    NetworkVertex vertex = network.GetVertexAt(i);
                    writer.Write(vertex.Point.X);
                    writer.Write(vertex.Point.Y);
                    writer.Write(vertex.Level);
                }
                // Polyline has no equality override, so this map matches by reference. The two
                // edges of a two-way part share one entry. Indexes follow first appearance: if
                // edges 0 and 1 share a polyline and edge 2 has its own, the indexes are 0, 0, 1.
                Dictionary<Polyline, int> polylineIds = new Dictionary<Polyline, int>();
                List<Polyline> polylines = new List<Polyline>();
                foreach (NetworkEdge edge in network.Graph.Edges)
                {
                    if (!polylineIds.ContainsKey(edge.Polyline))
                    {
                        polylineIds.Add(edge.Polyline, polylines.Count);
                        polylines.Add(edge.Polyline);
                    }
                }
                writer.Write(polylines.Count);
                foreach (Polyline polyline in polylines)
                {
                    // Each polyline is written as its DataIndex, its point count, then the X and Y
                    // of each point.
                    writer.Write(polyline.DataIndex);
                    writer.Write(polyline.Count);
                    for (int i = 0; i < polyline.Count; i++)
                    {
                        writer.Write(polyline[i].X);
                        writer.Write(polyline[i].Y);
                    }
                }
                // A second pass over Edges writes the edges in the same order the first pass saw
                // them.
                writer.Write(network.Graph.EdgeCount);
                foreach (NetworkEdge edge in network.Graph.Edges)
                {
                    writer.Write(edge.Source);
                    writer.Write(edge.Target);
                    writer.Write(edge.Tag);
                    // This lookup cannot miss, because the first pass added the polyline of every
                    // edge.
                    writer.Write(polylineIds[edge.Polyline]);
                }
            }
        }

        public static Network ReadNetwork(string fileName)
        {
            using (BinaryReader reader = new BinaryReader(File.OpenRead(fileName)))
            {
                Network network = new Network();
                network.Name = ReadString(reader);
                // Mirrors the presence flag written for Params.
                if (reader.ReadBoolean())
                {
                    network.Params = new NetworkParams {
                        CostAttrName = ReadString(reader),
                        CostTFAttrName = ReadString(reader),
                        Direction = ReadString(reader),
                        DataSourceFullPath = ReadString(reader),
                        NetworkType = (NetworkType) reader.ReadInt32()
                    };
                }
                int vertexCount = reader.ReadInt32();
                for (int i = 0; i < vertexCount; i++)
                {
                    PointD point = new PointD(reader.ReadDouble(), reader.ReadDouble());
                    // C# evaluates arguments left to right, so X, Y and then the level are read in
                    // the order they were written.
                    network.AddVertex(new NetworkVertex(point, reader.ReadInt32()));
                }
                // The array length is the polyline count written before the polylines.
                Polyline[] polylines = new Polyline[reader.ReadInt32()];
                for (int i = 0; i < polylines.Length; i++)
                {
                    int dataIndex = reader.ReadInt32();
                    PointD[] points = new PointD[reader.ReadInt32()];
                    for (int j = 0; j < points.Length; j++)
                    {
                        points[j] = new PointD(reader.ReadDouble(), reader.ReadDouble());
                    }
                    polylines[i] = new Polyline(points, dataIndex);
                }
                int edgeCount = reader.ReadInt32();
                for (int i = 0; i < edgeCount; i++)
                {
                    int source = reader.ReadInt32();
                    int target = reader.ReadInt32();
                    double cost = reader.ReadDouble();
                    // Edges that stored the same index get the same Polyline instance back.
                    network.AddEdge(source, target, cost, false, polylines[reader.ReadInt32()]);
                }
                return network;
            }
        }

        private static void WriteString(BinaryWriter writer, string value)
        {
            // BinaryWriter.Write(string) throws on null, so a flag marks whether a string follows.
            writer.Write(value != null);
            if (value != null)
            {
                writer.Write(value);
            }
        }

        private static string ReadString(BinaryReader reader)
        {
            // A false flag means the value was null.
            return reader.ReadBoolean() ? reader.ReadString() : null;
        }
    }
}

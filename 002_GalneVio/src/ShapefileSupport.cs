/*
 * Connects shapefile data to the network model. CreateFromShapefile reads polyline records and
 * their matching .dbf rows in step and turns each part of each record into a Polyline carrying the
 * record number. It then adds one or two directed edges per part, as a caller-supplied function
 * decides; the other two builders supply such a function. UpdateNetworkCosts later rereads a .dbf
 * and matches its rows to edges through that record number.
 */
namespace GalneVio
{
    using ET.ShapeFile;
    using System;
    using System.IO;
    using System.Linq;

    public class ShapefileSupport
    {
        public ShapefileSupport()
        {
        }

        /// <summary>
        /// Matching is exact and case-sensitive after trimming, and any unrecognised text gives
        /// Bidirectional. The argument must not be null, since Trim is called on it.
        /// </summary>
        public static Direction StringToDirection(string direction)
        {
            Direction result = Direction.Bidirectional;
            direction = direction.Trim();
            if (direction == "From_To")
            {
                return Direction.FromTo;
            }
            if (direction == "To_From")
            {
                return Direction.ToFrom;
            }
            if (direction == "None")
            {
                result = Direction.None;
            }
            return result;
        }

        public static PointD[] ConvertShapePointToPointD(ET.ShapeFile.Point[] points)
        {
            PointD[] pointDs = new PointD[points.Length];
            for (int i = 0; i < points.Length; i++)
            {
                pointDs[i] = new PointD(points[i].X, points[i].Y);
            }
            return pointDs;
        }

        /// <summary>
        /// An empty polyline gives the default value instead of a shape. Otherwise the bounding box
        /// is seeded with the first point and widened point by point: for (2,5) and (4,1) it spans
        /// (2,1) to (4,5).
        /// </summary>
        public static ET.ShapeFile.Polyline ConvertPolylineToShapePolyline(GalneVio.Polyline polyline)
        {
            if (polyline.Count == 0)
            {
                return default(ET.ShapeFile.Polyline);
            }
            ET.ShapeFile.Polyline shapePolyline = new ET.ShapeFile.Polyline(1, polyline.Count);
            double minX = polyline[0].X;
            double minY = polyline[0].Y;
            double maxX = polyline[0].X;
            double maxY = polyline[0].Y;
            for (int i = 0; i < polyline.Count; i++)
            {
                PointD pointd = polyline[i];
                shapePolyline[i] = new ET.ShapeFile.Point(pointd.X, pointd.Y);
                minX = Math.Min(minX, pointd.X);
                minY = Math.Min(minY, pointd.Y);
                maxX = Math.Max(maxX, pointd.X);
                maxY = Math.Max(maxY, pointd.Y);
            }
            shapePolyline.BoundingBox = new ET.ShapeFile.Box(minX, minY, maxX, maxY);
            return shapePolyline;
        }

        /// <summary>
        /// Converts element by element, so empty polylines leave default entries in the result.
        /// </summary>
        public static ET.ShapeFile.Polyline[] ConvertPolylinesToShapePolylines(GalneVio.Polyline[] polylines)
        {
            ET.ShapeFile.Polyline[] polylineArray = new ET.ShapeFile.Polyline[polylines.Length];
            for (int i = 0; i < polylines.Length; i++)
            {
                polylineArray[i] = ConvertPolylineToShapePolyline(polylines[i]);
            }
            return polylineArray;
        }

        /// <summary>
        /// Throws before the .dbf is opened when the shapes are not PolyLine or PolyLineZ. The
        /// finally block closes whichever readers were opened, including when an exception
        /// propagates.
        /// </summary>
        public static Network CreateFromShapefile(string fileName, FuncGetPolylineAttrbites funcGetAttributes)
        {
            Network network = null;
            int index = -1;
            string path = Path.ChangeExtension(fileName, ".dbf");
            ShapeFileReader reader = null;
            DBFReader dbfReader = null;
            try
            {
                reader = new ShapeFileReader(fileName);
                if ((reader.MainHeader.ShapeType != ShapeTypes.PolyLine) && (reader.MainHeader.ShapeType != ShapeTypes.PolyLineZ))
                {
                    throw new Exception("Shapefile does not contain Polyline type");
                }
                dbfReader = new DBFReader(path);
                network = new Network();
                network.Name = Path.GetFileNameWithoutExtension(fileName);
                while (reader.MoveNext())
                {
                    // index counts every record, empty ones included, and the .dbf reader advances
                    // once per record. This keeps index equal to the current .dbf row number,
                    // which becomes each part's DataIndex.
                    index++;
                    dbfReader.MoveNext();
                    ET.ShapeFile.Polyline polyline = (ET.ShapeFile.Polyline) reader.Current;
                    if (polyline.NumPoints == 0)
                    {
                        continue;
                    }
                    for (int i = 0; i < polyline.NumParts; i++)
                    {
                        // All parts of one record share the same index and attribute row, but each
                        // part gets its own call to the attribute function and its own edges.
                        GalneVio.Polyline part = new GalneVio.Polyline(ConvertShapePointToPointD(polyline.GetPart(i)), index);
                        PolylineAttributes attributes = funcGetAttributes(part, dbfReader);
                        // Direction.None leaves the part out of the graph, adding neither vertices
                        // nor edges.
                        if (attributes.Direction != Direction.None)
                        {
                            NetworkVertex fromVertex = new NetworkVertex(part.FromNode, attributes.FromNodeLevel);
                            NetworkVertex toVertex = new NetworkVertex(part.ToNode, attributes.ToNodeLevel);
                            int fromIndex = network.AddVertex(fromVertex);
                            int toIndex = network.AddVertex(toVertex);
                            switch (attributes.Direction)
                            {
                                // A Bidirectional part gives two edges over the same Polyline:
                                // from-to with Costs and to-from with TFCosts. Both edges
                                // therefore share one DataIndex row in UpdateNetworkCosts.
                                case Direction.Bidirectional:
                                    network.AddEdge(fromIndex, toIndex, attributes.Costs, false, part);
                                    network.AddEdge(toIndex, fromIndex, attributes.TFCosts, false, part);
                                    break;

                                case Direction.FromTo:
                                    network.AddEdge(fromIndex, toIndex, attributes.Costs, false, part);
                                    break;

                                case Direction.ToFrom:
                                    network.AddEdge(toIndex, fromIndex, attributes.TFCosts, false, part);
                                    break;
                            }
                        }
                    }
                }
            }
            finally
            {
                if (reader != null)
                {
                    reader.Close();
                }
                if (dbfReader != null)
                {
                    dbfReader.Close();
                }
            }
            return network;
        }

        private static int ConvertToLevel(object a)
        {
            int level;
            try
            {
                try
                {
                    return Convert.ToInt32(a);
                }
                catch
                {
                    double value = Convert.ToDouble(a);
                    if (value < 0.0)
                    {
                        return 0;
                    }
                    if (value > 255.0)
                    {
                        return 0xff;
                    }
                }
                level = 1;
            }
            catch
            {
                level = 1;
            }
            return level;
        }

        public static Network CreateFromShapefile(string fileName, NetworkParams attributeNames)
        {
            // Costs and the direction are read per record from the named attribute columns. A node
            // level of -1 is passed for both ends.
            Network network = CreateFromShapefile(fileName, delegate (Polyline polyline, DBFReader dbf) {
                PolylineAttributes attributes = new PolylineAttributes();
                attributes.Costs = Convert.ToDouble(dbf[attributeNames.CostAttrName]);
                attributes.TFCosts = Convert.ToDouble(dbf[attributeNames.CostTFAttrName]);
                // The direction column is cast to string, so it must hold text; a null value fails
                // at Trim in StringToDirection.
                attributes.Direction = StringToDirection((string) dbf[attributeNames.Direction]);
                attributes.FromNodeLevel = -1;
                attributes.ToNodeLevel = -1;
                return attributes;
            });
            network.Params = attributeNames;
            return network;
        }

        public static Network CreateSDNFromShapefile(string fileName, string directionAttrName)
        {
            // Both cost directions are the part's geometric length, and node levels are left at
            // the PolylineAttributes defaults.
            Network network = CreateFromShapefile(fileName, delegate (Polyline polyline, DBFReader dbf) {
                PolylineAttributes attributes = new PolylineAttributes();
                attributes.Costs = attributes.TFCosts = polyline.GetLength();
                attributes.Direction = StringToDirection((string) dbf[directionAttrName]);
                return attributes;
            });
            network.Params = new NetworkParams {
                DataSourceFullPath = fileName,
                NetworkType = NetworkType.SDN,
                Direction = directionAttrName
            };
            return network;
        }

        /// <summary>
        /// Edges sorted by DataIndex are merged against the .dbf rows in order: while the reader is
        /// on row r, every edge whose DataIndex is r gets its Tag from compute. Example: DataIndex
        /// values 0, 0, 2 update two edges at row 0, none at row 1 and one at row 2. Edges whose
        /// DataIndex lies past the last row keep their old cost. The extension is replaced by .dbf,
        /// so a .shp path may be passed.
        /// </summary>
        public static void UpdateNetworkCosts(Network network, string dbfFileName, Func<NetworkEdge, DBFReader, double> compute)
        {
            dbfFileName = Path.ChangeExtension(dbfFileName, ".dbf");
            DBFReader dbfReader = new DBFReader(dbfFileName);
            try
            {
                int pIndex = 0;
                // Rows are counted from 0, like DataIndex in CreateFromShapefile.
                int current = 0;
                NetworkEdge[] edges = network.Graph.Edges.ToArray<NetworkEdge>().OrderBy<NetworkEdge, int>(e => e.Polyline.DataIndex).ToArray<NetworkEdge>();
                while (dbfReader.MoveNext())
                {
                    while ((pIndex < edges.Length) && (edges[pIndex].Polyline.DataIndex == current))
                    {
                        NetworkEdge item = edges[pIndex];
                        network.Graph.RemoveEdge(edges[pIndex]);
                        item.Tag = compute(edges[pIndex], dbfReader);
                        network.Graph.AddEdge(item);
                        pIndex++;
                    }
                    current++;
                }
            }
            finally
            {
                dbfReader.Close();
            }
        }

        public static void UpdateNetworkCosts(Network network, string dbfFileName, string newCostAttr)
        {
            // The same column is used for every edge, so both edges of a Bidirectional part get
            // the same cost.
            UpdateNetworkCosts(network, dbfFileName, (e, dbf) => Convert.ToDouble(dbf[newCostAttr]));
        }

        /// <summary>
        /// For each edge, the from-to column is used when the edge runs from its polyline's from
        /// node; otherwise the to-from column is used.
        /// </summary>
        public static void UpdateNetworkCosts(Network network, string dbfFileName, string newFTCostAttr, string newTFCostAttr)
        {
            UpdateNetworkCosts(network, dbfFileName, delegate (NetworkEdge e, DBFReader dbf) {
                if (network.GetVertexAt(e.Source).Point.Equals(e.Polyline.FromNode))
                {
                    return Convert.ToDouble(dbf[newFTCostAttr]);
                }
                return Convert.ToDouble(dbf[newTFCostAttr]);
            });
        }
    }
}

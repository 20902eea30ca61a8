namespace GalneVio.Tests
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using NetTopologySuite.Geometries;
    using NetTopologySuite.IO.Esri;
    using NetTopologySuite.IO.Esri.Dbf.Fields;
    using NetTopologySuite.IO.Esri.Shapefiles.Writers;

    /// <summary>
    /// One record to write: its attribute values in column order and its parts, each a flat
    /// x, y, x, y... list. No parts writes a null shape.
    /// </summary>
    internal sealed class Record
    {
        public Record(object[] values, params double[][] parts)
        {
            this.Values = values;
            this.Parts = parts;
        }

        public object[] Values { get; }

        public double[][] Parts { get; }
    }

    /// <summary>
    /// A temp folder for the small shapefiles (.shp, .shx, .dbf) a test writes with
    /// NetTopologySuite's writer; deleted on Dispose.
    /// </summary>
    internal sealed class ShapefileFolder : IDisposable
    {
        private static readonly GeometryFactory Factory = new GeometryFactory();

        public ShapefileFolder()
        {
            this.Folder = Path.Combine(Path.GetTempPath(), "GalneVio.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(this.Folder);
        }

        public string Folder { get; }

        /// <summary>
        /// Writes name.shp/.shx/.dbf and returns the .shp path. A string value makes a character
        /// column, any other value a numeric one.
        /// </summary>
        public string Write(string name, ShapeType type, string[] columns, params Record[] records)
        {
            string shp = Path.Combine(this.Folder, name + ".shp");
            List<DbfField> fields = new List<DbfField>();
            for (int i = 0; i < columns.Length; i++)
            {
                if (records[0].Values[i] is string)
                {
                    fields.AddCharacterField(columns[i], 20);
                }
                else
                {
                    fields.AddNumericDoubleField(columns[i]);
                }
            }
            using (ShapefileWriter writer = Shapefile.OpenWrite(shp, new ShapefileWriterOptions(type, fields.ToArray())))
            {
                foreach (Record record in records)
                {
                    writer.Geometry = ToGeometry(type, record.Parts);
                    for (int i = 0; i < columns.Length; i++)
                    {
                        fields[i].Value = record.Values[i] is string ? record.Values[i] : Convert.ToDouble(record.Values[i]);
                    }
                    writer.Write();
                }
            }
            return shp;
        }

        public string WriteLines(string name, string[] columns, params Record[] records)
        {
            return this.Write(name, ShapeType.PolyLine, columns, records);
        }

        public void Dispose()
        {
            Directory.Delete(this.Folder, true);
        }

        private static Geometry ToGeometry(ShapeType type, double[][] parts)
        {
            if (parts.Length == 0)
            {
                return MultiLineString.Empty;
            }
            bool z = type == ShapeType.PolyLineZM;
            Coordinate[][] coordinates = parts.Select(p => Enumerable.Range(0, p.Length / 2)
                .Select(i => z ? new CoordinateZ(p[2 * i], p[2 * i + 1], 1.0) : new Coordinate(p[2 * i], p[2 * i + 1])).ToArray()).ToArray();
            if (type == ShapeType.Point)
            {
                return Factory.CreatePoint(coordinates[0][0]);
            }
            LineString[] lines = coordinates.Select(c => Factory.CreateLineString(c)).ToArray();
            return lines.Length == 1 ? (Geometry) lines[0] : Factory.CreateMultiLineString(lines);
        }
    }
}

/*
 * Reads polyline records from a .shp file in sequence. The constructor checks the file code, reads
 * the declared file length and the shape type from the main header, then leaves the stream at byte
 * 100 where the first record begins. Each MoveNext reads one record header and the record content,
 * parses the content by shape type and sets Current. Current throws until a MoveNext has returned
 * true. The reader keeps the file open until Close is called.
 */
namespace ET.ShapeFile
{
    using System;
    using System.IO;

    /// <summary>
    /// Holds the shape type from the main header; only the reader creates it.
    /// </summary>
    public class ShapeFileHeader
    {
        internal ShapeFileHeader(ShapeTypes shapeType)
        {
            this.ShapeType = shapeType;
        }

        public ShapeTypes ShapeType { get; private set; }
    }

    /// <summary>
    /// Reads the records of a .shp file one after another, after the ESRI Shapefile Technical
    /// Description: a 100-byte main header, then records of an 8-byte big-endian header (record
    /// number, content length in 16-bit words) and little-endian content that starts with its
    /// shape type. PolyLine and PolyLineZ records come back as a Polyline (Z and M are skipped);
    /// a null shape comes back as a Polyline with no parts and no points.
    /// </summary>
    public class ShapeFileReader
    {
        private const int FileCode = 9994;
        private readonly BinaryReader reader;
        private readonly long fileLength;
        private object current;

        public ShapeFileReader(string shpPath)
        {
            this.reader = new BinaryReader(File.OpenRead(shpPath));
            try
            {
                // A shapefile begins with the big-endian file code 9994. A file shorter than the
                // 100-byte main header is rejected before any read.
                if (this.reader.BaseStream.Length < 100 || ReadBigEndianInt32(this.reader) != FileCode)
                {
                    throw new InvalidDataException("Not a shapefile: " + shpPath);
                }
                // Byte 24 holds the file length in 16-bit words, big-endian. Bytes 28 and 32 hold
                // the little-endian version and shape type.
                this.reader.BaseStream.Seek(24, SeekOrigin.Begin);
                // Words are doubled to bytes and capped at the real stream length, so a header
                // that claims more than the file holds cannot push reads past its end. For
                // example, 50 words gives 100 bytes, which is a file with no records.
                this.fileLength = Math.Min(2L * ReadBigEndianInt32(this.reader), this.reader.BaseStream.Length);
                // Skips the version.
                this.reader.ReadInt32();
                this.MainHeader = new ShapeFileHeader((ShapeTypes) this.reader.ReadInt32());
                // Skips the bounding box and the other header fields; records start at byte 100.
                this.reader.BaseStream.Seek(100, SeekOrigin.Begin);
            }
            catch
            {
                // The caller gets no object to Close when the constructor throws, so the stream is
                // closed here.
                this.reader.Close();
                throw;
            }
        }

        public ShapeFileHeader MainHeader { get; private set; }

        /// <summary>
        /// The shape of the record MoveNext last moved to.
        /// </summary>
        public object Current
        {
            get
            {
                if (this.current == null)
                {
                    throw new InvalidOperationException("MoveNext has not moved to a record.");
                }
                return this.current;
            }
        }

        public bool MoveNext()
        {
            // Cleared first, so Current throws after the last record or after a read that failed.
            this.current = null;
            // Ends the sequence when no full 8-byte record header fits before the declared end.
            if (this.reader.BaseStream.Position + 8 > this.fileLength)
            {
                return false;
            }
            // The record number is read only to move past it.
            ReadBigEndianInt32(this.reader);
            // The length is stored in 16-bit words, so 40 words means 80 bytes.
            int contentLength = 2 * ReadBigEndianInt32(this.reader);
            byte[] content = this.reader.ReadBytes(contentLength);
            // A record needs at least the 4 bytes of its shape type.
            if (content.Length < contentLength || contentLength < 4)
            {
                throw new InvalidDataException("The shapefile ends inside a record.");
            }
            // Parsing from a buffer that holds only this record leaves the file stream at the next
            // record header, even for PolyLineZ, whose Z and M arrays are never read.
            using (BinaryReader record = new BinaryReader(new MemoryStream(content)))
            {
                ShapeTypes type = (ShapeTypes) record.ReadInt32();
                if (type == ShapeTypes.NullShape)
                {
                    // A null shape becomes an empty polyline, so callers still get one object per
                    // record.
                    this.current = new Polyline(0, 0);
                }
                else if (type == ShapeTypes.PolyLine || type == ShapeTypes.PolyLineZ)
                {
                    this.current = ReadPolyline(record);
                }
                else
                {
                    // Any other shape type stops the read.
                    throw new NotSupportedException("Shape type " + (int) type + " is not read.");
                }
            }
            return true;
        }

        public void Close()
        {
            this.reader.Close();
        }

        private static Polyline ReadPolyline(BinaryReader record)
        {
            // The record stores XMin, YMin, XMax, YMax in that order.
            Box box = new Box(record.ReadDouble(), record.ReadDouble(), record.ReadDouble(), record.ReadDouble());
            int numParts = record.ReadInt32();
            int numPoints = record.ReadInt32();
            Polyline polyline = new Polyline(numParts, numPoints);
            polyline.BoundingBox = box;
            for (int i = 0; i < numParts; i++)
            {
                // Each value is the index of the first point of a part in the shared point array.
                polyline.Parts[i] = record.ReadInt32();
            }
            for (int i = 0; i < numPoints; i++)
            {
                polyline[i] = new Point(record.ReadDouble(), record.ReadDouble());
            }
            return polyline;
        }

        private static int ReadBigEndianInt32(BinaryReader reader)
        {
            byte[] b = reader.ReadBytes(4);
            if (b.Length < 4)
            {
                throw new EndOfStreamException();
            }
            // The most significant byte comes first.
            return (b[0] << 24) | (b[1] << 16) | (b[2] << 8) | b[3];
        }
    }
}

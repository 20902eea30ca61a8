namespace ET.ShapeFile
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Text;

    /// <summary>
    /// Reads the rows of a dBASE III .dbf file one after another, after the dBASE III file
    /// format: a 32-byte header (row count at byte 4, header and row lengths at bytes 8 and 10),
    /// 32-byte field descriptors up to a 0x0D byte, then fixed-length rows that each start with
    /// a deletion flag. Deleted rows are returned too, so the rows stay in step with the .shp
    /// records. Numeric (N, F) fields come back as double, or DBNull when blank; other fields come
    /// back as text without the trailing blanks.
    /// </summary>
    public class DBFReader
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        private readonly BinaryReader reader;
        private readonly int rowCount;
        private readonly int rowLength;
        private readonly Dictionary<string, Field> fields = new Dictionary<string, Field>(StringComparer.OrdinalIgnoreCase);
        private int row = -1;
        private byte[] rowBytes;

        public DBFReader(string dbfPath)
        {
            this.reader = new BinaryReader(File.OpenRead(dbfPath));
            try
            {
                byte[] header = this.reader.ReadBytes(32);
                if (header.Length < 32)
                {
                    throw new InvalidDataException("Not a dBASE file: " + dbfPath);
                }
                this.rowCount = BitConverter.ToInt32(header, 4);
                int headerLength = header[8] | (header[9] << 8);
                this.rowLength = header[10] | (header[11] << 8);
                int offset = 1;
                byte[] descriptor;
                while ((descriptor = this.reader.ReadBytes(32)).Length == 32 && descriptor[0] != 0x0D)
                {
                    Field field = new Field {
                        Type = (char) descriptor[11],
                        Offset = offset,
                        Length = descriptor[16]
                    };
                    string name = Latin1.GetString(descriptor, 0, 11);
                    int end = name.IndexOf('\0');
                    this.fields[(end < 0 ? name : name.Substring(0, end)).Trim()] = field;
                    offset += field.Length;
                }
                this.reader.BaseStream.Seek(headerLength, SeekOrigin.Begin);
            }
            catch
            {
                this.reader.Close();
                throw;
            }
        }

        /// <summary>
        /// The value of the named column in the current row; the name is matched without regard
        /// to case.
        /// </summary>
        public object this[string columnName]
        {
            get
            {
                if (this.rowBytes == null)
                {
                    throw new InvalidOperationException("MoveNext has not moved to a row.");
                }
                Field field;
                if (!this.fields.TryGetValue(columnName, out field))
                {
                    throw new ArgumentException("The .dbf file has no column " + columnName + ".");
                }
                string text = Latin1.GetString(this.rowBytes, field.Offset, field.Length).TrimEnd(' ', '\0');
                if (field.Type == 'N' || field.Type == 'F')
                {
                    text = text.Trim();
                    if (text.Length == 0)
                    {
                        return DBNull.Value;
                    }
                    return double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
                }
                return text;
            }
        }

        public bool MoveNext()
        {
            this.rowBytes = null;
            if (this.row + 1 >= this.rowCount)
            {
                return false;
            }
            byte[] bytes = this.reader.ReadBytes(this.rowLength);
            if (bytes.Length < this.rowLength)
            {
                throw new InvalidDataException("The .dbf file ends inside a row.");
            }
            this.row++;
            this.rowBytes = bytes;
            return true;
        }

        public void Close()
        {
            this.reader.Close();
        }

        private class Field
        {
            public char Type;
            public int Offset;
            public int Length;
        }
    }
}

// Stand-in for WSE 2.0's DIME attachments (Microsoft.Web.Services2.Dime): an attachment is a typed stream;
// DimeMessage reads and writes the records of a DIME message (Direct Internet Message Encapsulation:
// 12-byte record headers, options / id / type / data each padded to 4 bytes; chunked records are joined
// on reading).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Text;

namespace Microsoft.Web.Services2.Dime
{
    /// <summary>How the type of a DIME record is given (the record header's TYPE_T field).</summary>
    public enum TypeFormat
    {
        Unchanged = 0,
        MediaType = 1,
        AbsoluteUri = 2,
        Unknown = 3,
        None = 4,
    }

    /// <summary>One attachment: its type, how the type is given, and its content.</summary>
    public class DimeAttachment
    {
        public DimeAttachment(string type, TypeFormat typeFormat, Stream stream)
        {
            Type = type;
            TypeFormat = typeFormat;
            Stream = stream;
            Id = "uuid:" + Guid.NewGuid().ToString("D");
        }

        public string Id { get; set; }

        public string Type { get; set; }

        public TypeFormat TypeFormat { get; set; }

        public Stream Stream { get; set; }
    }

    /// <summary>The attachments of a message (Add, Clear, Count, Item).</summary>
    public class DimeAttachmentCollection : Collection<DimeAttachment>
    {
    }

    /// <summary>A DIME message: its records as type, type format, id and data.</summary>
    internal static class DimeMessage
    {
        private const byte Version = 1;
        private const byte MessageBegin = 0x04;
        private const byte MessageEnd = 0x02;
        private const byte Chunked = 0x01;

        internal sealed class Record
        {
            public string Id = string.Empty;
            public string Type = string.Empty;
            public TypeFormat TypeFormat;
            public byte[] Data = new byte[0];
        }

        public static List<Record> Read(Stream stream)
        {
            var records = new List<Record>();
            Record current = null;
            var data = new MemoryStream();
            var header = new byte[12];
            while (true)
            {
                if (ReadFully(stream, header) == 0)
                {
                    if (current == null)
                    {
                        break;
                    }

                    throw new EndOfStreamException("DIME message ends inside a chunked record.");
                }

                if (header[0] >> 3 != Version)
                {
                    throw new InvalidDataException("Not a DIME record (version " + (header[0] >> 3) + ").");
                }

                var flags = header[0];
                var optionsLength = (header[2] << 8) | header[3];
                var idLength = (header[4] << 8) | header[5];
                var typeLength = (header[6] << 8) | header[7];
                var dataLength = (header[8] << 24) | (header[9] << 16) | (header[10] << 8) | header[11];
                ReadPadded(stream, optionsLength);
                var id = ReadPadded(stream, idLength);
                var type = ReadPadded(stream, typeLength);
                if (current == null)
                {
                    current = new Record
                    {
                        Id = Encoding.UTF8.GetString(id),
                        Type = Encoding.UTF8.GetString(type),
                        TypeFormat = (TypeFormat)(header[1] >> 4),
                    };
                }

                var chunk = ReadPadded(stream, dataLength);
                data.Write(chunk, 0, chunk.Length);
                if ((flags & Chunked) == 0)
                {
                    current.Data = data.ToArray();
                    records.Add(current);
                    current = null;
                    data = new MemoryStream();
                    if ((flags & MessageEnd) != 0)
                    {
                        break;
                    }
                }
            }

            return records;
        }

        /// <summary>
        /// Each record goes out as one unchunked record with no options, whereas WSE's DIME writer
        /// can split a record's data into chunks of a set size.
        /// </summary>
        public static void Write(Stream stream, IList<Record> records)
        {
            for (var i = 0; i < records.Count; i++)
            {
                var record = records[i];
                var id = Encoding.UTF8.GetBytes(record.Id ?? string.Empty);
                var type = Encoding.UTF8.GetBytes(record.Type ?? string.Empty);
                var header = new byte[12];
                header[0] = (byte)((Version << 3) | (i == 0 ? MessageBegin : 0) | (i == records.Count - 1 ? MessageEnd : 0));
                header[1] = (byte)((int)record.TypeFormat << 4);
                header[4] = (byte)(id.Length >> 8);
                header[5] = (byte)id.Length;
                header[6] = (byte)(type.Length >> 8);
                header[7] = (byte)type.Length;
                header[8] = (byte)(record.Data.Length >> 24);
                header[9] = (byte)(record.Data.Length >> 16);
                header[10] = (byte)(record.Data.Length >> 8);
                header[11] = (byte)record.Data.Length;
                stream.Write(header, 0, header.Length);
                WritePadded(stream, id);
                WritePadded(stream, type);
                WritePadded(stream, record.Data);
            }
        }

        private static int ReadFully(Stream stream, byte[] buffer)
        {
            var read = 0;
            while (read < buffer.Length)
            {
                var n = stream.Read(buffer, read, buffer.Length - read);
                if (n == 0)
                {
                    if (read == 0)
                    {
                        return 0;
                    }

                    throw new EndOfStreamException("DIME record cut short.");
                }

                read += n;
            }

            return read;
        }

        private static byte[] ReadPadded(Stream stream, int length)
        {
            var value = new byte[length];
            if (length > 0)
            {
                ReadFully(stream, value);
            }

            var padding = (4 - length % 4) % 4;
            if (padding > 0)
            {
                ReadFully(stream, new byte[padding]);
            }

            return value;
        }

        private static void WritePadded(Stream stream, byte[] value)
        {
            stream.Write(value, 0, value.Length);
            stream.Write(new byte[3], 0, (4 - value.Length % 4) % 4);
        }
    }
}

// Stand-in for SQL Server: encodes TDS tokens (MS-TDS 2.2.7) into a response message and sends it
// in packets of the negotiated size.
using System;
using System.Data;
using System.IO;
using System.Text;
using SqlServerStandIn;

namespace SqlServerTds
{
    class TdsWriter
    {
        // Latin1_General_CI_AS: LCID 0x0409, flags 0xD0, sort id 0x34.
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        readonly TdsSession m_session;
        readonly TdsConnection m_conn;
        readonly MemoryStream m_buf = new MemoryStream();

        public TdsWriter(TdsSession session, TdsConnection conn)
        {
            m_session = session;
            m_conn = conn;
        }

        void B(int b) { m_buf.WriteByte((byte)b); }
        void U16(int v) { B(v); B(v >> 8); }
        void U32(long v) { U16((int)(v & 0xFFFF)); U16((int)((v >> 16) & 0xFFFF)); }
        void U64(long v) { U32(v & 0xFFFFFFFF); U32((long)((ulong)v >> 32)); }
        void Bytes(byte[] b) { m_buf.Write(b, 0, b.Length); }
        void BVarChar(string s) { B(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        void UsVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        public void Raw(byte[] data) { Bytes(data); }

        /// <summary>A token whose body is written by fill, preceded by its 2-byte length.</summary>
        void Token(byte token, Action fill)
        {
            B(token);
            long at = m_buf.Position;
            U16(0);
            fill();
            long end = m_buf.Position;
            m_buf.Position = at;
            U16((int)(end - at - 2));
            m_buf.Position = end;
        }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            Token(0xE3, () => { B(type); BVarChar(newValue); BVarChar(oldValue); });
        }

        public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
        {
            Token(0xE3, () => { B(type); B(newValue.Length); Bytes(newValue); B(oldValue.Length); Bytes(oldValue); });
        }

        /// <summary>SSPI token (0xED) carrying the server's security token.</summary>
        public void Sspi(byte[] token)
        {
            B(0xED); U16(token.Length); Bytes(token);
        }

        public void LoginAck(uint tdsVersion, string progName, Version v)
        {
            Token(0xAD, () =>
            {
                B(1);
                B((int)(tdsVersion >> 24)); B((int)(tdsVersion >> 16)); B((int)(tdsVersion >> 8)); B((int)tdsVersion);
                BVarChar(progName);
                B(v.Major); B(v.Minor); B(v.Build >> 8); B(v.Build);
            });
        }

        void Message(byte token, int number, byte state, byte cls, string text, string server, int line)
        {
            Token(token, () =>
            {
                U32(number); B(state); B(cls);
                UsVarChar(text ?? "");
                BVarChar(server ?? "");
                BVarChar("");
                U32(line);
            });
        }

        public void Error(SqlStoreError e, string server)
        {
            Message(0xAA, e.Number, e.State, e.Class, e.Message, server, 1);
        }

        public void Info(int number, byte cls, string text, string server)
        {
            Message(0xAB, number, 1, cls, text, server, 1);
        }

        /// <summary>DONE: status 0x01 more, 0x02 error, 0x10 count valid, 0x20 attention.</summary>
        public void Done(ushort status, ushort curCmd, long rowCount)
        {
            B(0xFD); U16(status); U16(curCmd); U64(rowCount);
        }

        enum Kind { NVarChar, Int, SmallInt, TinyInt, Bit }

        static Kind KindOf(Type t)
        {
            if (t == typeof(int)) return Kind.Int;
            if (t == typeof(short)) return Kind.SmallInt;
            if (t == typeof(byte)) return Kind.TinyInt;
            if (t == typeof(bool)) return Kind.Bit;
            // Any other .NET type, such as DateTime or decimal, is sent as nvarchar text here,
            // while SQL Server sends such columns in their own TDS types.
            return Kind.NVarChar;
        }

        /// <summary>COLMETADATA and ROW tokens: .NET column types map to SQL Server's (string nvarchar,
        /// int, short smallint, byte tinyint, bool bit), every column nullable.</summary>
        public void ResultSet(DataTable t)
        {
            int n = t.Columns.Count;
            var kinds = new Kind[n];
            B(0x81);
            U16(n);
            for (int c = 0; c < n; c++)
            {
                DataColumn dc = t.Columns[c];
                kinds[c] = KindOf(dc.DataType);
                U32(0);         // user type
                // Every column is flagged nullable whatever DataColumn.AllowDBNull says, while SQL
                // Server clears this flag for NOT NULL columns.
                U16(0x0001);    // nullable
                switch (kinds[c])
                {
                    case Kind.NVarChar: B(0xE7); U16(8000); Bytes(Collation); break;
                    case Kind.Int: B(0x26); B(4); break;
                    case Kind.SmallInt: B(0x26); B(2); break;
                    case Kind.TinyInt: B(0x26); B(1); break;
                    case Kind.Bit: B(0x68); B(1); break;
                }
                BVarChar(t.ExtendedProperties.ContainsKey("NoName" + c) ? "" : dc.ColumnName);
            }
            foreach (DataRow row in t.Rows)
            {
                B(0xD1);
                for (int c = 0; c < n; c++) Value(kinds[c], row[c]);
            }
        }

        void Value(Kind kind, object v)
        {
            bool isNull = v == null || v is DBNull;
            switch (kind)
            {
                case Kind.NVarChar:
                    if (isNull) { U16(0xFFFF); break; }
                    string s = Convert.ToString(v);
                    if (s.Length > 4000) s = s.Substring(0, 4000);
                    U16(s.Length * 2); Bytes(Encoding.Unicode.GetBytes(s));
                    break;
                case Kind.Int: if (isNull) B(0); else { B(4); U32(Convert.ToInt32(v)); } break;
                case Kind.SmallInt: if (isNull) B(0); else { B(2); U16(Convert.ToInt16(v)); } break;
                case Kind.TinyInt: if (isNull) B(0); else { B(1); B(Convert.ToByte(v)); } break;
                case Kind.Bit: if (isNull) B(0); else { B(1); B(Convert.ToBoolean(v) ? 1 : 0); } break;
            }
        }

        /// <summary>Sends the message as packets of the given type, the last one marked EOM.</summary>
        public void Flush(byte type)
        {
            byte[] data = m_buf.ToArray();
            m_buf.SetLength(0);
            int max = m_conn.PacketSize - 8, pos = 0, id = 1;
            do
            {
                int n = Math.Min(max, data.Length - pos);
                byte[] p = new byte[n + 8];
                p[0] = type;
                p[1] = (byte)(pos + n >= data.Length ? 1 : 0);
                p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
                int spid = m_conn.Login != null ? m_conn.Login.Spid : 0;
                p[4] = (byte)(spid >> 8); p[5] = (byte)spid;
                p[6] = (byte)id++;
                Buffer.BlockCopy(data, pos, p, 8, n);
                m_conn.WritePacket(m_session.Smux, p, p.Length);
                pos += n;
            } while (pos < data.Length);
        }
    }
}

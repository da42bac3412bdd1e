// Stand-in for SQL Server: the TDS front. A listener on a loopback port that speaks the Tabular
// Data Stream protocol (MS-TDS) to System.Data.SqlClient: PRELOGIN (no encryption), LOGIN7 (SQL
// login; integrated security through NTLM, Ntlm.cs), MARS session multiplexing (MC-SMP), SQL
// batches answered with result sets, DONE, ERROR and INFO tokens, and attention. One listener
// serves one instance of the store (SQLSERVER_STANDIN_ROOT); what a batch does is up to the store's
// T-SQL interpreter (SqlStore.Interpreter).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SqlServerStandIn;

namespace SqlServerTds
{
    /// <summary>
    /// TdsListener accepts loopback connections on one thread and hands each to a TdsConnection
    /// running on its own thread. The connection splits the byte stream into plain TDS packets or,
    /// once PRELOGIN asked for MARS, SMUX frames, and feeds them to a TdsSession. The session
    /// rebuilds whole messages and answers PRELOGIN, LOGIN7, SSPI and SQL batches through
    /// TdsWriter.
    /// </summary>
    public class TdsListener : IDisposable
    {
        readonly string m_instanceName;
        TcpListener m_listener;
        Thread m_thread;
        volatile bool m_stopping;

        /// <summary>A listener for a store instance named as clients name it ("." or "(local)" for the
        /// default instance, "MACHINE\\NAME" or ".\\NAME" for a named one).
        /// The instance is looked up in the store (SQLSERVER_STANDIN_ROOT) at each connection.</summary>
        public TdsListener(string instanceName)
        {
            m_instanceName = instanceName;
            if (SqlStore.Interpreter == null) SqlStore.Interpreter = new TSqlInterpreter();
            TSqlHooks.ReleaseIdleSessions = TdsConnection.ReleaseIdle;
        }

        /// <summary>The port listened on (useful after Start(0)).</summary>
        public int Port { get; private set; }

        /// <summary>Starts listening on 127.0.0.1:port (0 = any free port) and returns the port.</summary>
        public int Start(int port)
        {
            // Binds to loopback only, unlike SQL Server, which listens on the addresses its TCP/IP
            // configuration names.
            m_listener = new TcpListener(IPAddress.Loopback, port);
            m_listener.Start();
            Port = ((IPEndPoint)m_listener.LocalEndpoint).Port;
            m_thread = new Thread(AcceptLoop) { IsBackground = true, Name = "TDS listener" };
            m_thread.Start();
            return Port;
        }

        void AcceptLoop()
        {
            while (!m_stopping)
            {
                TcpClient client;
                try { client = m_listener.AcceptTcpClient(); }
                catch (Exception) { if (m_stopping) return; continue; }
                SqlInstance instance;
                try { instance = SqlStore.OpenInstance(m_instanceName); }
                catch (Exception ex)
                {
                    Console.Error.WriteLine("TDS listener: " + ex.Message);
                    client.Close();
                    continue;
                }
                var conn = new TdsConnection(client, instance);
                new Thread(conn.Run) { IsBackground = true, Name = "TDS connection" }.Start();
            }
        }

        public void Dispose()
        {
            m_stopping = true;
            try { m_listener?.Stop(); } catch (Exception) { }
        }
    }

    /// <summary>One TCP connection; with MARS, several TDS sessions over it.</summary>
    class TdsConnection
    {
        const byte SMID = 0x53, SYN = 1, ACK = 2, FIN = 4, DATA = 8;

        readonly TcpClient m_client;
        readonly Stream m_stream;
        static readonly List<TdsConnection> s_open = new List<TdsConnection>();
        readonly SqlInstance m_instance;
        readonly object m_writeLock = new object();
        public int PacketSize = 4096;
        public SqlSession Login;         // set once LOGIN7 succeeded; MARS sessions share it
        volatile int m_busy;             // batches running on this connection
        bool m_mars;
        readonly Dictionary<ushort, TdsSession> m_sessions = new Dictionary<ushort, TdsSession>();

        public TdsConnection(TcpClient client, SqlInstance instance)
        {
            m_client = client;
            m_client.NoDelay = true;
            m_stream = client.GetStream();
            m_instance = instance;
            lock (s_open) s_open.Add(this);
        }

        public SqlInstance Instance { get { return m_instance; } }

        public void BeginBatch() { Interlocked.Increment(ref m_busy); }
        public void EndBatch() { Interlocked.Decrement(ref m_busy); }

        /// <summary>Ends the sessions of idle connections in the database (TSqlHooks.ReleaseIdleSessions),
        /// as a client's pool ends connections it keeps unused; a later reuse logs in again.</summary>
        public static void ReleaseIdle(SqlInstance instance, string database)
        {
            var inDb = new HashSet<int>(instance.Snapshot().Sessions.Where(s => string.Equals(s.Database, database, StringComparison.OrdinalIgnoreCase)).Select(s => s.Spid));
            foreach (TdsConnection c in Open(instance))
            {
                if (c.Login != null && c.m_busy == 0 && inDb.Contains(c.Login.Spid))
                {
                    try { instance.Logout(c.Login); } catch (Exception) { }
                }
            }
        }

        /// <summary>The first request after a client's pool hands the connection out again carries
        /// RESETCONNECTION: the session goes back to its login database, and a session that was
        /// ended meanwhile (KILL, ROLLBACK IMMEDIATE) is opened anew, as the pool would reconnect.
        /// Without it, a killed session's request fails and the connection closes.</summary>
        public void Reset()
        {
            if (Login == null) return;
            if (!m_instance.IsAlive(Login))
            {
                SqlSession fresh = OpenSession(LoginUser, LoginPassword);
                Login.Spid = fresh.Spid;
                Login.Database = fresh.Database;
            }
            if (!string.IsNullOrEmpty(LoginDatabase)) m_instance.UseDatabase(Login, LoginDatabase);
            else if (Login.Database != "master") m_instance.UseDatabase(Login, "master");
        }

        public string LoginUser, LoginPassword, LoginDatabase;

        public SqlSession OpenSession(string user, string password)
        {
            return password == null ? m_instance.LoginWindows(user) : m_instance.Login(user, password);
        }

        static List<TdsConnection> Open(SqlInstance instance)
        {
            lock (s_open) return s_open.Where(c => c.m_instance.Name == instance.Name).ToList();
        }

        public void Run()
        {
            var plain = new TdsSession(this, null);
            try
            {
                while (true)
                {
                    int first = m_stream.ReadByte();
                    if (first < 0) break;
                    if (first == SMID && m_mars)
                    {
                        byte[] h = new byte[16];
                        h[0] = (byte)first;
                        ReadFully(h, 1, 15);
                        byte flags = h[1];
                        ushort sid = BitConverter.ToUInt16(h, 2);
                        int length = BitConverter.ToInt32(h, 4);
                        uint seq = BitConverter.ToUInt32(h, 8);
                        byte[] payload = new byte[length - 16];
                        ReadFully(payload, 0, payload.Length);
                        TdsSession s;
                        if ((flags & SYN) != 0)
                        {
                            lock (m_sessions) m_sessions[sid] = new TdsSession(this, new SmuxState { Sid = sid });
                            continue;
                        }
                        lock (m_sessions) m_sessions.TryGetValue(sid, out s);
                        if (s == null) continue;
                        if ((flags & FIN) != 0)
                        {
                            lock (m_sessions) m_sessions.Remove(sid);
                            SendSmux(s.Smux, FIN, null);
                            continue;
                        }
                        if ((flags & DATA) != 0)
                        {
                            s.Smux.Received = seq;
                            // Grant the client room for four more packets on this session.
                            SendSmux(s.Smux, ACK, null);
                            s.Feed(payload, 0, payload.Length);
                        }
                    }
                    else
                    {
                        byte[] h = new byte[8];
                        h[0] = (byte)first;
                        ReadFully(h, 1, 7);
                        int length = (h[2] << 8) | h[3];
                        byte[] all = new byte[length];
                        Buffer.BlockCopy(h, 0, all, 0, 8);
                        ReadFully(all, 8, length - 8);
                        plain.Feed(all, 0, all.Length);
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (ThreadAbortException) { }
            catch (Exception ex) { Console.Error.WriteLine("TDS connection: " + ex); }
            finally
            {
                lock (s_open) s_open.Remove(this);
                if (Login != null) try { m_instance.Logout(Login); } catch (Exception) { }
                try { m_client.Close(); } catch (Exception) { }
            }
        }

        public void EnableMars() { m_mars = true; }

        public void Close()
        {
            try { m_client.Close(); } catch (Exception) { }
        }

        void ReadFully(byte[] buf, int off, int count)
        {
            while (count > 0)
            {
                int n = m_stream.Read(buf, off, count);
                if (n <= 0) throw new IOException("connection closed");
                off += n; count -= n;
            }
        }

        /// <summary>Writes one TDS packet, wrapped in an SMUX DATA header on a MARS session.</summary>
        public void WritePacket(SmuxState smux, byte[] packet, int length)
        {
            lock (m_writeLock)
            {
                if (smux == null)
                    m_stream.Write(packet, 0, length);
                else
                {
                    smux.Sent++;
                    m_stream.Write(SmuxHeader(smux, DATA, 16 + length), 0, 16);
                    m_stream.Write(packet, 0, length);
                }
                m_stream.Flush();
            }
        }

        void SendSmux(SmuxState smux, byte flags, byte[] data)
        {
            lock (m_writeLock)
            {
                m_stream.Write(SmuxHeader(smux, flags, 16), 0, 16);
                m_stream.Flush();
            }
        }

        static byte[] SmuxHeader(SmuxState smux, byte flags, int length)
        {
            byte[] h = new byte[16];
            h[0] = SMID; h[1] = flags;
            BitConverter.GetBytes(smux.Sid).CopyTo(h, 2);
            BitConverter.GetBytes(length).CopyTo(h, 4);
            BitConverter.GetBytes(smux.Sent).CopyTo(h, 8);
            BitConverter.GetBytes(smux.Received + 4).CopyTo(h, 12);
            return h;
        }
    }

    class SmuxState
    {
        public ushort Sid;
        public uint Sent, Received;
    }

    /// <summary>One TDS message stream (the connection itself, or one MARS session).</summary>
    class TdsSession
    {
        public readonly SmuxState Smux;
        readonly TdsConnection m_conn;
        readonly MemoryStream m_message = new MemoryStream();
        bool m_reset;
        byte m_type;

        public TdsSession(TdsConnection conn, SmuxState smux)
        {
            m_conn = conn;
            Smux = smux;
        }

        /// <summary>Takes one or more TDS packets; handles each message when its last packet came.</summary>
        public void Feed(byte[] buf, int off, int count)
        {
            int end = off + count;
            while (off + 8 <= end)
            {
                byte type = buf[off], status = buf[off + 1];
                if (m_message.Length == 0) m_reset = (status & 0x18) != 0;
                int length = (buf[off + 2] << 8) | buf[off + 3];
                if (type == 0x06)
                {   // attention: the batch has already finished here; acknowledge it
                    m_message.SetLength(0);
                    var w = new TdsWriter(this, m_conn);
                    w.Done(0x20, 0, 0);
                    w.Flush(0x04);
                    off += length;
                    continue;
                }
                m_type = type;
                m_message.Write(buf, off + 8, length - 8);
                off += length;
                if ((status & 0x01) != 0)
                {
                    byte[] msg = m_message.ToArray();
                    m_message.SetLength(0);
                    Handle(m_type, msg);
                }
            }
        }

        void Handle(byte type, byte[] msg)
        {
            switch (type)
            {
                case 0x12: PreLogin(msg); break;
                case 0x10: Login7(msg); break;
                case 0x11: Sspi(msg); break;
                case 0x01: Batch(msg); break;
                default:
                    var w = new TdsWriter(this, m_conn);
                    // RPC requests (type 3, which clients send for parameterized commands and
                    // stored procedure calls), bulk load and transaction manager requests all get
                    // this error here, where SQL Server would run them.
                    w.Error(new SqlStoreError { Number = 40000 + type, Class = 16, State = 1, Message = "The stand-in does not handle TDS packet type " + type + "." }, m_conn.Instance.ServerName);
                    w.Done(0x02, 0, 0);
                    w.Flush(0x04);
                    break;
            }
        }

        void PreLogin(byte[] msg)
        {
            bool mars = false;
            for (int i = 0; i < msg.Length && msg[i] != 0xFF; i += 5)
            {
                int offset = (msg[i + 1] << 8) | msg[i + 2], len = (msg[i + 3] << 8) | msg[i + 4];
                if (msg[i] == 4 && len > 0) mars = msg[offset] == 1;
            }
            // Encryption is never offered, so a client that requires it (Encrypt=true) fails at
            // PRELOGIN, whereas SQL Server would negotiate TLS.
            Version v = new Version(m_conn.Instance.Version);
            // VERSION, ENCRYPTION (2 = ENCRYPT_NOT_SUP), INSTOPT (0 = instance matches), THREADID, MARS
            byte[][] values =
            {
                new byte[] { (byte)v.Major, (byte)v.Minor, (byte)(v.Build >> 8), (byte)v.Build, 0, 0 },
                new byte[] { 2 },
                new byte[] { 0 },
                new byte[0],
                new byte[] { (byte)(mars ? 1 : 0) },
            };
            var data = new MemoryStream();
            int pos = values.Length * 5 + 1;
            for (int i = 0; i < values.Length; i++)
            {
                data.WriteByte((byte)i);
                data.WriteByte((byte)(pos >> 8)); data.WriteByte((byte)pos);
                data.WriteByte(0); data.WriteByte((byte)values[i].Length);
                pos += values[i].Length;
            }
            data.WriteByte(0xFF);
            foreach (byte[] b in values) data.Write(b, 0, b.Length);
            var w = new TdsWriter(this, m_conn);
            w.Raw(data.ToArray());
            w.Flush(0x04);
            if (mars) m_conn.EnableMars();
        }

        static string Field(byte[] msg, int at)
        {
            int ib = BitConverter.ToUInt16(msg, at), cch = BitConverter.ToUInt16(msg, at + 2);
            return Encoding.Unicode.GetString(msg, ib, cch * 2);
        }

        // A LOGIN7 with integrated security waits here for the client's SSPI answer.
        uint m_tdsVersion;
        int m_packetSize;
        string m_database;
        byte[] m_challenge;

        void Login7(byte[] msg)
        {
            m_tdsVersion = BitConverter.ToUInt32(msg, 4);
            m_packetSize = BitConverter.ToInt32(msg, 8);
            bool integrated = (msg[25] & 0x80) != 0;
            string user = Field(msg, 40);
            m_database = Field(msg, 68);
            if (integrated)
            {
                int ib = BitConverter.ToUInt16(msg, 78), cb = BitConverter.ToUInt16(msg, 80);
                if (cb == 0xFFFF) cb = BitConverter.ToInt32(msg, 90);
                byte[] token = new byte[cb];
                Buffer.BlockCopy(msg, ib, token, 0, cb);
                // Only NTLM inside the token is understood; a Kerberos token in SPNEGO ends in
                // error 18452 here, where SQL Server would accept it.
                byte[] negotiate = Ntlm.Find(token, 1);
                if (negotiate == null)
                {
                    FailLogin(new SqlStoreException(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.", 1, 14));
                    return;
                }
                m_challenge = new byte[8];
                new Random().NextBytes(m_challenge);
                var sspi = new TdsWriter(this, m_conn);
                sspi.Sspi(Ntlm.Challenge(negotiate, m_challenge, token[0] == 0x60));
                sspi.Flush(0x04);
                return;
            }
            // The password is sent with each byte's nibbles swapped and XORed with 0xA5.
            int ibPwd = BitConverter.ToUInt16(msg, 44), cchPwd = BitConverter.ToUInt16(msg, 46);
            byte[] pwd = new byte[cchPwd * 2];
            for (int i = 0; i < pwd.Length; i++)
            {
                int b = msg[ibPwd + i] ^ 0xA5;
                pwd[i] = (byte)(((b & 0x0F) << 4) | (b >> 4));
            }
            string password = Encoding.Unicode.GetString(pwd);
            CompleteLogin(user, password);
        }

        /// <summary>The client's SSPI message: NTLM AUTHENTICATE, checked, then the Windows login.</summary>
        void Sspi(byte[] msg)
        {
            byte[] authenticate = m_challenge == null ? null : Ntlm.Find(msg, 3);
            if (authenticate == null)
            {
                FailLogin(new SqlStoreException(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.", 1, 14));
                return;
            }
            string who;
            try { who = Ntlm.Verify(authenticate, m_challenge); }
            catch (SqlStoreException ex) { FailLogin(ex); return; }
            CompleteLogin(who, null);
        }

        void FailLogin(SqlStoreException ex)
        {
            var w = new TdsWriter(this, m_conn);
            foreach (SqlStoreError e in ex.Errors) w.Error(e, m_conn.Instance.ServerName);
            w.Done(0x02, 0, 0);
            w.Flush(0x04);
            m_conn.Close();
        }

        /// <summary>Opens the store session (a SQL login, or a Windows login when password is null).</summary>
        void CompleteLogin(string user, string password)
        {
            string database = m_database;
            SqlSession session = null;
            try
            {
                session = m_conn.OpenSession(user, password);
                if (!string.IsNullOrEmpty(database))
                {
                    try { m_conn.Instance.UseDatabase(session, database); }
                    catch (SqlStoreException)
                    {
                        m_conn.Instance.Logout(session);
                        throw new SqlStoreException(4060, "Cannot open database \"" + database + "\" requested by the login. The login failed.", 1, 11)
                            .Then(18456, "Login failed for user '" + user + "'.", 1, 14);
                    }
                }
            }
            catch (SqlStoreException ex)
            {
                FailLogin(ex);
                return;
            }
            var w = new TdsWriter(this, m_conn);
            m_conn.Login = session;
            m_conn.LoginUser = user;
            m_conn.LoginPassword = password;
            m_conn.LoginDatabase = database;
            if (m_packetSize >= 512 && m_packetSize <= 32767) m_conn.PacketSize = m_packetSize;
            Version v = new Version(m_conn.Instance.Version);
            // TDS 7.2 for SQL Server 2005, 7.3 for 2008 and 2008 R2, 7.4 from 2012 on.
            uint ackVersion = v.Major <= 9 ? 0x72090002u : v.Major == 10 ? 0x730B0003u : 0x74000004u;
            if (m_tdsVersion < ackVersion) ackVersion = m_tdsVersion;
            // The login always reports us_english and a fixed collation, where SQL Server reports
            // the login's default language and the database's collation.
            w.EnvChange(1, session.Database, "master");
            w.Info(5701, 10, "Changed database context to '" + session.Database + "'.", m_conn.Instance.ServerName);
            w.EnvChangeBytes(7, TdsWriter.Collation, new byte[0]);
            w.EnvChange(2, "us_english", "");
            w.Info(5703, 10, "Changed language setting to us_english.", m_conn.Instance.ServerName);
            w.LoginAck(ackVersion, "Microsoft SQL Server", v);
            w.EnvChange(4, m_conn.PacketSize.ToString(), "4096");
            w.Done(0, 0, 0);
            w.Flush(0x04);
        }

        void Batch(byte[] msg)
        {
            int skip = 0;
            // TDS 7.2 and later put ALL_HEADERS first; its first DWORD is its total length.
            if (msg.Length >= 4)
            {
                int total = BitConverter.ToInt32(msg, 0);
                if (total >= 4 && total <= msg.Length && total < 1000) skip = total;
            }
            string sql = Encoding.Unicode.GetString(msg, skip, msg.Length - skip);
            var w = new TdsWriter(this, m_conn);
            SqlSession session = m_conn.Login;
            m_conn.BeginBatch();
            try
            {
                if (session == null) throw new SqlStoreException(18456, "Login failed: no login on this connection.", 1, 14);
                lock (session)
                {
                    // Reset restores only the database and reopens a killed session, whereas SQL
                    // Server's connection reset also drops temporary tables, closes cursors and
                    // restores SET options.
                    if (m_reset) m_conn.Reset();
                    if (!m_conn.Instance.IsAlive(session)) throw new SqlStoreException(233, "The connection was killed.", 0, 20);
                    string before = session.Database;
                    DataSet result;
                    try { result = SqlStore.Interpreter.Execute(session, sql); }
                    finally
                    {
                        if (!string.Equals(before, session.Database, StringComparison.Ordinal))
                        {
                            w.EnvChange(1, session.Database, before);
                            w.Info(5701, 10, "Changed database context to '" + session.Database + "'.", m_conn.Instance.ServerName);
                        }
                    }
                    foreach (DataTable t in result.Tables)
                    {
                        w.ResultSet(t);
                        // Only tables the interpreter returns get a DONE with a count, and it
                        // always names SELECT (0xC1) as the command, whereas SQL Server sends a
                        // count for each statement that affects rows (without SET NOCOUNT ON),
                        // together with that statement's own command.
                        w.Done(0x11, 0xC1, t.Rows.Count);
                    }
                }
                w.Done(0, 0, 0);
            }
            catch (SqlStoreException ex)
            {
                foreach (SqlStoreError e in ex.Errors) w.Error(e, m_conn.Instance.ServerName);
                w.Done(0x02, 0, 0);
            }
            catch (Exception ex)
            {
                w.Error(new SqlStoreError { Number = 50000, Class = 16, State = 1, Message = ex.Message }, m_conn.Instance.ServerName);
                w.Done(0x02, 0, 0);
            }
            finally { m_conn.EndBatch(); }
            w.Flush(0x04);
            if (session != null && !m_conn.Instance.IsAlive(session)) m_conn.Close();
        }
    }
}

// Stand-in for SQL Server: the server's side of integrated security (SSPI) for the TDS front.
// Mono's SqlClient gets its tokens from GSSAPI's SPNEGO; with Debian's gss-ntlmssp that is NTLM
// (MS-NLMP), with the accounts of the file named by NTLM_USER_FILE (lines DOMAIN:USER:PASSWORD).
// The stand-in answers NEGOTIATE with a CHALLENGE inside an SPNEGO NegTokenResp and checks the
// NTLMv2 response of AUTHENTICATE against the same file, as a domain controller would.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using SqlServerStandIn;

namespace SqlServerTds
{
    /// <summary>
    /// Server side of NTLM over SPNEGO for the TDS front: Challenge builds the CHALLENGE that
    /// answers a client's NEGOTIATE, Verify later checks the AUTHENTICATE against the same server
    /// challenge, and Find pulls either message out of a token.
    /// </summary>
    static class Ntlm
    {
        static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");
        static readonly byte[] NtlmOid = { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A };

        /// <summary>The NTLM message of the given type inside a (SPNEGO) token, or null.</summary>
        public static byte[] Find(byte[] token, int type)
        {
            for (int i = 0; i + 12 <= token.Length; i++)
            {
                if (token[i] == 'N' && token.Skip(i).Take(8).SequenceEqual(Signature) && BitConverter.ToInt32(token, i + 8) == type)
                {
                    return token.Skip(i).ToArray();
                }
            }
            return null;
        }

        static SqlStoreException Refused(string user)
        {
            return new SqlStoreException(18456, "Login failed for user '" + user + "'.", 1, 14);
        }

        /// <summary>CHALLENGE for a NEGOTIATE, wrapped in SPNEGO when the client used SPNEGO.</summary>
        public static byte[] Challenge(byte[] negotiate, byte[] serverChallenge, bool spnego)
        {
            uint flags = BitConverter.ToUInt32(negotiate, 12);
            // UNICODE, REQUEST_TARGET, NTLM, ALWAYS_SIGN, TARGET_TYPE_SERVER, EXTENDED_SESSIONSECURITY,
            // TARGET_INFO, plus what the client asked of SIGN, SEAL, 128, 56 and KEY_EXCH
            uint answer = 0x1u | 0x4u | 0x200u | 0x8000u | 0x20000u | 0x80000u | 0x800000u | (flags & (0x10u | 0x20u | 0x20000000u | 0x40000000u | 0x80000000u));
            byte[] target = Encoding.Unicode.GetBytes(SqlStore.MachineName);
            var info = new MemoryStream();
            Action<int, byte[]> av = (id, v) => { info.Write(BitConverter.GetBytes((ushort)id), 0, 2); info.Write(BitConverter.GetBytes((ushort)v.Length), 0, 2); info.Write(v, 0, v.Length); };
            // The target info carries only NetBIOS names and a timestamp, with the machine name
            // also used as the domain name, whereas a Windows server also sends its DNS names
            // (MsvAvDnsComputerName, MsvAvDnsDomainName).
            av(2, target);                                                  // MsvAvNbDomainName
            av(1, target);                                                  // MsvAvNbComputerName
            av(7, BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc()));  // MsvAvTimestamp
            av(0, new byte[0]);                                             // MsvAvEOL
            byte[] infoBytes = info.ToArray();
            var m = new MemoryStream();
            m.Write(Signature, 0, 8);
            m.Write(BitConverter.GetBytes(2), 0, 4);
            int payload = 48;
            WriteFields(m, target.Length, payload);
            m.Write(BitConverter.GetBytes(answer), 0, 4);
            m.Write(serverChallenge, 0, 8);
            m.Write(new byte[8], 0, 8);
            WriteFields(m, infoBytes.Length, payload + target.Length);
            m.Write(target, 0, target.Length);
            m.Write(infoBytes, 0, infoBytes.Length);
            byte[] msg = m.ToArray();
            if (!spnego) return msg;
            // NegTokenResp { negState accept-incomplete, supportedMech NTLM, responseToken }
            byte[] seq = Concat(Der(0xA0, new byte[] { 0x0A, 0x01, 0x01 }), Der(0xA1, NtlmOid), Der(0xA2, Der(0x04, msg)));
            return Der(0xA1, Der(0x30, seq));
        }

        static void WriteFields(MemoryStream m, int length, int offset)
        {
            m.Write(BitConverter.GetBytes((ushort)length), 0, 2);
            m.Write(BitConverter.GetBytes((ushort)length), 0, 2);
            m.Write(BitConverter.GetBytes(offset), 0, 4);
        }

        static byte[] Concat(params byte[][] parts)
        {
            return parts.SelectMany(p => p).ToArray();
        }

        static byte[] Der(byte tag, byte[] content)
        {
            int n = content.Length;
            byte[] len = n < 0x80 ? new[] { (byte)n } : n < 0x100 ? new byte[] { 0x81, (byte)n } : new byte[] { 0x82, (byte)(n >> 8), (byte)n };
            return Concat(new[] { tag }, len, content);
        }

        static byte[] Field(byte[] msg, int at)
        {
            int len = BitConverter.ToUInt16(msg, at), off = BitConverter.ToInt32(msg, at + 4);
            return msg.Skip(off).Take(len).ToArray();
        }

        /// <summary>Checks AUTHENTICATE's NTLMv2 response; returns "DOMAIN\user".</summary>
        public static string Verify(byte[] authenticate, byte[] serverChallenge)
        {
            string domain = Encoding.Unicode.GetString(Field(authenticate, 28));
            string user = Encoding.Unicode.GetString(Field(authenticate, 36));
            string who = domain.Length > 0 ? domain + "\\" + user : user;
            byte[] nt = Field(authenticate, 20);
            string file = Environment.GetEnvironmentVariable("NTLM_USER_FILE");
            // Responses of 24 bytes or fewer (NTLMv1) are always refused here, unlike Windows,
            // where accepting them depends on the LAN Manager authentication level policy.
            if (nt.Length <= 24 || string.IsNullOrEmpty(file) || !File.Exists(file)) throw Refused(who);
            foreach (string line in File.ReadAllLines(file))
            {
                string[] f = line.Split(new[] { ':' }, 3);
                if (f.Length < 3 || !f[1].Equals(user, StringComparison.OrdinalIgnoreCase)) continue;
                if (f[0].Length > 0 && !f[0].Equals(domain, StringComparison.OrdinalIgnoreCase)) continue;
                byte[] ntowf = new HMACMD5(Md4(Encoding.Unicode.GetBytes(f[2]))).ComputeHash(Encoding.Unicode.GetBytes(user.ToUpperInvariant() + domain));
                byte[] blob = nt.Skip(16).ToArray();
                byte[] proof = new HMACMD5(ntowf).ComputeHash(Concat(serverChallenge, blob));
                // Only the NTProofStr is compared; the blob's timestamp and any MIC go unchecked
                // and no session key is derived, whereas Windows validates the MIC when the
                // client's MsvAvFlags announce one.
                if (proof.SequenceEqual(nt.Take(16))) return who;
            }
            throw Refused(who);
        }

        /// <summary>MD4 (RFC 1320), which NTLM's password hash needs and .NET does not have.</summary>
        static byte[] Md4(byte[] input)
        {
            int n = (input.Length + 8) / 64 * 64 + 64;
            byte[] m = new byte[n];
            Buffer.BlockCopy(input, 0, m, 0, input.Length);
            m[input.Length] = 0x80;
            BitConverter.GetBytes((long)input.Length * 8).CopyTo(m, n - 8);
            uint a = 0x67452301, b = 0xEFCDAB89, c = 0x98BADCFE, d = 0x10325476;
            Func<uint, int, uint> rol = (x, s) => (x << s) | (x >> (32 - s));
            var x16 = new uint[16];
            for (int off = 0; off < n; off += 64)
            {
                for (int i = 0; i < 16; i++) x16[i] = BitConverter.ToUInt32(m, off + i * 4);
                uint aa = a, bb = b, cc = c, dd = d;
                int[] s1 = { 3, 7, 11, 19 }, s2 = { 3, 5, 9, 13 }, s3 = { 3, 9, 11, 15 };
                for (int i = 0; i < 16; i++)
                {
                    uint t = a + ((b & c) | (~b & d)) + x16[i];
                    a = d; d = c; c = b; b = rol(t, s1[i % 4]);
                }
                for (int i = 0; i < 16; i++)
                {
                    int k = (i % 4) * 4 + i / 4;
                    uint t = a + ((b & c) | (b & d) | (c & d)) + x16[k] + 0x5A827999;
                    a = d; d = c; c = b; b = rol(t, s2[i % 4]);
                }
                int[] order = { 0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15 };
                for (int i = 0; i < 16; i++)
                {
                    uint t = a + (b ^ c ^ d) + x16[order[i]] + 0x6ED9EBA1;
                    a = d; d = c; c = b; b = rol(t, s3[i % 4]);
                }
                a += aa; b += bb; c += cc; d += dd;
            }
            return Concat(BitConverter.GetBytes(a), BitConverter.GetBytes(b), BitConverter.GetBytes(c), BitConverter.GetBytes(d));
        }
    }
}

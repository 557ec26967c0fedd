// Part of the SQL Server stand-in (TdsServer.cs): TDS values. Parameters as SqlClient sends them are read into
// .NET values for SQLite (a date as its text); result columns go out as int, bigint, bit, float, datetime,
// uniqueidentifier, nvarchar(max) or varbinary(max), chosen from the SQLite column's declared type and values.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace SqlServerTds
{
    static class TdsValues
    {
        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        public static string DateText(DateTime d) => d.ToString(d.Millisecond == 0 ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);

        public static object ReadParam(byte[] m, ref int p, out int valueAt)
        {
            byte t = m[p++];
            int scale = 0, maxLen = 0;
            switch (t)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: maxLen = m[p++]; break;
                case 0x6A: case 0x6C: maxLen = m[p++]; p++; scale = m[p++]; break;
                case 0x29: case 0x2A: case 0x2B: scale = m[p++]; break;
                case 0x28: break;
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: maxLen = BitConverter.ToUInt16(m, p); p += 7; break;
                case 0xA5: case 0xAD: maxLen = BitConverter.ToUInt16(m, p); p += 2; break;
                default: throw new NotSupportedException("parameter type 0x" + t.ToString("X2"));
            }
            valueAt = p;
            if (t >= 0xA5)
            {
                byte[] b = maxLen == 0xFFFF ? ReadPlp(m, ref p) : ReadShortLen(m, ref p);
                if (b == null) return null;
                if (t == 0xA5 || t == 0xAD) return b;
                return (t == 0xE7 || t == 0xEF ? Encoding.Unicode : Encoding.GetEncoding(28591)).GetString(b);
            }
            int len = m[p++];
            if (len == 0) return null;
            var v = new byte[len]; Buffer.BlockCopy(m, p, v, 0, len); p += len;
            switch (t)
            {
                case 0x26: return len == 1 ? v[0] : len == 2 ? BitConverter.ToInt16(v, 0) : len == 4 ? BitConverter.ToInt32(v, 0) : (object)BitConverter.ToInt64(v, 0);
                case 0x68: return v[0] != 0 ? 1L : 0L;
                case 0x6D: return len == 4 ? BitConverter.ToSingle(v, 0) : BitConverter.ToDouble(v, 0);
                case 0x6E: return len == 4 ? BitConverter.ToInt32(v, 0) / 10000.0 : (((long)BitConverter.ToInt32(v, 0) << 32) | BitConverter.ToUInt32(v, 4)) / 10000.0;
                case 0x6F:
                    return DateText(len == 4 ? Base1900.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                                             : Base1900.AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0)));
                case 0x24: return new Guid(v).ToString();
                // Decimal and numeric parameters become a double (a sign byte, then a
                // little-endian magnitude divided by 10^scale), so digits past double precision
                // are lost, unlike SQL Server, which keeps the exact value.
                case 0x6A: case 0x6C:
                    var mag = new System.Numerics.BigInteger(v.Skip(1).Concat(new byte[] { 0 }).ToArray());
                    return (double)mag / Math.Pow(10, scale) * (v[0] == 0 ? -1 : 1);
                case 0x28: return DateText(Date3(v, 0));
                case 0x29: return Time(v, 0, len, scale).ToString();
                case 0x2A: return DateText(Date3(v, len - 3) + Time(v, 0, len - 3, scale));
                default: return DateText(Date3(v, len - 5) + Time(v, 0, len - 5, scale));
            }
        }

        static DateTime Date3(byte[] v, int at) => new DateTime(1, 1, 1).AddDays(v[at] | (v[at + 1] << 8) | (v[at + 2] << 16));

        static TimeSpan Time(byte[] v, int at, int len, int scale)
        {
            long n = 0;
            for (int i = len - 1; i >= 0; i--) n = (n << 8) | v[at + i];
            return TimeSpan.FromTicks((long)(n * Math.Pow(10, 7 - scale)));
        }

        static byte[] ReadShortLen(byte[] m, ref int p)
        {
            int len = BitConverter.ToUInt16(m, p); p += 2;
            if (len == 0xFFFF) return null;
            var b = new byte[len]; Buffer.BlockCopy(m, p, b, 0, len); p += len; return b;
        }

        static byte[] ReadPlp(byte[] m, ref int p)
        {
            ulong total = BitConverter.ToUInt64(m, p); p += 8;
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            while (true) { int n = BitConverter.ToInt32(m, p); p += 4; if (n == 0) break; ms.Write(m, p, n); p += n; }
            return ms.ToArray();
        }

        // Type info of a result column: [type, maxlen...].
        public static byte[] ColumnType(string decl, IEnumerable<object> values)
        {
            decl = (decl ?? "").ToUpperInvariant();
            var vs = values.Where(x => x != null && !(x is DBNull)).ToList();
            bool allLong = vs.All(x => x is long), allDate = vs.All(x => x is string s && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
            byte[] nvarchar = new byte[] { 0xE7, 0xFF, 0xFF }.Concat(Collation).ToArray();
            if (vs.Any(x => x is byte[])) return new byte[] { 0xA5, 0xFF, 0xFF };
            if (decl.Contains("BIT") || decl.Contains("BOOL")) return allLong ? new byte[] { 0x68, 1 } : nvarchar;
            if (decl.Contains("DATE") || decl.Contains("TIME")) return allDate ? new byte[] { 0x6F, 8 } : nvarchar;
            if (decl.Contains("UNIQUEIDENTIFIER") || decl.Contains("GUID")) return vs.All(x => x is string s && Guid.TryParse(s, out _)) ? new byte[] { 0x24, 16 } : nvarchar;
            if (allLong && (decl.Contains("INT") || decl == "" || decl == "NUMERIC")) return vs.All(x => (long)x >= int.MinValue && (long)x <= int.MaxValue) && !decl.Contains("BIGINT") ? new byte[] { 0x26, 4 } : new byte[] { 0x26, 8 };
            if (vs.All(x => x is long || x is double) && (vs.Count > 0 || decl.Contains("REAL") || decl.Contains("FLOA") || decl.Contains("DOUB") || decl.Contains("DEC") || decl.Contains("NUM") || decl.Contains("MONEY"))) return new byte[] { 0x6D, 8 };
            return nvarchar;
        }

        public static void WriteResult(BinaryWriter w, string[] names, byte[][] types, List<object[]> rows)
        {
            w.Write((byte)0x81); w.Write((ushort)names.Length);
            for (int i = 0; i < names.Length; i++)
            {
                // Every column goes out with user type 0 and flags 1, so each one is reported
                // nullable whatever the SQLite schema says, where SQL Server reports each column's
                // own nullability.
                w.Write(0); w.Write((ushort)1); w.Write(types[i]);
                w.Write((byte)names[i].Length); w.Write(Encoding.Unicode.GetBytes(names[i]));
            }
            foreach (var r in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < names.Length; i++) WriteValue(w, types[i], r[i]);
            }
        }

        public static void WriteReturnValue(BinaryWriter w, int ordinal, string name, byte[] typeInfo, object v)
        {
            w.Write((byte)0xAC); w.Write((ushort)ordinal);
            w.Write((byte)name.Length); w.Write(Encoding.Unicode.GetBytes(name));
            w.Write((byte)1); w.Write(0); w.Write((ushort)1); w.Write(typeInfo);
            WriteValue(w, typeInfo, v);
        }

        static void WriteValue(BinaryWriter w, byte[] type, object v)
        {
            bool isNull = v == null || v is DBNull;
            switch (type[0])
            {
                case 0x26: case 0x68: case 0x6D: case 0x24: case 0x6F:
                    if (isNull) { w.Write((byte)0); return; }
                    w.Write(type[1]);
                    if (type[0] == 0x24) { w.Write(Guid.Parse(v.ToString()).ToByteArray()); return; }
                    if (type[0] == 0x6F)
                    {
                        var d = v is DateTime dt ? dt : DateTime.Parse(v.ToString(), CultureInfo.InvariantCulture);
                        w.Write((int)(d.Date - Base1900).TotalDays); w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)); return;
                    }
                    if (type[0] == 0x6D) { if (type[1] == 4) w.Write(Convert.ToSingle(v)); else w.Write(Convert.ToDouble(v)); return; }
                    long n = Convert.ToInt64(v);
                    if (type[0] == 0x68 || type[1] == 1) w.Write((byte)(type[0] == 0x68 ? (n != 0 ? 1 : 0) : n));
                    else if (type[1] == 2) w.Write((short)n); else if (type[1] == 4) w.Write((int)n); else w.Write(n);
                    return;
                default:
                    byte[] b = isNull ? null : v as byte[] ?? (type[0] == 0xE7 || type[0] == 0xEF ? Encoding.Unicode : Encoding.GetEncoding(28591)).GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                    if (BitConverter.ToUInt16(type, 1) != 0xFFFF) { w.Write((ushort)(b == null ? 0xFFFF : b.Length)); if (b != null) w.Write(b); return; }
                    if (b == null) { w.Write(ulong.MaxValue); return; }
                    w.Write((ulong)b.Length);
                    if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                    w.Write(0);
                    return;
            }
        }
    }
}

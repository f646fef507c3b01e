// Part of a small working replacement of the nsoftware IPWorks SNMP manager: the BER encoding of
// SNMP v1/v2c messages.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace nsoftware.IPWorksSSNMP
{
    /// <summary>
    /// One decoded response: the request id, the error status and index, and the variable
    /// bindings as (OID, type, content bytes).
    /// </summary>
    internal class SnmpResponse
    {
        public int RequestId;
        public int ErrorStatus;
        public int ErrorIndex;
        public readonly List<Tuple<string, SNMPObjectTypes, byte[]>> Bindings = new List<Tuple<string, SNMPObjectTypes, byte[]>>();
    }

    /// <summary>
    /// Encodes requests and decodes responses of SNMP v1 and v2c (RFC 1157, RFC 3416) in the
    /// definite-length BER that agents use.
    /// </summary>
    internal static class Ber
    {
        public const byte Sequence = 0x30;
        public const byte GetRequest = 0xA0;
        public const byte GetNextRequest = 0xA1;
        public const byte Response = 0xA2;
        public const byte SetRequest = 0xA3;

        /// <summary>
        /// A whole message: version (0 for v1, 1 for v2c), community and the PDU of the given type
        /// with one binding per object, each holding the object's value (Null for reads).
        /// </summary>
        public static byte[] EncodeMessage(int version, string community, byte pduType, int requestId, IList<SNMPObject> objects, bool withValues)
        {
            var bindings = new MemoryStream();
            foreach (SNMPObject o in objects)
            {
                byte[] value = withValues ? EncodeValue(o.ObjectType, o.ValueB) : Tlv((byte)SNMPObjectTypes.sntNull, new byte[0]);
                Write(bindings, Tlv(Sequence, Concat(Tlv((byte)SNMPObjectTypes.sntOID, EncodeOid(o.Oid)), value)));
            }
            byte[] pdu = Tlv(pduType, Concat(EncodeInteger(requestId), EncodeInteger(0), EncodeInteger(0), Tlv(Sequence, bindings.ToArray())));
            return Tlv(Sequence, Concat(EncodeInteger(version), Tlv((byte)SNMPObjectTypes.sntString, Encoding.UTF8.GetBytes(community ?? "")), pdu));
        }

        /// <summary>Decodes a response message; throws FormatException on anything else.</summary>
        public static SnmpResponse DecodeResponse(byte[] data)
        {
            int pos = 0;
            byte[] message = Read(data, ref pos, Sequence);
            pos = 0;
            Read(message, ref pos, (byte)SNMPObjectTypes.sntInteger);
            Read(message, ref pos, (byte)SNMPObjectTypes.sntString);
            byte[] pdu = Read(message, ref pos, Response);
            pos = 0;
            var response = new SnmpResponse
            {
                RequestId = (int)DecodeInteger(Read(pdu, ref pos, (byte)SNMPObjectTypes.sntInteger)),
                ErrorStatus = (int)DecodeInteger(Read(pdu, ref pos, (byte)SNMPObjectTypes.sntInteger)),
                ErrorIndex = (int)DecodeInteger(Read(pdu, ref pos, (byte)SNMPObjectTypes.sntInteger))
            };
            byte[] list = Read(pdu, ref pos, Sequence);
            pos = 0;
            while (pos < list.Length)
            {
                byte[] binding = Read(list, ref pos, Sequence);
                int p = 0;
                string oid = DecodeOid(Read(binding, ref p, (byte)SNMPObjectTypes.sntOID));
                byte tag = binding[p];
                byte[] content = Read(binding, ref p, tag);
                response.Bindings.Add(Tuple.Create(oid, (SNMPObjectTypes)tag, content));
            }
            return response;
        }

        /// <summary>The text of a value as the manager's Value gives it.</summary>
        public static string ValueText(SNMPObjectTypes type, byte[] content)
        {
            switch (type)
            {
                case SNMPObjectTypes.sntInteger:
                    return DecodeInteger(content).ToString();
                case SNMPObjectTypes.sntCounter32:
                case SNMPObjectTypes.sntGauge32:
                case SNMPObjectTypes.sntTimeTicks:
                case SNMPObjectTypes.sntCounter64:
                    return content.Aggregate(0UL, (v, b) => (v << 8) | b).ToString();
                case SNMPObjectTypes.sntOID:
                    return DecodeOid(content);
                case SNMPObjectTypes.sntIPAddress:
                    return string.Join(".", content);
                case SNMPObjectTypes.sntString:
                case SNMPObjectTypes.sntOpaque:
                    return Encoding.UTF8.GetString(content);
                default:
                    return "";
            }
        }

        /// <summary>
        /// A value to set: the bytes as they are for strings and opaque data; for the numeric,
        /// OID and address types the bytes are their text, as ValueText gives it.
        /// </summary>
        private static byte[] EncodeValue(SNMPObjectTypes type, byte[] value)
        {
            string text = Encoding.UTF8.GetString(value ?? new byte[0]);
            switch (type)
            {
                case SNMPObjectTypes.sntInteger:
                    return EncodeInteger(int.Parse(text));
                case SNMPObjectTypes.sntCounter32:
                case SNMPObjectTypes.sntGauge32:
                case SNMPObjectTypes.sntTimeTicks:
                case SNMPObjectTypes.sntCounter64:
                    byte[] big = BitConverter.GetBytes(ulong.Parse(text)).Reverse().SkipWhile(b => b == 0).ToArray();
                    return Tlv((byte)type, big.Length == 0 || big[0] >= 0x80 ? Concat(new byte[] { 0 }, big) : big);
                case SNMPObjectTypes.sntOID:
                    return Tlv((byte)type, EncodeOid(text));
                case SNMPObjectTypes.sntIPAddress:
                    return Tlv((byte)type, text.Split('.').Select(byte.Parse).ToArray());
                case SNMPObjectTypes.sntNull:
                    return Tlv((byte)type, new byte[0]);
                default:
                    return Tlv((byte)type, value ?? new byte[0]);
            }
        }

        private static byte[] EncodeInteger(long value)
        {
            var bytes = new List<byte>(BitConverter.GetBytes(value).Reverse());
            while (bytes.Count > 1 && ((bytes[0] == 0 && bytes[1] < 0x80) || (bytes[0] == 0xFF && bytes[1] >= 0x80))) bytes.RemoveAt(0);
            return Tlv((byte)SNMPObjectTypes.sntInteger, bytes.ToArray());
        }

        private static long DecodeInteger(byte[] content)
        {
            long value = content.Length > 0 && content[0] >= 0x80 ? -1 : 0;
            foreach (byte b in content) value = (value << 8) | b;
            return value;
        }

        private static byte[] EncodeOid(string oid)
        {
            uint[] arcs = oid.Trim('.').Split('.').Select(uint.Parse).ToArray();
            if (arcs.Length < 2) throw new FormatException("An OID needs at least two arcs: " + oid);
            var bytes = new List<byte>();
            foreach (uint arc in new[] { arcs[0] * 40 + arcs[1] }.Concat(arcs.Skip(2)))
            {
                var groups = new Stack<byte>();
                uint v = arc;
                groups.Push((byte)(v & 0x7F));
                while ((v >>= 7) > 0) groups.Push((byte)(0x80 | (v & 0x7F)));
                bytes.AddRange(groups);
            }
            return bytes.ToArray();
        }

        private static string DecodeOid(byte[] content)
        {
            var arcs = new List<ulong>();
            ulong v = 0;
            foreach (byte b in content)
            {
                v = (v << 7) | (uint)(b & 0x7F);
                if ((b & 0x80) != 0) continue;
                if (arcs.Count == 0)
                {
                    arcs.Add(Math.Min(v / 40, 2));
                    arcs.Add(v - arcs[0] * 40);
                }
                else arcs.Add(v);
                v = 0;
            }
            return string.Join(".", arcs);
        }

        private static byte[] Tlv(byte tag, byte[] content)
        {
            var length = new List<byte>();
            if (content.Length < 0x80) length.Add((byte)content.Length);
            else
            {
                for (int n = content.Length; n > 0; n >>= 8) length.Insert(0, (byte)n);
                length.Insert(0, (byte)(0x80 | length.Count));
            }
            return Concat(new[] { tag }, length.ToArray(), content);
        }

        /// <summary>The content of the element at pos, which must carry the tag; moves pos past it.</summary>
        private static byte[] Read(byte[] data, ref int pos, byte tag)
        {
            if (pos + 2 > data.Length || data[pos] != tag) throw new FormatException("Unexpected element in the SNMP message");
            pos++;
            int length = data[pos++];
            if (length >= 0x80)
            {
                int count = length & 0x7F;
                length = 0;
                for (int i = 0; i < count; i++) length = (length << 8) | data[pos++];
            }
            if (pos + length > data.Length) throw new FormatException("Truncated SNMP message");
            byte[] content = new byte[length];
            Array.Copy(data, pos, content, 0, length);
            pos += length;
            return content;
        }

        private static byte[] Concat(params byte[][] parts)
        {
            return parts.SelectMany(p => p).ToArray();
        }

        private static void Write(Stream stream, byte[] bytes)
        {
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}

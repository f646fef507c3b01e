// A small working replacement of the TFTP client of nsoftware IPWorks, with the members the
// agent's TftpUploader calls: PutFile writes LocalFile to TFTPServer as RemoteFile (RFC 1350,
// octet mode) over UDP.
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace nsoftware.IPWorks
{
    public class Tftp : Component
    {
        public Tftp(IContainer container)
        {
            container?.Add(this);
        }

        public string LocalFile { get; set; } = "";

        public string RemoteFile { get; set; } = "";

        /// <summary>The server's host, which may carry a port ("127.0.0.1:19810"); 69 without.</summary>
        public string TFTPServer { get; set; } = "";

        /// <summary>Seconds to wait for each acknowledgement before the block is sent again.</summary>
        public int Timeout { get; set; } = 5;

        /// <summary>
        /// Sends the write request, then the file in 512-byte blocks, each after the server
        /// acknowledged the one before; a block shorter than 512 bytes ends it. An error packet
        /// from the server, or five unanswered sends of one block, throw.
        /// </summary>
        public void PutFile()
        {
            byte[] file = File.ReadAllBytes(LocalFile);
            string host = TFTPServer;
            int port = 69;
            int colon = host.LastIndexOf(':');
            if (colon > 0)
            {
                port = int.Parse(host.Substring(colon + 1));
                host = host.Substring(0, colon);
            }
            IPEndPoint server = new IPEndPoint(Dns.GetHostAddresses(host)[0], port);
            using (UdpClient client = new UdpClient(server.AddressFamily))
            {
                client.Client.ReceiveTimeout = Timeout * 1000;
                byte[] request = Encoding.ASCII.GetBytes("\0\u0002" + RemoteFile + "\0octet\0");
                // The request is acknowledged as block 0 from the port the transfer then uses.
                server = Exchange(client, request, server, 0, true);
                for (int block = 1; ; block++)
                {
                    int offset = (block - 1) * 512;
                    int length = Math.Max(0, Math.Min(512, file.Length - offset));
                    byte[] data = new byte[4 + length];
                    data[1] = 3;
                    data[2] = (byte)((block >> 8) & 0xFF);
                    data[3] = (byte)(block & 0xFF);
                    Array.Copy(file, offset, data, 4, length);
                    Exchange(client, data, server, block & 0xFFFF, false);
                    if (length < 512) break;
                }
            }
        }

        private static IPEndPoint Exchange(UdpClient client, byte[] packet, IPEndPoint server, int block, bool anyPort)
        {
            for (int attempt = 0; attempt < 5; attempt++)
            {
                client.Send(packet, packet.Length, server);
                DateTime deadline = DateTime.UtcNow.AddMilliseconds(client.Client.ReceiveTimeout);
                while (DateTime.UtcNow < deadline)
                {
                    IPEndPoint from = new IPEndPoint(IPAddress.Any, 0);
                    byte[] reply;
                    try
                    {
                        reply = client.Receive(ref from);
                    }
                    catch (SocketException e) when (e.SocketErrorCode == SocketError.TimedOut)
                    {
                        break;
                    }
                    if (!from.Address.Equals(server.Address) || (!anyPort && from.Port != server.Port) || reply.Length < 4)
                        continue;
                    if (reply[1] == 5)
                        throw new IOException("TFTP error " + ((reply[2] << 8) | reply[3]) + ": " + Encoding.ASCII.GetString(reply, 4, reply.Length - 4).TrimEnd('\0'));
                    if (reply[1] == 4 && ((reply[2] << 8) | reply[3]) == block)
                        return from;
                }
            }
            throw new TimeoutException("TFTP: no acknowledgement of block " + block + " from " + server);
        }
    }
}

// Stand-in SQL Server for parts 001 and 002 (SQL Server itself can't be had here). It speaks just
// enough TDS on a loopback port for their SqlClient calls: PRELOGIN without encryption, any
// LOGIN7, and RPC calls of the three stored procedures that the parts use, run on in-memory
// tables. The users table is read from a tab-separated file (users.txt beside this file).
// Start: mono SqlServer.exe PORT USERS_FILE
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    public class Server
    {
        class User
        {
            public string Password, FullName, EmailAddress;
            public DateTime LastAuthenticated;
        }

        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        static readonly DateTime SqlEpoch = new DateTime(1900, 1, 1);

        readonly Dictionary<string, User> users = new Dictionary<string, User>(StringComparer.OrdinalIgnoreCase);
        /// <summary>The rows stored by usp_insert_webmessageorder: label, body and appSpecific.</summary>
        public readonly List<object[]> WebMessageOrders = new List<object[]>();
        /// <summary>The procedures that the stand-in runs; any other name gets error 2812.</summary>
        public readonly List<string> Procedures = new List<string> { "usp_insert_webmessageorder", "usp_validate_user_login", "usp_get_user_info" };
        TcpListener listener;

        public Server(string usersFile)
        {
            foreach (string line in File.ReadAllLines(usersFile))
            {
                if (line.Trim().Length == 0 || line.StartsWith("#")) continue;
                string[] f = line.Split('\t');
                users[f[0]] = new User
                {
                    Password = f[1], FullName = f[2], EmailAddress = f[3],
                    LastAuthenticated = DateTime.Parse(f[4], CultureInfo.InvariantCulture)
                };
            }
        }

        public static void Main(string[] args)
        {
            new Server(args[1]).Start(int.Parse(args[0]));
            Console.WriteLine("Stand-in SQL Server listening on 127.0.0.1:" + args[0]);
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Listens on 127.0.0.1:port and serves each connection on its own thread.</summary>
        public void Start(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        TcpClient client = listener.AcceptTcpClient();
                        new Thread(() => Serve(client)) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException) { }
                catch (ObjectDisposedException) { }
            }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Stop();
        }

        void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                try
                {
                    byte type;
                    byte[] message;
                    while ((message = ReadMessage(stream, out type)) != null)
                    {
                        var reply = new MemoryStream();
                        var w = new BinaryWriter(reply, Encoding.Unicode);
                        // Any LOGIN7 gets a successful reply and its user name and password are
                        // never checked. SQL Server, by contrast, rejects a login whose
                        // credentials don't match.
                        if (type == 0x12) WritePreloginReply(w);
                        else if (type == 0x10) WriteLoginReply(w);
                        else if (type == 0x03) Call(new BinaryReader(new MemoryStream(message), Encoding.Unicode), w);
                        else throw new NotSupportedException("TDS packet type " + type);
                        Send(stream, reply.ToArray());
                    }
                }
                catch (Exception e) when (e is IOException || e is NotSupportedException)
                {
                    Console.WriteLine("connection closed: " + e.Message);
                }
            }
        }

        /// <summary>Joins the packets of one message; null when the client has closed.</summary>
        static byte[] ReadMessage(Stream stream, out byte type)
        {
            var message = new MemoryStream();
            byte[] header = new byte[8];
            type = 0;
            do
            {
                if (!ReadFully(stream, header)) return null;
                type = header[0];
                byte[] payload = new byte[(header[2] << 8 | header[3]) - 8];
                if (!ReadFully(stream, payload)) return null;
                message.Write(payload, 0, payload.Length);
            } while ((header[1] & 0x01) == 0);
            return message.ToArray();
        }

        static bool ReadFully(Stream stream, byte[] buffer)
        {
            for (int read = 0, n; read < buffer.Length; read += n)
                if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
            return true;
        }

        /// <summary>Sends a reply as tabular-result packets of at most 4096 bytes.</summary>
        static void Send(Stream stream, byte[] reply)
        {
            byte packetId = 1;
            int offset = 0;
            do
            {
                // Packets are cut at 4096 bytes whatever packet size the client asked for. SQL
                // Server uses the negotiated size instead.
                int size = Math.Min(4088, reply.Length - offset);
                bool last = offset + size == reply.Length;
                byte[] header = { 0x04, (byte)(last ? 0x01 : 0x00), (byte)((size + 8) >> 8), (byte)(size + 8), 0, 0, packetId++, 0 };
                stream.Write(header, 0, 8);
                stream.Write(reply, offset, size);
                offset += size;
            } while (offset < reply.Length);
        }

        /// <summary>VERSION 15.0.2000 and ENCRYPTION 2 (not supported), so the login comes in clear.</summary>
        static void WritePreloginReply(BinaryWriter w)
        {
            w.Write(new byte[] { 0x00, 0, 11, 0, 6, 0x01, 0, 17, 0, 1, 0xFF, 15, 0, 0x07, 0xD0, 0, 0, 0x02 });
        }

        /// <summary>
        /// The reply holds only LOGINACK and DONE. SQL Server's login reply also carries ENVCHANGE
        /// tokens, such as the database and the packet size.
        /// </summary>
        static void WriteLoginReply(BinaryWriter w)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)8);
            w.Write((byte)7);
            w.Write((byte)5);
            w.Write(Collation);
            w.Write((byte)0);
            const string program = "Stand-in SQL Server";
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + 1 + program.Length * 2 + 4));
            w.Write(new byte[] { 1, 0x74, 0, 0, 4, (byte)program.Length });
            w.Write(program.ToCharArray());
            w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
            WriteDone(w, 0xFD, 0, 0);
            Console.WriteLine("login");
        }

        static void WriteDone(BinaryWriter w, byte token, ushort status, long rowCount)
        {
            w.Write(token);
            w.Write(status);
            w.Write((ushort)0);
            w.Write(rowCount);
        }

        /// <summary>Reads one RPC request: its procedure name and parameters, then runs it.</summary>
        void Call(BinaryReader r, BinaryWriter w)
        {
            r.ReadBytes(r.ReadInt32() - 4);
            string procedure = new string(r.ReadChars(r.ReadUInt16()));
            r.ReadUInt16();
            var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string name = new string(r.ReadChars(r.ReadByte()));
                // The parameter's status flags are ignored, so an output parameter gets no value
                // back. SQL Server would return it in a RETURNVALUE token.
                r.ReadByte();
                parameters[name] = ReadValue(r);
            }
            string call = procedure + "(" + string.Join(", ", parameters.Select(p => p.Key + "=" + p.Value)) + ")";
            Console.WriteLine(call + " -> " + Run(procedure, parameters, w));
        }

        static object ReadValue(BinaryReader r)
        {
            byte type = r.ReadByte();
            if (type == 0x26)
            {
                r.ReadByte();
                byte length = r.ReadByte();
                return length == 0 ? null : (object)(int)r.ReadInt32();
            }
            // Only int, nvarchar and varchar parameters are read, and an intn value is read as
            // four bytes whatever its length. Any other type throws and closes the connection,
            // where SQL Server would accept it.
            if (type != 0xE7 && type != 0xA7) throw new NotSupportedException("parameter type " + type);
            r.ReadUInt16();
            r.ReadBytes(5);
            ushort size = r.ReadUInt16();
            if (size == 0xFFFF) return null;
            byte[] bytes = r.ReadBytes(size);
            return (type == 0xE7 ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetString(bytes);
        }

        /// <summary>Runs the procedure on the tables, writes SQL Server's answer and returns what happened.</summary>
        string Run(string procedure, Dictionary<string, object> p, BinaryWriter w)
        {
            int status = 0;
            string outcome;
            User user;
            lock (users)
            {
                switch (Procedures.Contains(procedure) ? procedure : null)
                {
                    case "usp_insert_webmessageorder":
                        WebMessageOrders.Add(new[] { p["@MessageLabel"], p["@MessageBody"], p["@AppSpecific"] });
                        outcome = "stored row " + WebMessageOrders.Count + ": label '" + p["@MessageLabel"] + "', body '" + p["@MessageBody"] + "', appSpecific " + p["@AppSpecific"];
                        break;
                    case "usp_validate_user_login":
                        users.TryGetValue((string)p["@username"] ?? "", out user);
                        status = user == null ? 0 : user.Password != (string)p["@password"] ? 1 : 2;
                        if (status == 2) user.LastAuthenticated = DateTime.Now;
                        outcome = "return " + status;
                        break;
                    case "usp_get_user_info":
                        users.TryGetValue((string)p["@username"] ?? "", out user);
                        WriteUserInfo(w, user);
                        outcome = user == null ? "no row" : "1 row: " + user.FullName + ", " + user.EmailAddress + ", " + user.LastAuthenticated;
                        break;
                    default:
                        string text = "Could not find stored procedure '" + procedure + "'.";
                        w.Write((byte)0xAA);
                        w.Write((ushort)(4 + 1 + 1 + 2 + text.Length * 2 + 1 + 1 + 4));
                        w.Write(2812);
                        w.Write((byte)62);
                        w.Write((byte)16);
                        w.Write((ushort)text.Length);
                        w.Write(text.ToCharArray());
                        w.Write(new byte[] { 0, 0, 1, 0, 0, 0 });
                        WriteDone(w, 0xFE, 0x02, 0);
                        return "error 2812: " + text;
                }
            }
            w.Write((byte)0x79);
            w.Write(status);
            WriteDone(w, 0xFE, 0, 0);
            return outcome;
        }

        /// <summary>The result set EmailAddress, FullName (nvarchar) and LastAuthenticated (datetime).</summary>
        static void WriteUserInfo(BinaryWriter w, User user)
        {
            w.Write((byte)0x81);
            w.Write((ushort)3);
            foreach (string column in new[] { "EmailAddress", "FullName", "LastAuthenticated" })
            {
                w.Write(0);
                w.Write((ushort)1);
                if (column == "LastAuthenticated") w.Write(new byte[] { 0x6F, 8 });
                else
                {
                    w.Write((byte)0xE7);
                    w.Write((ushort)512);
                    w.Write(Collation);
                }
                w.Write((byte)column.Length);
                w.Write(column.ToCharArray());
            }
            if (user != null)
            {
                w.Write((byte)0xD1);
                foreach (string text in new[] { user.EmailAddress, user.FullName })
                {
                    w.Write((ushort)(text.Length * 2));
                    w.Write(text.ToCharArray());
                }
                TimeSpan since = user.LastAuthenticated - SqlEpoch;
                w.Write((byte)8);
                w.Write(since.Days);
                w.Write((uint)Math.Round((since - TimeSpan.FromDays(since.Days)).TotalMilliseconds * 0.3));
            }
            WriteDone(w, 0xFF, 0x11, user == null ? 0 : 1);
        }
    }
}

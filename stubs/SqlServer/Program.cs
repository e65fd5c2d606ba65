// Stand-in for SQL Server, which can't run here, for the code that opens System.Data.SqlClient
// connections itself (CalleVio.Print.GetPrinter). It listens where the DataConnectionString setting
// points (SQL Server's port 1433 when it names none) and speaks just the TDS that Mono's SqlClient
// sends: pre-login without encryption, login to a database, and statements with nvarchar parameters
// (sp_executesql). Each statement runs on that MariaDB database as the login's user, and is answered
// with its row count, or with MariaDB's error as a TDS error.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using MySqlConnector;

static class Program
{
    const byte PreLogin = 0x12, Login7 = 0x10, Rpc = 0x03, Reply = 0x04;
    const ushort SpExecuteSql = 10;

    static string host;

    static void Main()
    {
        var source = new SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings["DataConnectionString"].ConnectionString).DataSource.Split(',');
        host = source[0];
        var listener = new TcpListener(IPAddress.Parse(host), source.Length > 1 ? int.Parse(source[1]) : 1433);
        listener.Start();
        Console.WriteLine("Listening on " + listener.LocalEndpoint);
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    static void Serve(TcpClient client)
    {
        MySqlConnection db = null;
        using (client)
        using (var stream = client.GetStream())
        {
            try
            {
                byte[] message;
                while ((message = Read(stream, out byte type)) != null)
                {
                    var reply = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                    try
                    {
                        if (type == PreLogin) PreLoginAnswer(reply);
                        else if (type == Login7) db = Login(message, reply);
                        else if (type == Rpc) Execute(db, message, reply);
                        else throw new NotSupportedException("TDS message type " + type + " is not served here");
                    }
                    catch (Exception e)
                    {
                        Error(reply, e);
                    }
                    Write(stream, ((MemoryStream)reply.BaseStream).ToArray());
                }
            }
            catch (IOException)
            {
            }
            finally
            {
                db?.Dispose();
            }
        }
    }

    // One message: the payloads of its packets, up to the one whose status marks it the last.
    static byte[] Read(Stream stream, out byte type)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        type = 0;
        do
        {
            if (!ReadExactly(stream, header)) return null;
            type = header[0];
            var payload = new byte[(header[2] << 8 | header[3]) - 8];
            if (!ReadExactly(stream, payload)) return null;
            body.Write(payload, 0, payload.Length);
        } while ((header[1] & 1) == 0);
        return body.ToArray();
    }

    static bool ReadExactly(Stream stream, byte[] buffer)
    {
        for (int read = 0, n; read < buffer.Length; read += n)
            if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
        return true;
    }

    static void Write(Stream stream, byte[] payload)
    {
        int length = payload.Length + 8;
        stream.Write(new byte[] { Reply, 1, (byte)(length >> 8), (byte)length, 0, 0, 1, 0 }, 0, 8);
        stream.Write(payload, 0, payload.Length);
    }

    // Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, then their data.
    static void PreLoginAnswer(BinaryWriter reply)
    {
        byte[][] options = { new byte[] { 11, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
        byte[] tokens = { 0, 1, 2, 4 };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; offset += options[i].Length, i++)
            reply.Write(new[] { tokens[i], (byte)(offset >> 8), (byte)offset, (byte)0, (byte)options[i].Length });
        reply.Write((byte)0xFF);
        foreach (var option in options) reply.Write(option);
    }

    // LOGIN7: the user, password and database sit where the offsets at 40, 44 and 68 point.
    static MySqlConnection Login(byte[] message, BinaryWriter reply)
    {
        string Field(int at, bool password = false)
        {
            int offset = BitConverter.ToUInt16(message, at), length = BitConverter.ToUInt16(message, at + 2) * 2;
            var bytes = new byte[length];
            Array.Copy(message, offset, bytes, 0, length);
            if (password)
                for (int i = 0; i < length; i++) { int b = bytes[i] ^ 0xA5; bytes[i] = (byte)(b << 4 | b >> 4); }
            return Encoding.Unicode.GetString(bytes);
        }
        var db = new MySqlConnection(new MySqlConnectionStringBuilder { Server = host, UserID = Field(40), Password = Field(44, true), Database = Field(68) }.ConnectionString);
        db.Open();
        // Statements run on MariaDB in its MSSQL mode rather than on SQL Server, so T-SQL that
        // this mode does not accept fails here with MariaDB's error.
        new MySqlCommand("SET SESSION sql_mode='MSSQL'", db).ExecuteNonQuery();

        EnvChange(reply, 1, Name(db.Database));
        EnvChange(reply, 7, new byte[] { 5, 0x09, 0x04, 0xD0, 0x00, 0x34 });
        var ack = new MemoryStream();
        ack.WriteByte(1);
        ack.Write(new byte[] { 0x74, 0, 0, 4 }, 0, 4);
        var prog = Name("SqlServer stand-in");
        ack.Write(prog, 0, prog.Length);
        ack.Write(new byte[] { 11, 0, 0, 0 }, 0, 4);
        reply.Write((byte)0xAD);
        reply.Write((ushort)ack.Length);
        reply.Write(ack.ToArray());
        Done(reply, 0xFD, 0, 0);
        return db;
    }

    // B_VARCHAR: the length in characters, then the text.
    static byte[] Name(string text) => new[] { (byte)text.Length }.Concat(Encoding.Unicode.GetBytes(text)).ToArray();

    static void EnvChange(BinaryWriter reply, byte type, byte[] newValue)
    {
        reply.Write((byte)0xE3);
        reply.Write((ushort)(newValue.Length + 2));
        reply.Write(type);
        reply.Write(newValue);
        reply.Write((byte)0);
    }

    // sp_executesql: the statement, the parameters' declarations, then each parameter by name.
    static void Execute(MySqlConnection db, byte[] message, BinaryWriter reply)
    {
        var read = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
        read.BaseStream.Position = read.ReadUInt32();
        // Only sp_executesql is accepted here, while SQL Server also runs other stored procedures
        // called through RPC.
        if (read.ReadUInt16() != 0xFFFF || read.ReadUInt16() != SpExecuteSql) throw new NotSupportedException("Only sp_executesql is served here");
        read.ReadUInt16();
        var values = new List<KeyValuePair<string, string>>();
        while (read.BaseStream.Position < message.Length)
        {
            string name = new string(read.ReadChars(read.ReadByte()));
            read.ReadByte();
            // Parameters of any type but nvarchar give an error here, while SQL Server accepts all
            // of its data types.
            if (read.ReadByte() != 0xE7) throw new NotSupportedException("Only nvarchar parameters are served here");
            read.ReadBytes(7);
            int length = read.ReadUInt16();
            values.Add(new KeyValuePair<string, string>(name, length == 0xFFFF ? null : Encoding.Unicode.GetString(read.ReadBytes(length))));
        }
        using (var command = new MySqlCommand(values[0].Value, db))
        {
            for (int i = 2; i < values.Count; i++) command.Parameters.AddWithValue(values[i].Key, values[i].Value);
            // Only the affected row count from ExecuteNonQuery is sent back, so a SELECT gets no
            // rows here, unlike SQL Server, which returns its result set.
            Done(reply, 0xFF, 0x10, command.ExecuteNonQuery());
        }
        Done(reply, 0xFE, 0, 0);
    }

    static void Done(BinaryWriter reply, byte token, ushort status, long count)
    {
        reply.Write(token);
        reply.Write(status);
        reply.Write((ushort)0);
        reply.Write(count);
    }

    static void Error(BinaryWriter reply, Exception e)
    {
        var text = Encoding.Unicode.GetBytes(e.Message);
        reply.Write((byte)0xAA);
        reply.Write((ushort)(4 + 1 + 1 + 2 + text.Length + 1 + 1 + 4));
        reply.Write(e is MySqlException m ? m.Number : 50000);
        reply.Write((byte)1);
        reply.Write((byte)16);
        reply.Write((ushort)e.Message.Length);
        reply.Write(text);
        reply.Write((byte)0);
        reply.Write((byte)0);
        reply.Write(1);
        Done(reply, 0xFE, 2, 0);
    }
}

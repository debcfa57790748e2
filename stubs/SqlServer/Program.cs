// Stand-in for SQL Server, which can't be had here: a small TDS server on 127.0.0.1 that hands
// every statement to SQLite, one file a catalog in the data folder, made on first use.
// Usage: SqlServer <port> <data folder>
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

// Serves each accepted client on its own task. A Session keeps the current catalog and answers
// each request from a SQLite file. Unlike SQL Server, it asks for no password and offers no
// encryption. It also drops a connection without any message when a request breaks the Session.
var dataDir = Directory.CreateDirectory(args[1]).FullName;
var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
listener.Start();
Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + args[0] + ", data in " + dataDir);
while (true) {
    var client = listener.AcceptTcpClient();
    _ = Task.Run(() => {
        using (client) {
            try { new Session(client.GetStream(), dataDir).Run(); }
            catch (Exception) { }
        }
    });
}

class Session(Stream stream, string dataDir) {
    static readonly byte[] Collation = { 9, 4, 0xD0, 0, 0x34 };
    string catalog = "master", loginCatalog = "master";

    public void Run() {
        while (true) {
            var message = Receive(out int type);
            var w = new BinaryWriter(new MemoryStream());
            switch (type) {
                case 0x12: // pre-login: version 15, encryption not supported
                    w.Write(new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 15, 0, 0, 0, 0, 0, 2 });
                    break;
                case 0x10: // login: any user; the database named in it is the catalog
                    int offset = BitConverter.ToUInt16(message, 68), length = BitConverter.ToUInt16(message, 70);
                    if (length > 0) {
                        // Any user and password are accepted, unlike SQL Server. Only the database
                        // named at login is read, and that catalog is also where a pooled
                        // connection's reset returns.
                        catalog = loginCatalog = Encoding.Unicode.GetString(message, offset, length * 2);
                    }
                    const string name = "SQL Server stand-in";
                    w.Write((byte)0xAD);
                    w.Write((ushort)(10 + name.Length * 2));
                    w.Write(new byte[] { 1, 0x74, 0, 0, 4 });
                    WriteBVarChar(w, name);
                    w.Write(new byte[] { 15, 0, 0, 0, 0xE3, 8, 0, 7, 5 });
                    w.Write(Collation);
                    w.Write((byte)0);
                    WriteDone(w, 0, 0);
                    break;
                case 0x01: // SQL batch, after its headers
                    int headers = BitConverter.ToInt32(message, 0);
                    Execute(w, Encoding.Unicode.GetString(message, headers, message.Length - headers), []);
                    break;
                case 0x03: // RPC: sp_executesql's statement, declarations and named values
                    var r = new BinaryReader(new MemoryStream(message));
                    r.ReadBytes(r.ReadInt32() - 4);
                    int proc = r.ReadUInt16();
                    r.ReadBytes(proc == 0xFFFF ? 4 : proc * 2 + 2);
                    var values = new List<(string Name, object Value)>();
                    while (r.BaseStream.Position < message.Length) {
                        var paramName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                        r.ReadByte();
                        values.Add((paramName, ReadValue(r)));
                    }
                    Execute(w, (string)values[0].Value, values.Skip(2).ToList());
                    break;
                case 0x06: // attention: the answer has been sent whole already
                    WriteDone(w, 0x20, 0);
                    break;
                default:
                    WriteError(w, "TDS message type " + type + " is not supported");
                    break;
            }
            Send(w);
        }
    }

    byte[] Receive(out int type) {
        var body = new MemoryStream();
        var header = new byte[8];
        do {
            stream.ReadExactly(header);
            var part = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(part);
            body.Write(part);
        } while ((header[1] & 1) == 0);
        if ((header[1] & 8) != 0) { // a pooled connection handed out again starts afresh
            catalog = loginCatalog;
        }
        type = header[0];
        return body.ToArray();
    }

    void Send(BinaryWriter w) {
        var data = ((MemoryStream)w.BaseStream).ToArray();
        int offset = 0;
        do {
            int n = Math.Min(4088, data.Length - offset);
            bool last = offset + n == data.Length;
            stream.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, 1, 0 });
            stream.Write(data, offset, n);
            offset += n;
        } while (offset < data.Length);
    }

    void Execute(BinaryWriter w, string sql, List<(string Name, object Value)> values) {
        try {
            var target = catalog;
            // Only a USE at the very start of the text switches the catalog, and the switch lasts
            // for later requests. SQL Server also honours USE further into a batch.
            var use = Regex.Match(sql, @"\A\s*USE\s+(\[(?:[^\]]|\]\])*\]|\S+?)\s*(;|$)", RegexOptions.IgnoreCase | RegexOptions.Multiline);
            if (use.Success) {
                catalog = target = Unquote(use.Groups[1].Value, values);
                sql = sql.Substring(use.Length);
            }
            // BACKUP DATABASE becomes SQLite's VACUUM INTO on the catalog's file, so the backup is
            // a SQLite database. Options after the disk name, such as WITH INIT, are ignored, and
            // an existing file is always replaced.
            var backup = Regex.Match(sql, @"^\s*BACKUP\s+DATABASE\s+(\S+)\s+TO\s+DISK\s*=\s*(\S+)", RegexOptions.IgnoreCase);
            if (backup.Success) {
                var database = Unquote(backup.Groups[1].Value, values);
                // A file name with no folder goes to the data folder, this server's default backup folder.
                var file = Path.Combine(dataDir, Unquote(backup.Groups[2].Value, values));
                File.Delete(file);
                sql = "VACUUM INTO @file";
                values = [("@file", file)];
                target = database;
            }
            if (sql.Trim().Length == 0) {
                WriteDone(w, 0, 0);
                return;
            }
            // SQL reaches SQLite as written, so SQL Server syntax that SQLite lacks comes back as
            // an error. An unknown catalog becomes a new empty file, where SQL Server would report
            // a missing database.
            using var connection = new SqliteConnection("Data Source=" + CatalogFile(target));
            connection.Open();
            using var command = connection.CreateCommand();
            command.CommandText = sql;
            foreach (var (name, value) in values) {
                command.Parameters.AddWithValue(name, value);
            }
            using var reader = command.ExecuteReader();
            do {
                if (reader.FieldCount > 0) {
                    WriteRows(w, reader);
                }
            } while (reader.NextResult());
            WriteDone(w, reader.RecordsAffected < 0 ? 0 : 0x10, Math.Max(0, reader.RecordsAffected));
        }
        catch (Exception ex) {
            WriteError(w, ex.Message);
        }
    }

    string CatalogFile(string name) => Path.Combine(dataDir, name + ".db");

    // [name] and N'text' lose their quotes, @name is the parameter's value.
    static string Unquote(string token, List<(string Name, object Value)> values) {
        if (token.StartsWith('@')) {
            return Convert.ToString(values.First(v => v.Name == token).Value)!;
        }
        if (token.StartsWith('[')) {
            return token[1..^1].Replace("]]", "]");
        }
        return token.TrimStart('N', 'n').Trim('\'').Replace("''", "'");
    }

    static object ReadValue(BinaryReader r) {
        byte type = r.ReadByte();
        byte[] data;
        if (type is 0xE7 or 0xEF or 0xA7 or 0xAF or 0xA5 or 0xAD) { // (n)(var)char, (var)binary
            int max = r.ReadUInt16();
            if (type is not (0xA5 or 0xAD)) {
                r.ReadBytes(5);
            }
            if (max == 0xFFFF) {
                if (r.ReadUInt64() == ulong.MaxValue) {
                    return DBNull.Value;
                }
                var chunks = new MemoryStream();
                for (int n; (n = r.ReadInt32()) > 0;) {
                    chunks.Write(r.ReadBytes(n));
                }
                data = chunks.ToArray();
            }
            else {
                int n = r.ReadUInt16();
                if (n == 0xFFFF) {
                    return DBNull.Value;
                }
                data = r.ReadBytes(n);
            }
            return type switch {
                0xE7 or 0xEF => Encoding.Unicode.GetString(data),
                0xA7 or 0xAF => Encoding.Latin1.GetString(data),
                _ => data
            };
        }
        r.ReadByte();
        data = r.ReadBytes(r.ReadByte());
        if (data.Length == 0) {
            return DBNull.Value;
        }
        return (type, data.Length) switch {
            (0x26, 1) or (0x68, 1) => (long)data[0],
            (0x26, 2) => (long)BitConverter.ToInt16(data),
            (0x26, 4) => (long)BitConverter.ToInt32(data),
            (0x26, 8) => BitConverter.ToInt64(data),
            (0x6D, 4) => (double)BitConverter.ToSingle(data),
            (0x6D, 8) => BitConverter.ToDouble(data),
            (0x6F, 8) => new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data))
                .AddTicks(BitConverter.ToUInt32(data, 4) * TimeSpan.TicksPerSecond / 300).ToString("yyyy-MM-dd HH:mm:ss.fff"),
            _ => throw new NotSupportedException("Parameter type " + type + " is not supported")
        };
    }

    // Columns are typed from their declared type, else from the first row's value's type: bit, datetime,
    // int (bigint), real (float) and the rest as nvarchar(max).
    static void WriteRows(BinaryWriter w, SqliteDataReader reader) {
        var rows = new List<object[]>();
        var kinds = new string[reader.FieldCount];
        bool any = reader.Read();
        w.Write((byte)0x81);
        w.Write((ushort)kinds.Length);
        for (int i = 0; i < kinds.Length; i++) {
            var declared = reader.GetDataTypeName(i).ToLowerInvariant();
            kinds[i] = declared.Contains("bit") ? "bit" : declared.Contains("date") || declared.Contains("time") ? "datetime"
                : declared.Contains("int") ? "int" : declared.Contains("real") || declared.Contains("floa") || declared.Contains("doub") ? "real" : "text";
            w.Write(0);
            w.Write((ushort)1);
            switch (kinds[i]) {
                case "bit": w.Write(new byte[] { 0x68, 1 }); break;
                case "datetime": w.Write(new byte[] { 0x6F, 8 }); break;
                case "int": w.Write(new byte[] { 0x26, 8 }); break;
                case "real": w.Write(new byte[] { 0x6D, 8 }); break;
                default: w.Write(new byte[] { 0xE7, 0xFF, 0xFF }); w.Write(Collation); break;
            }
            WriteBVarChar(w, reader.GetName(i));
        }
        for (; any; any = reader.Read()) {
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            rows.Add(row);
        }
        foreach (var row in rows) {
            w.Write((byte)0xD1);
            for (int i = 0; i < kinds.Length; i++) {
                var value = row[i];
                if (value is DBNull) {
                    if (kinds[i] == "text") {
                        w.Write(ulong.MaxValue);
                    }
                    else {
                        w.Write((byte)0);
                    }
                    continue;
                }
                switch (kinds[i]) {
                    case "bit":
                        w.Write((byte)1);
                        w.Write((byte)(Convert.ToInt64(value) != 0 ? 1 : 0));
                        break;
                    case "datetime":
                        var date = Convert.ToDateTime(value, CultureInfo.InvariantCulture);
                        w.Write((byte)8);
                        w.Write((date.Date - new DateTime(1900, 1, 1)).Days);
                        w.Write((uint)(date.TimeOfDay.Ticks * 300 / TimeSpan.TicksPerSecond));
                        break;
                    case "int":
                        w.Write((byte)8);
                        w.Write(Convert.ToInt64(value));
                        break;
                    case "real":
                        w.Write((byte)8);
                        w.Write(Convert.ToDouble(value));
                        break;
                    default:
                        var text = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)!);
                        w.Write((ulong)text.Length);
                        if (text.Length > 0) {
                            w.Write(text.Length);
                            w.Write(text);
                        }
                        w.Write(0);
                        break;
                }
            }
        }
        WriteDone(w, 0x11, rows.Count);
    }

    static void WriteBVarChar(BinaryWriter w, string text) {
        w.Write((byte)text.Length);
        w.Write(Encoding.Unicode.GetBytes(text));
    }

    static void WriteDone(BinaryWriter w, int status, long count) {
        w.Write((byte)0xFD);
        w.Write((ushort)status);
        w.Write((ushort)0);
        w.Write(count);
    }

    static void WriteError(BinaryWriter w, string message) {
        w.Write((byte)0xAA);
        w.Write((ushort)(14 + message.Length * 2));
        // Every failure is reported with one fixed number and severity, unlike SQL Server's
        // per-error numbers.
        w.Write(50000);
        w.Write(new byte[] { 1, 16 });
        w.Write((ushort)message.Length);
        w.Write(Encoding.Unicode.GetBytes(message));
        w.Write(new byte[] { 0, 0 });
        w.Write(1);
        WriteDone(w, 2, 0);
    }
}

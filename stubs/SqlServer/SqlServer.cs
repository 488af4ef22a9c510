// Stand-in for Microsoft SQL Server: listens on 127.0.0.1, speaks TDS to SqlClient and hands each batch on to SQLite, one database file per catalog.
namespace SqlServer
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SQLite;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Threading;

    /// <summary>
    /// Usage: SqlServer.exe PORT FOLDER. The catalog "Plant" is FOLDER/Plant.db. It understands
    /// the T-SQL the program sends: TOP n, [names], information_schema.columns, sys.databases,
    /// sys.tables, SELECT/INSERT/UPDATE/DELETE, BACKUP DATABASE [db] TO DISK='path',
    /// CREATE PROCEDURE and EXEC (also as an RPC call with parameters).
    /// </summary>
    public static class Program
    {
        private static string folder;

        public static void Main(string[] args)
        {
            folder = Path.GetFullPath(args[1]);
            Directory.CreateDirectory(folder);
            // The listener binds only to the loopback address, so unlike SQL Server, which can
            // accept connections on any configured network interface, this stub accepts only
            // clients on the same machine.
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + args[0] + " for " + folder);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new Session(client.GetStream()).Run()) { IsBackground = true }.Start();
            }
        }

        private sealed class Session
        {
            private static readonly string[] SystemDatabases = { "master", "tempdb", "model", "msdb" };
            private readonly NetworkStream stream;
            private readonly MemoryStream reply = new MemoryStream();
            private uint tdsVersion = 0x71000001;
            private string catalog = "master";

            internal Session(NetworkStream stream)
            {
                this.stream = stream;
            }

            private bool Tds72 => tdsVersion >= 0x72000000;

            internal void Run()
            {
                try
                {
                    while (true)
                    {
                        byte type;
                        byte[] message = ReadMessage(out type);
                        if (message == null) return;
                        switch (type)
                        {
                            case 0x12: PreLogin(); break;
                            case 0x10: Login(message); break;
                            case 0x01: Batch(Encoding.Unicode.GetString(message, Tds72 ? BitConverter.ToInt32(message, 0) : 0, message.Length - (Tds72 ? BitConverter.ToInt32(message, 0) : 0))); break;
                            case 0x03: Rpc(message); break;
                            case 0x06: Done(0x0020, 0); break;
                            default: Error(0, "Unsupported packet type " + type); Done(0x0002, 0); break;
                        }
                        Send();
                    }
                }
                catch (IOException)
                {
                }
                finally
                {
                    stream.Dispose();
                }
            }

            private byte[] ReadMessage(out byte type)
            {
                var message = new MemoryStream();
                type = 0;
                while (true)
                {
                    byte[] header = ReadExactly(8);
                    if (header == null) return null;
                    type = header[0];
                    int length = (header[2] << 8) | header[3];
                    message.Write(ReadExactly(length - 8), 0, length - 8);
                    if ((header[1] & 0x01) != 0) return message.ToArray();
                }
            }

            private byte[] ReadExactly(int count)
            {
                var buffer = new byte[count];
                for (int read = 0; read < count;)
                {
                    int n = stream.Read(buffer, read, count - read);
                    if (n == 0) return null;
                    read += n;
                }
                return buffer;
            }

            private void Send()
            {
                byte[] data = reply.ToArray();
                reply.SetLength(0);
                const int size = 4096;
                for (int offset = 0, id = 1; offset < data.Length || offset == 0; offset += size - 8, id++)
                {
                    int chunk = Math.Min(size - 8, data.Length - offset);
                    bool last = offset + chunk >= data.Length;
                    stream.Write(new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((chunk + 8) >> 8), (byte)(chunk + 8), 0, 0, (byte)id, 0 }, 0, 8);
                    stream.Write(data, offset, chunk);
                    if (last) break;
                }
            }

            private void Byte(int value) => reply.WriteByte((byte)value);
            private void Short(int value) { Byte(value); Byte(value >> 8); }
            private void Int(long value) { Short((int)value); Short((int)(value >> 16)); }
            private void Bytes(byte[] value) => reply.Write(value, 0, value.Length);
            private void BVarChar(string value) { Byte(value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }
            private void UsVarChar(string value) { Short(value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }

            private void PreLogin()
            {
                // VERSION and ENCRYPTION (not supported), then the terminator.
                Bytes(new byte[] { 0x00, 0, 11, 0, 6, 0x01, 0, 17, 0, 1, 0xFF, 15, 0, 0, 0, 0, 0, 2 });
            }

            /// <summary>
            /// Logins are accepted without checking the user name or password, where SQL Server
            /// rejects bad credentials. The version the client sends is echoed back in LOGINACK.
            /// </summary>
            private void Login(byte[] login)
            {
                tdsVersion = (uint)(login[4] << 24 | login[5] << 16 | login[6] << 8 | login[7]);
                if (tdsVersion < 0x70000000) tdsVersion = BitConverter.ToUInt32(login, 4);
                int offset = BitConverter.ToUInt16(login, 68), length = BitConverter.ToUInt16(login, 70);
                // The requested catalog is taken as given. SQL Server refuses a login to a
                // database that does not exist, but here the first query opens FOLDER/name.db, and
                // SQLite creates that file if it is missing.
                if (length > 0) catalog = Encoding.Unicode.GetString(login, offset, length * 2);
                EnvChange(1, catalog, "master");
                string program = "SQL Server stand-in";
                Byte(0xAD);
                Short(1 + 4 + 1 + program.Length * 2 + 4);
                Byte(1);
                Bytes(new[] { (byte)(tdsVersion >> 24), (byte)(tdsVersion >> 16), (byte)(tdsVersion >> 8), (byte)tdsVersion });
                BVarChar(program);
                Bytes(new byte[] { 10, 0, 0, 0 });
                EnvChange(4, "4096", "4096");
                // The default collation (Latin1_General_CI_AS) that SqlClient sends string parameters in.
                Bytes(new byte[] { 0xE3, 8, 0, 7, 5, 0x09, 0x04, 0xD0, 0x00, 0x34, 0 });
                Done(0, 0);
            }

            private void EnvChange(int type, string value, string old)
            {
                Byte(0xE3);
                Short(3 + (value.Length + old.Length) * 2);
                Byte(type);
                BVarChar(value);
                BVarChar(old);
            }

            /// <summary>
            /// The end of a statement: a count of selected (curCmd SELECT) or changed rows.
            /// </summary>
            private void Done(int status, long rows, int command = 0xC3)
            {
                Byte(0xFD);
                Short(status);
                Short(command);
                if (Tds72) { Int(rows); Int(rows >> 32); } else Int(rows);
            }

            private void Error(int number, string message)
            {
                string server = "127.0.0.1";
                Byte(0xAA);
                Short(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + (Tds72 ? 4 : 2));
                // Every failure is reported as error 50000 with severity 16 and state 1, carrying
                // the exception text. SQL Server instead sends its own error numbers and messages.
                Int(number == 0 ? 50000 : number);
                Byte(1);
                Byte(16);
                UsVarChar(message);
                BVarChar(server);
                BVarChar("");
                if (Tds72) Int(1); else Short(1);
            }

            private SQLiteConnection Open(string database)
            {
                var connection = new SQLiteConnection("Data Source=" + Path.Combine(folder, database + ".db"));
                connection.Open();
                using (var command = connection.CreateCommand())
                {
                    command.CommandText =
                        "CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY, body TEXT);" +
                        "CREATE TEMP VIEW information_schema_columns AS SELECT m.name AS table_name, p.name AS column_name, p.cid + 1 AS ordinal_position " +
                        "FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' ORDER BY m.name, p.cid;" +
                        "CREATE TEMP VIEW sys_tables AS SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE '\\_\\_%' ESCAPE '\\';" +
                        "CREATE TEMP TABLE sys_databases (name TEXT, database_id INTEGER, create_date TEXT);";
                    command.ExecuteNonQuery();
                    int id = 1;
                    var names = SystemDatabases.Select(n => new { Name = n, Created = DateTime.MinValue }).Concat(
                        Directory.GetFiles(folder, "*.db").Select(f => new { Name = Path.GetFileNameWithoutExtension(f), Created = File.GetLastWriteTime(f) })
                            .Where(d => !SystemDatabases.Contains(d.Name, StringComparer.OrdinalIgnoreCase)).OrderBy(d => d.Name));
                    foreach (var entry in names)
                    {
                        command.CommandText = "INSERT INTO sys_databases VALUES (@name, @id, @created)";
                        command.Parameters.Clear();
                        command.Parameters.AddWithValue("@name", entry.Name);
                        command.Parameters.AddWithValue("@id", id++);
                        command.Parameters.AddWithValue("@created", entry.Created.ToString("yyyy-MM-dd HH:mm:ss.fff"));
                        command.ExecuteNonQuery();
                    }
                }
                return connection;
            }

            private void Batch(string sql)
            {
                try
                {
                    Match backup = Regex.Match(sql, @"^\s*BACKUP\s+DATABASE\s+\[?([^\]\s]+)\]?\s+TO\s+DISK\s*=\s*N?'([^']*)'", RegexOptions.IgnoreCase);
                    Match create = Regex.Match(sql, @"^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?.*?\bAS\b(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    Match exec = Regex.Match(sql, @"^\s*EXEC(?:UTE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    if (backup.Success)
                    {
                        string target = backup.Groups[2].Value.Replace('\\', '/');
                        // An existing backup file is deleted before writing, and the result is a
                        // SQLite copy made with VACUUM INTO. SQL Server instead writes a .bak
                        // media set and, by default (NOINIT), appends to an existing file.
                        if (File.Exists(target)) File.Delete(target);
                        using (var connection = Open(backup.Groups[1].Value))
                        using (var command = new SQLiteCommand("VACUUM INTO @target", connection))
                        {
                            command.Parameters.AddWithValue("@target", target);
                            command.ExecuteNonQuery();
                        }
                        Done(0, 0);
                    }
                    else if (create.Success)
                    {
                        using (var connection = Open(catalog))
                        using (var command = new SQLiteCommand("INSERT OR REPLACE INTO __procedures VALUES (@name, @body)", connection))
                        {
                            // INSERT OR REPLACE overwrites a procedure of the same name. SQL
                            // Server's CREATE PROCEDURE raises an error if the procedure already
                            // exists.
                            command.Parameters.AddWithValue("@name", create.Groups[1].Value);
                            command.Parameters.AddWithValue("@body", create.Groups[2].Value.Trim());
                            command.ExecuteNonQuery();
                        }
                        Done(0, 0);
                    }
                    else if (exec.Success)
                    {
                        var parameters = Regex.Matches(exec.Groups[2].Value, @"(@\w+)\s*=\s*N?'((?:[^']|'')*)'").Cast<Match>()
                            .ToDictionary(m => m.Groups[1].Value, m => (object)m.Groups[2].Value.Replace("''", "'"));
                        Procedure(exec.Groups[1].Value, parameters);
                    }
                    else
                    {
                        // Apart from the TOP and catalog-view rewrites in Translate, other T-SQL
                        // reaches SQLite unchanged. SQLite then accepts or rejects it by its own
                        // grammar, not SQL Server's.
                        Execute(Translate(sql), new Dictionary<string, object>());
                    }
                }
                catch (Exception ex)
                {
                    Error(0, ex.Message);
                    Done(0x0002, 0);
                }
            }

            /// <summary>
            /// T-SQL to SQLite: TOP n becomes LIMIT n, the catalog views become their temp views.
            /// </summary>
            private static string Translate(string sql)
            {
                sql = Regex.Replace(sql, @"\binformation_schema\.columns\b", "information_schema_columns", RegexOptions.IgnoreCase);
                sql = Regex.Replace(sql, @"\bsys\.tables\b", "sys_tables", RegexOptions.IgnoreCase);
                sql = Regex.Replace(sql, @"\bsys\.databases\b", "sys_databases", RegexOptions.IgnoreCase);
                Match top = Regex.Match(sql, @"^(\s*SELECT\s+)TOP\s+\(?(\d+)\)?\s+", RegexOptions.IgnoreCase);
                if (top.Success) sql = top.Groups[1].Value + sql.Substring(top.Length).TrimEnd().TrimEnd(';') + " LIMIT " + top.Groups[2].Value;
                return sql;
            }

            private void Procedure(string name, Dictionary<string, object> parameters)
            {
                if (name.Equals("sp_reset_connection", StringComparison.OrdinalIgnoreCase))
                {
                    Done(0, 0);
                    return;
                }
                if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    string statement = (string)parameters.Values.First();
                    Execute(Translate(statement), parameters.Skip(2).ToDictionary(p => p.Key, p => p.Value));
                    return;
                }
                string body;
                using (var connection = Open(catalog))
                using (var command = new SQLiteCommand("SELECT body FROM __procedures WHERE name = @name COLLATE NOCASE", connection))
                {
                    command.Parameters.AddWithValue("@name", name);
                    body = command.ExecuteScalar() as string;
                }
                if (body == null) throw new InvalidOperationException("Could not find stored procedure '" + name + "'.");
                Execute(Translate(body), parameters);
            }

            private void Execute(string sql, Dictionary<string, object> parameters)
            {
                // Each statement gets a fresh SQLite connection that is closed afterwards, and the
                // temp views are rebuilt each time. Unlike a SQL Server session, no transaction or
                // temp table survives from one batch to the next.
                using (var connection = Open(catalog))
                using (var command = new SQLiteCommand(sql, connection))
                {
                    foreach (var parameter in parameters) command.Parameters.AddWithValue(parameter.Key, parameter.Value);
                    using (var reader = command.ExecuteReader())
                    {
                        bool results = false;
                        do
                        {
                            if (reader.FieldCount == 0) continue;
                            results = true;
                            var table = new DataTable();
                            for (int i = 0; i < reader.FieldCount; i++) table.Columns.Add(reader.GetName(i), typeof(object));
                            while (reader.Read())
                            {
                                var values = new object[reader.FieldCount];
                                reader.GetValues(values);
                                table.Rows.Add(values);
                            }
                            Rows(table);
                        } while (reader.NextResult());
                        if (!results) Done(0x0010, Math.Max(0, reader.RecordsAffected));
                    }
                }
            }

            /// <summary>
            /// A result set: integer columns as bigint, real ones as float, the rest as nvarchar.
            /// </summary>
            private void Rows(DataTable table)
            {
                var kinds = table.Columns.Cast<DataColumn>().Select(c =>
                {
                    object first = table.Rows.Cast<DataRow>().Select(r => r[c]).FirstOrDefault(v => !(v is DBNull));
                    return first is long || first is int ? 'i' : first is double ? 'f' : 's';
                }).ToArray();
                Byte(0x81);
                Short(table.Columns.Count);
                for (int i = 0; i < table.Columns.Count; i++)
                {
                    if (Tds72) Int(0); else Short(0);
                    Short(0x0009);
                    if (kinds[i] == 'i') { Byte(0x26); Byte(8); }
                    else if (kinds[i] == 'f') { Byte(0x6D); Byte(8); }
                    else
                    {
                        Byte(0xE7);
                        Short(8000);
                        if (tdsVersion >= 0x71000000) Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 });
                    }
                    BVarChar(table.Columns[i].ColumnName);
                }
                foreach (DataRow row in table.Rows)
                {
                    Byte(0xD1);
                    for (int i = 0; i < table.Columns.Count; i++)
                    {
                        object value = row[i];
                        if (kinds[i] == 'i')
                        {
                            if (value is DBNull) Byte(0); else { Byte(8); long v = Convert.ToInt64(value); Int(v); Int(v >> 32); }
                        }
                        else if (kinds[i] == 'f')
                        {
                            if (value is DBNull) Byte(0); else { Byte(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(value))); }
                        }
                        else if (value is DBNull) Short(0xFFFF);
                        else
                        {
                            string text = value is byte[] bytes ? Convert.ToBase64String(bytes) : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
                            // Strings longer than 4000 characters are cut off at 4000, because
                            // every text column is declared as nvarchar(4000) (8000 bytes). SQL
                            // Server would return the full value of a longer column.
                            if (text.Length > 4000) text = text.Substring(0, 4000);
                            Short(text.Length * 2);
                            Bytes(Encoding.Unicode.GetBytes(text));
                        }
                    }
                }
                Done(0x0010, table.Rows.Count, 0xC1);
            }

            /// <summary>
            /// An RPC request: the procedure's name (or a well-known id) and its parameters.
            /// </summary>
            private void Rpc(byte[] message)
            {
                try
                {
                    int position = Tds72 ? BitConverter.ToInt32(message, 0) : 0;
                    int nameLength = BitConverter.ToUInt16(message, position);
                    position += 2;
                    string name;
                    if (nameLength == 0xFFFF)
                    {
                        int id = BitConverter.ToUInt16(message, position);
                        position += 2;
                        name = id == 10 ? "sp_executesql" : "sp_" + id;
                    }
                    else
                    {
                        name = Encoding.Unicode.GetString(message, position, nameLength * 2);
                        position += nameLength * 2;
                    }
                    position += 2;
                    var parameters = new Dictionary<string, object>();
                    int index = 0;
                    while (position < message.Length)
                    {
                        int length = message[position++];
                        string parameter = Encoding.Unicode.GetString(message, position, length * 2);
                        position += length * 2 + 1;
                        if (parameter == string.Empty) parameter = "@p" + index;
                        parameters[parameter] = ReadValue(message, ref position);
                        index++;
                    }
                    Procedure(name, parameters);
                }
                catch (Exception ex)
                {
                    Error(0, ex.Message);
                    Done(0x0002, 0);
                }
            }

            private object ReadValue(byte[] message, ref int position)
            {
                byte type = message[position++];
                switch (type)
                {
                    case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                        {
                            position += 2;
                            if (tdsVersion >= 0x71000000) position += 5;
                            int length = BitConverter.ToUInt16(message, position);
                            position += 2;
                            if (length == 0xFFFF) return DBNull.Value;
                            string text = type >= 0xE0 ? Encoding.Unicode.GetString(message, position, length) : Encoding.Default.GetString(message, position, length);
                            position += length;
                            return text;
                        }
                    case 0x63: case 0x23:
                        {
                            position += 4;
                            if (tdsVersion >= 0x71000000) position += 5;
                            int length = BitConverter.ToInt32(message, position);
                            position += 4;
                            if (length == -1) return DBNull.Value;
                            string text = type == 0x63 ? Encoding.Unicode.GetString(message, position, length) : Encoding.Default.GetString(message, position, length);
                            position += length;
                            return text;
                        }
                    case 0x26: case 0x6D:
                        {
                            position++;
                            int length = message[position++];
                            object value = length == 0 ? (object)DBNull.Value
                                : type == 0x6D ? (length == 8 ? BitConverter.ToDouble(message, position) : BitConverter.ToSingle(message, position))
                                : length == 8 ? BitConverter.ToInt64(message, position) : length == 4 ? BitConverter.ToInt32(message, position) : length == 2 ? BitConverter.ToInt16(message, position) : (long)message[position];
                            position += length;
                            return value;
                        }
                    default:
                        // Only nvarchar, varchar, ntext, text, intn and floatn parameters are
                        // decoded. SQL Server accepts other types, such as bit, datetime, decimal
                        // and varbinary, which make this stub throw here.
                        throw new NotSupportedException("Unsupported parameter type 0x" + type.ToString("X2"));
                }
            }
        }
    }
}

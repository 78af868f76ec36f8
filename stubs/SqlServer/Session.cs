// Part of the SQL Server stand-in (see Program.cs): one client connection, speaking TDS 7.4.
using System.Data;
using System.Globalization;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

/// <summary>
/// Serves one TDS connection on its own thread: Run reads each client message, answers pre-login
/// and login, runs batch text and sp_executesql calls on a SQLite connection, and buffers reply
/// tokens in output until Flush sends them as packets. Unlike SQL Server, the login's user and
/// password are never checked. The database named at login is only echoed back, and every session
/// uses the one SQLite file.
/// </summary>
sealed class Session
{
    const byte INTN = 0x26, BITN = 0x68, FLTN = 0x6D, MONEYN = 0x6E, DATETIMN = 0x6F, DECIMALN = 0x6A, NUMERICN = 0x6C,
        NVARCHAR = 0xE7, NCHAR = 0xEF, VARCHAR = 0xA7, CHAR = 0xAF, NTEXT = 0x63, TEXT = 0x23;
    const ushort DONE_MORE = 0x1, DONE_ERROR = 0x2, DONE_COUNT = 0x10, DONE_ATTN = 0x20;
    const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
    // SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case-, kana- and width-insensitive, sort order 52 (code page 1252).
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly DateTime Epoch = new DateTime(1900, 1, 1);
    static readonly CultureInfo Invariant = CultureInfo.InvariantCulture;
    static Encoding Ansi => Encoding.GetEncoding(1252);

    sealed class Column
    {
        public string Name, Table;
        public byte Type, Precision, Scale;
        public int Length;
        public bool Nullable, Identity;
    }

    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly SqliteConnection db;
    readonly MemoryStream output = new MemoryStream();
    readonly BinaryWriter w;

    public Session(TcpClient client, string connectionString)
    {
        this.client = client;
        stream = client.GetStream();
        db = new SqliteConnection(connectionString);
        w = new BinaryWriter(output);
    }

    public void Run()
    {
        try
        {
            db.Open();
            while (true)
            {
                (byte type, byte[] message) = ReadMessage();
                var r = new BinaryReader(new MemoryStream(message));
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: Login(message); break;
                    case 0x01:
                        SkipAllHeaders(r);
                        Execute(Encoding.Unicode.GetString(r.ReadBytes(message.Length)), new Dictionary<string, object>(), false);
                        break;
                    case 0x03: Rpc(r); break;
                    case 0x06: Done(DONE, DONE_ATTN, 0, 0); break;
                    default: throw new NotSupportedException($"TDS message type 0x{type:X2}");
                }
                Flush();
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally
        {
            db.Dispose();
            client.Dispose();
        }
    }

    // A message is one or more packets; the last has the EOM bit. The reset-connection bit is ignored.
    (byte, byte[]) ReadMessage()
    {
        var message = new MemoryStream();
        var header = new byte[8];
        while (true)
        {
            stream.ReadExactly(header);
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(body);
            message.Write(body);
            if ((header[1] & 1) != 0) return (header[0], message.ToArray());
        }
    }

    void Flush()
    {
        byte[] data = output.ToArray();
        output.SetLength(0);
        int offset = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(4088, data.Length - offset);
            var packet = new byte[n + 8];
            packet[0] = 4; // tabular result
            packet[1] = (byte)(offset + n == data.Length ? 1 : 0);
            packet[2] = (byte)((n + 8) >> 8);
            packet[3] = (byte)(n + 8);
            packet[6] = id++;
            Buffer.BlockCopy(data, offset, packet, 8, n);
            stream.Write(packet);
            offset += n;
        } while (offset < data.Length);
    }

    void PreLogin()
    {
        // VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, MARS off: tokens with big-endian offset and length.
        byte[] tokens = { 0, 1, 2, 4 };
        // Encryption is answered as not supported whatever the client asks, so a client that
        // requires encryption cannot connect, unlike SQL Server, which can negotiate TLS.
        byte[][] values = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
        int offset = tokens.Length * 5 + 1;
        for (int i = 0; i < tokens.Length; i++)
        {
            w.Write(tokens[i]);
            w.Write(new[] { (byte)(offset >> 8), (byte)offset, (byte)0, (byte)values[i].Length });
            offset += values[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (byte[] value in values) w.Write(value);
    }

    void Login(byte[] login)
    {
        // ibDatabase and cchDatabase sit at offsets 68 and 70 of LOGIN7.
        int at = BitConverter.ToUInt16(login, 68), length = BitConverter.ToUInt16(login, 70);
        string database = length > 0 ? Encoding.Unicode.GetString(login, at, length * 2) : "master";
        EnvChange(1, BVarChar(database), BVarChar("master"));
        EnvChange(7, [5, .. Collation], [0]);
        byte[] program = BVarChar("SQL Server stand-in");
        w.Write((byte)0xAD); // LOGINACK: SQL_TSQL, TDS 7.4, program name and version
        w.Write((ushort)(1 + 4 + program.Length + 4));
        w.Write((byte)1);
        w.Write(new byte[] { 0x74, 0, 0, 4 });
        w.Write(program);
        w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
        Done(DONE, 0, 0, 0);
    }

    void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(1 + newValue.Length + oldValue.Length));
        w.Write(type);
        w.Write(newValue);
        w.Write(oldValue);
    }

    static byte[] BVarChar(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];

    static void SkipAllHeaders(BinaryReader r)
    {
        int length = r.ReadInt32(); // it counts itself
        r.BaseStream.Position += length - 4;
    }

    // sp_executesql (ProcID 10): @stmt, @params, then the named values.
    void Rpc(BinaryReader r)
    {
        SkipAllHeaders(r);
        // Only sp_executesql by its ProcID is run; SQL Server also runs other procedures, by name
        // or id, which here throw and end the connection.
        if (r.ReadUInt16() != 0xFFFF || r.ReadUInt16() != 10) throw new NotSupportedException("only sp_executesql is served");
        r.ReadUInt16(); // option flags
        string sql = null;
        var parameters = new Dictionary<string, object>();
        for (int position = 0; r.BaseStream.Position < r.BaseStream.Length; position++)
        {
            string name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            r.ReadByte(); // status flags
            object value = ReadValue(r);
            if (position == 0) sql = (string)value;
            else if (position > 1) parameters[name] = value;
        }
        Execute(sql, parameters, true);
    }

    static Encoding TextEncoding(byte type) => type is NVARCHAR or NCHAR or NTEXT ? Encoding.Unicode : Ansi;

    // Values keep their kind for SQLite: numbers as numbers, bit as 0/1, datetime as ISO text.
    static object ReadValue(BinaryReader r)
    {
        byte type = r.ReadByte();
        switch (type)
        {
            case INTN: case BITN: case FLTN: case MONEYN: case DATETIMN:
            {
                r.ReadByte();
                int n = r.ReadByte();
                if (n == 0) return null;
                byte[] b = r.ReadBytes(n);
                return type switch
                {
                    INTN => n switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                    BITN => b[0] != 0 ? 1 : 0,
                    FLTN => n == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                    MONEYN => (n == 4 ? BitConverter.ToInt32(b) : (long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m,
                    _ => Epoch.AddDays(BitConverter.ToInt32(b)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L / 3).ToString("yyyy-MM-dd HH:mm:ss.fff", Invariant),
                };
            }
            case DECIMALN: case NUMERICN:
            {
                r.ReadBytes(2);
                byte scale = r.ReadByte();
                int n = r.ReadByte();
                if (n == 0) return null;
                bool positive = r.ReadByte() == 1;
                byte[] m = r.ReadBytes(n - 1);
                Array.Resize(ref m, 16);
                return new decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), !positive, scale);
            }
            case NVARCHAR: case NCHAR: case VARCHAR: case CHAR:
            {
                int max = r.ReadUInt16();
                r.ReadBytes(5);
                if (max != 0xFFFF)
                {
                    int n = r.ReadUInt16();
                    return n == 0xFFFF ? null : TextEncoding(type).GetString(r.ReadBytes(n));
                }
                if (r.ReadUInt64() == ulong.MaxValue) return null; // PLP: total length, then chunks up to a zero one
                var plp = new MemoryStream();
                for (int n; (n = r.ReadInt32()) != 0;) plp.Write(r.ReadBytes(n));
                return TextEncoding(type).GetString(plp.ToArray());
            }
            case NTEXT: case TEXT:
            {
                r.ReadBytes(4 + 5);
                int n = r.ReadInt32();
                return n == -1 ? null : TextEncoding(type).GetString(r.ReadBytes(n));
            }
            default: throw new NotSupportedException($"parameter type 0x{type:X2}");
        }
    }

    /// <summary>
    /// Only these two rewrites are made; any other T-SQL reaches SQLite as written and runs only if
    /// SQLite accepts it.
    /// </summary>
    public static string Translate(string sql, out bool schemaOnly)
    {
        // SqlClient asks for metadata alone as " SET FMTONLY ON;" + text + " SET FMTONLY OFF;".
        string text = Regex.Replace(sql, @"\bSET\s+FMTONLY\s+(ON|OFF)\s*;", "", RegexOptions.IgnoreCase);
        schemaOnly = text.Length != sql.Length;
        // An identity key becomes SQLite's rowid alias; AUTOINCREMENT marks it as identity in the metadata.
        return Regex.Replace(text, @"\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s+PRIMARY\s+KEY\b",
            "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase);
    }

    void Execute(string sql, Dictionary<string, object> parameters, bool rpc)
    {
        byte done = rpc ? DONEINPROC : DONE;
        sql = Translate(sql, out bool schemaOnly);
        // Under FMTONLY the statements run inside a transaction that is rolled back.
        using (SqliteTransaction transaction = schemaOnly ? db.BeginTransaction() : null)
        {
            // Under FMTONLY, SQL Server returns metadata without running the statements; here they
            // do run, and their effects are undone only because the transaction is disposed
            // uncommitted.
            try
            {
                using SqliteCommand command = db.CreateCommand();
                command.CommandText = sql;
                command.Transaction = transaction;
                foreach (var p in parameters) command.Parameters.AddWithValue(p.Key, p.Value ?? DBNull.Value);
                using SqliteDataReader reader = command.ExecuteReader();
                do
                {
                    if (reader.FieldCount == 0) continue;
                    Column[] columns = Describe(reader);
                    WriteColumns(columns);
                    long rows = 0;
                    while (!schemaOnly && reader.Read())
                    {
                        WriteRow(columns, reader);
                        rows++;
                    }
                    Done(done, DONE_MORE | DONE_COUNT, 0xC1, rows); // 0xC1: a SELECT, not counted as rows affected
                } while (reader.NextResult());
                int changed = reader.RecordsAffected;
                Done(done, changed >= 0 ? DONE_COUNT : (ushort)0, 0, Math.Max(changed, 0));
            }
            catch (Exception e)
            {
                Error(e.Message);
                Done(done, DONE_ERROR, 0, 0);
            }
        }
        if (!rpc) return;
        w.Write((byte)0x79); // RETURNSTATUS
        w.Write(0);
        Done(DONEPROC, 0, 0, 0);
    }

    void Done(byte token, ushort status, ushort command, long count)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(count);
    }

    void Error(string message)
    {
        byte[] server = BVarChar("stand-in"), procedure = BVarChar("");
        w.Write((byte)0xAA);
        w.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + server.Length + procedure.Length + 4));
        w.Write(50000); // number
        w.Write((byte)1); // state
        w.Write((byte)16); // class
        w.Write((ushort)message.Length);
        w.Write(Encoding.Unicode.GetBytes(message));
        w.Write(server);
        w.Write(procedure);
        w.Write(1); // line
    }

    // The TDS type comes from the column's declared SQL Server type; a computed column's from its value.
    Column[] Describe(SqliteDataReader reader)
    {
        DataTable schema = reader.GetSchemaTable();
        var columns = new Column[reader.FieldCount];
        for (int i = 0; i < columns.Length; i++)
        {
            DataRow row = schema.Rows[i];
            var c = columns[i] = new Column
            {
                Name = reader.GetName(i),
                Table = row["BaseTableName"] as string ?? "",
                Identity = row["IsAutoIncrement"] is true,
            };
            c.Nullable = !c.Identity && row["AllowDBNull"] is not false;
            Match m = Regex.Match(DeclaredType(c.Table, row["BaseColumnName"] as string) ?? row["DataTypeName"] as string ?? "", @"^\s*(\w+)\s*(?:\(\s*(\d+|max)\s*(?:,\s*(\d+)\s*)?\))?", RegexOptions.IgnoreCase);
            string type = m.Groups[1].Value.ToLowerInvariant();
            if (c.Table == "") type = type == "integer" ? "bigint" : type == "real" ? "float" : "";
            int size = int.TryParse(m.Groups[2].Value, out int s) ? s : 4000;
            (c.Type, c.Length) = type switch
            {
                "int" => (INTN, 4),
                "integer" => (INTN, c.Identity ? 4 : 8),
                "smallint" => (INTN, 2),
                "tinyint" => (INTN, 1),
                "bigint" => (INTN, 8),
                "bit" => (BITN, 1),
                "float" or "real" => (FLTN, 8),
                "money" => (MONEYN, 8),
                "datetime" => (DATETIMN, 8),
                "decimal" or "numeric" => (DECIMALN, 0),
                "nchar" => (NCHAR, size * 2),
                "varchar" => (VARCHAR, size),
                "char" => (CHAR, size),
                "ntext" => (NTEXT, int.MaxValue),
                "text" => (TEXT, int.MaxValue),
                _ => (NVARCHAR, size * 2),
            };
            if (c.Type == DECIMALN)
            {
                c.Precision = (byte)(m.Groups[2].Success ? size : 18);
                c.Scale = (byte)(m.Groups[3].Success ? int.Parse(m.Groups[3].Value) : 0);
                c.Length = c.Precision <= 9 ? 5 : c.Precision <= 19 ? 9 : c.Precision <= 28 ? 13 : 17;
            }
        }
        return columns;
    }

    // The reader gives a declared type without its size, so it is read from the table's definition.
    string DeclaredType(string table, string column)
    {
        using SqliteCommand command = db.CreateCommand();
        command.CommandText = "select type from pragma_table_info(@table) where name = @column";
        command.Parameters.AddWithValue("@table", table);
        command.Parameters.AddWithValue("@column", column ?? "");
        return command.ExecuteScalar() as string;
    }

    void WriteColumns(Column[] columns)
    {
        w.Write((byte)0x81); // COLMETADATA
        w.Write((ushort)columns.Length);
        foreach (Column c in columns)
        {
            w.Write(0); // user type
            // fNullable; fIdentity; usUpdateable 2 (bit 3) marks a writable column, 0 a read-only one.
            w.Write((ushort)((c.Nullable ? 1 : 0) | (c.Identity ? 0x10 : 0x08)));
            w.Write(c.Type);
            switch (c.Type)
            {
                case NTEXT: case TEXT:
                    w.Write(c.Length);
                    w.Write(Collation);
                    w.Write((byte)1); // table name in one part
                    w.Write((ushort)c.Table.Length);
                    w.Write(Encoding.Unicode.GetBytes(c.Table));
                    break;
                case NVARCHAR: case NCHAR: case VARCHAR: case CHAR:
                    w.Write((ushort)c.Length);
                    w.Write(Collation);
                    break;
                case DECIMALN:
                    w.Write((byte)c.Length);
                    w.Write(c.Precision);
                    w.Write(c.Scale);
                    break;
                default:
                    w.Write((byte)c.Length);
                    break;
            }
            w.Write(BVarChar(c.Name));
        }
    }

    // SqlClient reads a NOT NULL column of these types in its fixed-length form, with no length byte.
    void Fixed(Column c, byte[] data)
    {
        if (c.Nullable) w.Write((byte)data.Length);
        w.Write(data);
    }

    void WriteRow(Column[] columns, SqliteDataReader reader)
    {
        w.Write((byte)0xD1); // ROW
        for (int i = 0; i < columns.Length; i++)
        {
            Column c = columns[i];
            object v = reader.GetValue(i);
            if (v is DBNull)
            {
                if (c.Type is NVARCHAR or NCHAR or VARCHAR or CHAR) w.Write((ushort)0xFFFF);
                else w.Write((byte)0);
                continue;
            }
            switch (c.Type)
            {
                case INTN:
                    Fixed(c, BitConverter.GetBytes(Convert.ToInt64(v, Invariant))[..c.Length]);
                    break;
                case BITN:
                    Fixed(c, [(byte)(Convert.ToBoolean(v, Invariant) ? 1 : 0)]);
                    break;
                case FLTN:
                    Fixed(c, BitConverter.GetBytes(Convert.ToDouble(v, Invariant)));
                    break;
                case MONEYN:
                    long money = (long)decimal.Round(Convert.ToDecimal(v, Invariant) * 10000);
                    Fixed(c, [.. BitConverter.GetBytes((int)(money >> 32)), .. BitConverter.GetBytes((uint)money)]);
                    break;
                case DATETIMN:
                    DateTime d = Convert.ToDateTime(v, Invariant);
                    uint time = (uint)Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0); // 1/300 s
                    Fixed(c, [.. BitConverter.GetBytes((d.Date - Epoch).Days), .. BitConverter.GetBytes(time)]);
                    break;
                case DECIMALN:
                    decimal value = decimal.Round(Convert.ToDecimal(v, Invariant), c.Scale);
                    byte[] magnitude = new BigInteger(Math.Abs(value) * (decimal)Math.Pow(10, c.Scale)).ToByteArray(isUnsigned: true);
                    Array.Resize(ref magnitude, c.Length - 1);
                    w.Write((byte)c.Length);
                    w.Write((byte)(value < 0 ? 0 : 1));
                    w.Write(magnitude);
                    break;
                default:
                    byte[] text = TextEncoding(c.Type).GetBytes(Convert.ToString(v, Invariant));
                    if (c.Type is NTEXT or TEXT)
                    {
                        w.Write((byte)16); // text pointer and timestamp, then the length
                        w.Write(new byte[16 + 8]);
                        w.Write(text.Length);
                    }
                    else w.Write((ushort)text.Length);
                    w.Write(text);
                    break;
            }
        }
    }
}

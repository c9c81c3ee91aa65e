// Stand-in for the Access database engine behind System.Data.OleDb, which Mono lacks ("OleDb is not
// implemented") and which does not exist on Linux. The programs' own System.Data.OleDb classes
// (ForPrograms/OleDb.cs and OleDb.vb, compiled into each program) hand all work to this assembly, which keeps
// the data in SQLite files through Mono.Data.Sqlite. Only what the programs call is here:
// - Data Source names the database file, opened as a SQLite file; a missing file is an error. A Windows-style
//   path ("...\Csfkeyin.mdb") opens the same file. Provider and password are taken and not checked.
// - Parameters bind by position: each ? or @name marker takes the next parameter in the order they were
//   added; parameters past the last marker are ignored.
// - The Access SQL the programs use: SELECT TOP n, DELETE * FROM, Now(), Format(date, pattern), the
//   MsysObjects catalogue (Type 1 = table), and ORDER BY naming the table's column even where a result
//   column has the same name.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace OleDbStandIn
{
    public class AccessConnectionStringBuilder : DbConnectionStringBuilder
    {
        public string Provider
        {
            get { return Get("Provider"); }
            set { this["Provider"] = value; }
        }

        public string DataSource
        {
            get { return Get("Data Source"); }
            set { this["Data Source"] = value; }
        }

        private string Get(string key)
        {
            object value;
            return TryGetValue(key, out value) ? Convert.ToString(value) : "";
        }
    }

    public class AccessConnection : IDisposable
    {
        private SqliteConnection sqlite;

        static AccessConnection()
        {
            SqliteFunction.RegisterFunction(typeof(NowFunction));
            SqliteFunction.RegisterFunction(typeof(FormatFunction));
        }

        public AccessConnection() { }

        public AccessConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        public ConnectionState State
        {
            get { return sqlite == null ? ConnectionState.Closed : sqlite.State; }
        }

        internal SqliteConnection Sqlite
        {
            get { return sqlite; }
        }

        public void Open()
        {
            if (State == ConnectionState.Open)
                throw new InvalidOperationException("The connection is already open.");
            // Native SQLite does not see MONO_IOMAP, so a Windows separator is turned round here.
            string path = new AccessConnectionStringBuilder { ConnectionString = ConnectionString }.DataSource.Replace('\\', '/');
            if (!File.Exists(path))
                throw new FileNotFoundException("Could not find file '" + path + "'.", path);
            sqlite = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path }.ConnectionString);
            sqlite.Open();
        }

        public void Close()
        {
            if (sqlite == null) return;
            sqlite.Dispose();
            sqlite = null;
        }

        public void Dispose()
        {
            Close();
        }
    }

    public class AccessParameter
    {
        public object Value { get; set; }
    }

    public class AccessParameterCollection
    {
        private readonly List<AccessParameter> items = new List<AccessParameter>();

        // Name, type and size do not matter to SQLite: the value is bound as it is, by position.
        public AccessParameter Add(string name, OleDbType type)
        {
            var parameter = new AccessParameter();
            items.Add(parameter);
            return parameter;
        }

        public AccessParameter Add(string name, OleDbType type, int size)
        {
            return Add(name, type);
        }

        public AccessParameter AddWithValue(string name, object value)
        {
            AccessParameter parameter = Add(name, OleDbType.Variant);
            parameter.Value = value;
            return parameter;
        }

        public void Clear()
        {
            items.Clear();
        }

        internal IList<AccessParameter> Items
        {
            get { return items; }
        }
    }

    public abstract class AccessCommand
    {
        private static readonly Regex Marker = new Regex(@"'(?:[^']|'')*'|""[^""]*""|\[[^\]]*\]|\?|@[A-Za-z_]\w*");
        private static readonly Regex Top = new Regex(@"^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex DeleteStar = new Regex(@"^\s*DELETE\s+\*\s+FROM\b", RegexOptions.IgnoreCase);
        private static readonly Regex OrderBy = new Regex(@"\bFROM\s+(\w+)\b.*\bORDER\s+BY\s+(.+)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex MsysObjects = new Regex(@"\bMsysObjects\b", RegexOptions.IgnoreCase);

        private readonly AccessParameterCollection parameters = new AccessParameterCollection();

        public string CommandText { get; set; }

        public AccessParameterCollection Parameters
        {
            get { return parameters; }
        }

        internal abstract AccessConnection BaseConnection { get; }

        public int ExecuteNonQuery()
        {
            return Prepare().ExecuteNonQuery();
        }

        public object ExecuteScalar()
        {
            return Prepare().ExecuteScalar();
        }

        // The statement in SQLite's words, its parameters bound in the order they were added.
        internal SqliteCommand Prepare()
        {
            AccessConnection connection = BaseConnection;
            if (connection == null || connection.State != ConnectionState.Open)
                throw new InvalidOperationException("The command needs an open connection.");
            SqliteCommand command = connection.Sqlite.CreateCommand();
            int markers;
            command.CommandText = Translate(CommandText, out markers);
            if (markers > parameters.Items.Count)
                throw new InvalidOperationException("No value given for one or more required parameters.");
            for (int i = 0; i < markers; i++)
                command.Parameters.Add(new SqliteParameter("@p" + i, parameters.Items[i].Value ?? DBNull.Value));
            return command;
        }

        private static string Translate(string sql, out int markers)
        {
            int count = 0;
            sql = Marker.Replace(sql, m => m.Value[0] == '?' || m.Value[0] == '@' ? "@p" + count++ : m.Value);
            markers = count;
            sql = Top.Replace(sql, "SELECT $2 LIMIT $1");
            sql = DeleteStar.Replace(sql, "DELETE FROM");
            // ORDER BY names the table's column, as in Access, not a result column given the same name.
            Match order = OrderBy.Match(sql);
            if (order.Success)
                sql = sql.Substring(0, order.Groups[2].Index)
                    + Regex.Replace(order.Groups[2].Value, @"(^|,)\s*([A-Za-z_]\w*)", "$1" + order.Groups[1].Value + ".$2");
            return MsysObjects.Replace(sql, "(SELECT name AS Name, 1 AS Type FROM sqlite_master WHERE type = 'table')");
        }
    }

    public class AccessCommand<TConnection, TReader> : AccessCommand
        where TConnection : AccessConnection
        where TReader : AccessDataReader, new()
    {
        public AccessCommand() { }

        public AccessCommand(string commandText, TConnection connection)
        {
            CommandText = commandText;
            Connection = connection;
        }

        public TConnection Connection { get; set; }

        internal override AccessConnection BaseConnection
        {
            get { return Connection; }
        }

        public TReader ExecuteReader()
        {
            var reader = new TReader();
            reader.Reader = Prepare().ExecuteReader();
            return reader;
        }
    }

    public class AccessDataReader
    {
        internal SqliteDataReader Reader;

        public bool Read()
        {
            return Reader.Read();
        }

        public object this[string name]
        {
            get { return Reader[name]; }
        }

        public void Close()
        {
            Reader.Close();
        }
    }

    public class AccessDataAdapter
    {
        private readonly AccessCommand selectCommand;

        public AccessDataAdapter(AccessCommand selectCommand)
        {
            this.selectCommand = selectCommand;
        }

        // Opens a closed connection for the query and closes it again, as OleDbDataAdapter does.
        public int Fill(DataTable dataTable)
        {
            AccessConnection connection = selectCommand.BaseConnection;
            bool closed = connection != null && connection.State == ConnectionState.Closed;
            if (closed) connection.Open();
            try
            {
                return new SqliteDataAdapter(selectCommand.Prepare()).Fill(dataTable);
            }
            finally
            {
                if (closed) connection.Close();
            }
        }
    }

    // Now(): the current time, as the text the programs store dates in.
    [SqliteFunction(Name = "Now", Arguments = 0, FuncType = FunctionType.Scalar)]
    internal sealed class NowFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            return DateTime.Now.ToString(FormatFunction.Stored, CultureInfo.InvariantCulture);
        }
    }

    // Format(date, pattern) over a date kept as text; the programs' patterns ('yyyy/MM/dd',
    // 'yyyy/MM/dd H:m:s') mean the same in Access and .NET. Text that is no date comes back as it is.
    [SqliteFunction(Name = "Format", Arguments = 2, FuncType = FunctionType.Scalar)]
    internal sealed class FormatFunction : SqliteFunction
    {
        internal const string Stored = "yyyy/MM/dd HH:mm:ss";

        public override object Invoke(object[] args)
        {
            if (args[0] == null || args[0] is DBNull) return DBNull.Value;
            string text = Convert.ToString(args[0], CultureInfo.InvariantCulture);
            DateTime date;
            if (DateTime.TryParseExact(text, Stored, CultureInfo.InvariantCulture, DateTimeStyles.None, out date)
                || DateTime.TryParse(text, out date))
                return date.ToString(Convert.ToString(args[1]), CultureInfo.InvariantCulture);
            return text;
        }
    }
}

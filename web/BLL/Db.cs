using System;
using System.Configuration;
using System.Data;
using System.IO;
using Mono.Data.Sqlite;

namespace Pat.MMSBLL
{
    /// <summary>
    /// The business layer's SQLite database. Its place is the connection string "MMS" of the configuration
    /// (default "Data Source=|DataDirectory|/MMS.db3"; |DataDirectory| is the site's App_Data, elsewhere the
    /// program's folder). Where the file does not exist yet it is created with Schema.sql.
    /// </summary>
    internal static class Db
    {
        private static readonly object createLock = new object();

        private static SqliteConnection Open()
        {
            ConnectionStringSettings setting = ConfigurationManager.ConnectionStrings["MMS"];
            SqliteConnectionStringBuilder builder = new SqliteConnectionStringBuilder(
                setting != null ? setting.ConnectionString : "Data Source=|DataDirectory|/MMS.db3");
            string dataDir = AppDomain.CurrentDomain.GetData("DataDirectory") as string ?? AppDomain.CurrentDomain.BaseDirectory;
            string file = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                builder.DataSource.Replace("|DataDirectory|", dataDir)));
            builder.DataSource = file;

            if (File.Exists(file)) return OpenFile(builder);
            lock (createLock)
            {
                bool create = !File.Exists(file);
                if (create) Directory.CreateDirectory(Path.GetDirectoryName(file));
                SqliteConnection conn = OpenFile(builder);
                if (create)
                {
                    using (Stream s = typeof(Db).Assembly.GetManifestResourceStream("Pat.MMSBLL.Schema.sql"))
                    using (StreamReader reader = new StreamReader(s))
                    using (SqliteCommand cmd = new SqliteCommand(reader.ReadToEnd(), conn))
                    {
                        cmd.ExecuteNonQuery();
                    }
                }
                return conn;
            }
        }

        private static SqliteConnection OpenFile(SqliteConnectionStringBuilder builder)
        {
            SqliteConnection conn = new SqliteConnection(builder.ToString());
            conn.Open();
            return conn;
        }

        /// <summary>args: parameter name, value, name, value, ... (null is sent as NULL).</summary>
        private static SqliteCommand Command(SqliteConnection conn, string sql, object[] args)
        {
            SqliteCommand cmd = new SqliteCommand(sql, conn);
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                cmd.Parameters.AddWithValue((string)args[i], args[i + 1] ?? DBNull.Value);
            }
            return cmd;
        }

        public static DataTable Query(string sql, params object[] args)
        {
            using (SqliteConnection conn = Open())
            using (SqliteCommand cmd = Command(conn, sql, args))
            using (SqliteDataAdapter adapter = new SqliteDataAdapter(cmd))
            {
                // A named table can be kept in view state.
                DataTable dt = new DataTable("MMS");
                adapter.Fill(dt);
                return dt;
            }
        }

        /// <summary>Runs a statement; returns the number of rows it changed.</summary>
        public static int Execute(string sql, params object[] args)
        {
            using (SqliteConnection conn = Open())
            using (SqliteCommand cmd = Command(conn, sql, args))
            {
                return cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Takes the next count numbers of the named sequence; returns the first of them.</summary>
        public static long NextNumbers(string name, int count)
        {
            using (SqliteConnection conn = Open())
            using (SqliteTransaction tx = conn.BeginTransaction())
            {
                object[] args = { "@name", name, "@count", count };
                Command(conn, "INSERT OR IGNORE INTO MMS_SEQUENCE (NAME, CURVALUE) VALUES (@name, 0)", args).ExecuteNonQuery();
                Command(conn, "UPDATE MMS_SEQUENCE SET CURVALUE = CURVALUE + @count WHERE NAME = @name", args).ExecuteNonQuery();
                long last = Convert.ToInt64(Command(conn, "SELECT CURVALUE FROM MMS_SEQUENCE WHERE NAME = @name", args).ExecuteScalar());
                tx.Commit();
                return last - count + 1;
            }
        }
    }
}

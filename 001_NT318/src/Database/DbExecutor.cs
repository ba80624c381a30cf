using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SQLite;
using MySql.Data.MySqlClient;

namespace NT318校时工具
{
    /// <summary>
    /// Runs SQL on one SQLite or MySQL connection, which Open opens and Close or Dispose closes.
    /// </summary>
    public class DbExecutor : IDisposable
    {
        public enum DbTypeEnum
        {
            Sqlite,
            Mysql
        }

        private readonly DbConnection _connection;

        public CommandHelper CmdHelper { get; }

        public DbExecutor(DbTypeEnum dbType, string connectionString)
        {
            if (dbType == DbTypeEnum.Sqlite)
            {
                _connection = new SQLiteConnection(connectionString);
                CmdHelper = new CommandHelper(_connection, "[{0}]");
            }
            else
            {
                _connection = new MySqlConnection(connectionString);
                CmdHelper = new CommandHelper(_connection, "`{0}`");
            }
        }

        public void Open()
        {
            _connection.Open();
        }

        public void Close()
        {
            _connection.Close();
        }

        /// <summary>
        /// Returns the rows the statement reads; a statement that reads none gives an empty table.
        /// With inTransaction the statement runs in a transaction that is committed after it.
        /// </summary>
        public DataTable ExecuteDataTable(string sql, bool inTransaction)
        {
            using (var cmd = _connection.CreateCommand())
            {
                cmd.CommandText = sql;
                if (inTransaction) cmd.Transaction = _connection.BeginTransaction();
                var table = new DataTable();
                using (var reader = cmd.ExecuteReader())
                    table.Load(reader);
                if (inTransaction) cmd.Transaction.Commit();
                return table;
            }
        }

        /// <summary>
        /// Runs a command made by CmdHelper and returns the number of rows it affected.
        /// </summary>
        public int ExecuteNonQuery(DbCommand cmd)
        {
            using (cmd)
                return cmd.ExecuteNonQuery();
        }

        public void Dispose()
        {
            _connection.Dispose();
        }

        /// <summary>
        /// Builds commands whose values travel as parameters; quoteFormat quotes table and column
        /// names in the connection's own dialect.
        /// </summary>
        public class CommandHelper
        {
            private readonly DbConnection _connection;
            private readonly string _quoteFormat;

            public CommandHelper(DbConnection connection, string quoteFormat)
            {
                _connection = connection;
                _quoteFormat = quoteFormat;
            }

            public DbCommand Insert(string table, Dictionary<string, string> values)
            {
                var cmd = _connection.CreateCommand();
                var columns = new List<string>();
                var names = new List<string>();
                foreach (var pair in values)
                {
                    var parameter = cmd.CreateParameter();
                    parameter.ParameterName = "@p" + names.Count;
                    parameter.Value = (object)pair.Value ?? DBNull.Value;
                    cmd.Parameters.Add(parameter);
                    columns.Add(string.Format(_quoteFormat, pair.Key));
                    names.Add(parameter.ParameterName);
                }
                cmd.CommandText = $"INSERT INTO {string.Format(_quoteFormat, table)} ({string.Join(", ", columns)}) VALUES ({string.Join(", ", names)})";
                return cmd;
            }
        }
    }
}

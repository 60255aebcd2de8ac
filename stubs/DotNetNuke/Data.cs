// Stand-in for DotNetNuke's data layer (DNN, the host program, is not in this project): SQLite in
// place of SQL Server, through Mono.Data.Sqlite. Scripts keep DNN's SqlDataProvider form; the
// stand-in adapts SQL Server's dialect where the callers' SQL needs it.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Text.RegularExpressions;

using Mono.Data.Sqlite;

namespace DotNetNuke.Data
{
    public class DataProvider
    {
        private static DataProvider _provider = new DataProvider();

        public static DataProvider Instance()
        {
            return _provider;
        }

        /// <summary>
        /// Both empty here: one SQLite file, no owner schema and no table prefix.
        /// </summary>
        public string DatabaseOwner
        {
            get { return string.Empty; }
        }

        public string ObjectQualifier
        {
            get { return string.Empty; }
        }

        private static string _connectionString;

        /// <summary>
        /// Read once: outside a hosted site, System.Web's configuration no longer reads the
        /// application's file once a request has been made.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                if (_connectionString == null) _connectionString = ConfigurationManager.ConnectionStrings["SiteSqlServer"].ConnectionString;
                return _connectionString;
            }
        }

        /// <summary>
        /// "Journal Mode=Default": Mono's connection otherwise sets journal_mode=Delete on each
        /// open, undoing the install script's WAL mode (where a reader blocks other writers).
        /// </summary>
        private SqliteConnection Open()
        {
            // Journal Mode=Default keeps the database's WAL mode, which Mono would otherwise reset on
            // every open; a reader then does not block another connection's writes.
            SqliteConnection connection = new SqliteConnection(ConnectionString + ";Journal Mode=Default");
            connection.Open();
            using (SqliteCommand command = new SqliteCommand("PRAGMA busy_timeout = 5000", connection))
            {
                command.ExecuteNonQuery();
            }
            return connection;
        }

        /// <summary>
        /// Runs an install script: its batches split on GO lines; a CREATE PROCEDURE batch is kept
        /// in the Procedures table for the Execute* calls by name.
        /// </summary>
        public void ExecuteScript(string script)
        {
            foreach (string batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                string sql = Regex.Replace(ReplaceTokens(batch), @"^\s*/\*.*?\*/", string.Empty, RegexOptions.Singleline).Trim();
                if (sql.Length == 0) continue;
                Match procedure = Regex.Match(sql, @"^CREATE\s+PROC(?:EDURE)?\s+\[?(\w+)\]?(.*?)\bAS\b(.*)$", RegexOptions.Singleline | RegexOptions.IgnoreCase);
                if (procedure.Success)
                {
                    List<string> names = new List<string>();
                    foreach (Match parameter in Regex.Matches(procedure.Groups[2].Value, @"@\w+"))
                    {
                        names.Add(parameter.Value);
                    }
                    ExecuteSQL("INSERT OR REPLACE INTO Procedures (Name, Parameters, Body) VALUES (@Name, @Parameters, @Body)",
                        new SqliteParameter("@Name", procedure.Groups[1].Value), new SqliteParameter("@Parameters", string.Join(",", names.ToArray())),
                        new SqliteParameter("@Body", procedure.Groups[3].Value.Trim())).Close();
                }
                else
                {
                    ExecuteSQL(sql).Close();
                }
            }
        }

        public IDataReader ExecuteReader(string procedureName, params object[] parameters)
        {
            return ExecuteProcedure(procedureName, parameters);
        }

        public object ExecuteScalar(string procedureName, params object[] parameters)
        {
            using (IDataReader reader = ExecuteProcedure(procedureName, parameters))
            {
                return reader.Read() ? reader[0] : null;
            }
        }

        public void ExecuteNonQuery(string procedureName, params object[] parameters)
        {
            ExecuteProcedure(procedureName, parameters).Close();
        }

        public IDataReader ExecuteSQL(string sql)
        {
            return ExecuteSQL(sql, new IDataParameter[0]);
        }

        /// <summary>
        /// Runs SQL written for SQL Server: the tokens replaced, (nolock) hints dropped, and a
        /// leading "DECLARE @x int SELECT @x = value" turned into a bound parameter.
        /// </summary>
        public IDataReader ExecuteSQL(string sql, params IDataParameter[] parameters)
        {
            List<IDataParameter> bound = new List<IDataParameter>(parameters);
            sql = Regex.Replace(ReplaceTokens(sql), @"\(\s*nolock\s*\)", string.Empty, RegexOptions.IgnoreCase);
            Match declare = Regex.Match(sql, @"^\s*DECLARE\s+(@\w+)\s+\w+(?:\s*\(\s*\d+\s*\))?\s+SELECT\s+\1\s*=\s*('[^']*'|[-\w.]+)\s*;?", RegexOptions.IgnoreCase);
            if (declare.Success)
            {
                string value = declare.Groups[2].Value;
                bound.Add(new SqliteParameter(declare.Groups[1].Value, value.StartsWith("'") ? (object)value.Trim('\'') : long.Parse(value)));
                sql = sql.Substring(declare.Length);
            }
            return Execute(sql, bound.ToArray());
        }

        /// <summary>
        /// The stand-in's own queries: values bound in order as @p0, @p1, ...
        /// </summary>
        internal IDataReader Query(string sql, params object[] values)
        {
            List<IDataParameter> bound = new List<IDataParameter>();
            for (int i = 0; i < values.Length; i++)
            {
                bound.Add(new SqliteParameter("@p" + i, values[i] ?? DBNull.Value));
            }
            return Execute(ReplaceTokens(sql), bound.ToArray());
        }

        internal object QueryScalar(string sql, params object[] values)
        {
            using (IDataReader reader = Query(sql, values))
            {
                return reader.Read() ? reader[0] : null;
            }
        }

        private IDataReader ExecuteProcedure(string procedureName, object[] parameters)
        {
            string names;
            string body;
            using (IDataReader reader = ExecuteSQL("SELECT Parameters, Body FROM Procedures WHERE Name = @Name", new SqliteParameter("@Name", procedureName)))
            {
                if (!reader.Read())
                {
                    throw new InvalidOperationException("Could not find stored procedure '" + procedureName + "'.");
                }
                names = (string)reader["Parameters"];
                body = (string)reader["Body"];
            }
            List<IDataParameter> bound = new List<IDataParameter>();
            string[] parameterNames = names.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i < parameterNames.Length; i++)
            {
                object value = i < parameters.Length ? parameters[i] : null;
                bound.Add(new SqliteParameter(parameterNames[i], value ?? DBNull.Value));
            }
            return Execute(body, bound.ToArray());
        }

        private IDataReader Execute(string sql, IDataParameter[] parameters)
        {
            SqliteConnection connection = Open();
            try
            {
                SqliteCommand command = new SqliteCommand(sql, connection);
                foreach (IDataParameter parameter in parameters)
                {
                    command.Parameters.Add(new SqliteParameter(parameter.ParameterName, parameter.Value ?? DBNull.Value));
                }
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                connection.Close();
                throw;
            }
        }

        private string ReplaceTokens(string sql)
        {
            return sql.Replace("{databaseOwner}", DatabaseOwner).Replace("{objectQualifier}", ObjectQualifier);
        }
    }
}

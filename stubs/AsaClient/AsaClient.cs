// Stand-in for iAnywhere.Data.AsaClient, the remote database's provider, which can't be had
// here: it hands the work on to System.Data.Odbc over unixODBC and the SQLite ODBC driver.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.Odbc;

namespace iAnywhere.Data.AsaClient
{
    public class AsaConnection
    {
        internal readonly OdbcConnection Odbc;

        public AsaConnection(string connectionString)
        {
            Odbc = new OdbcConnection(ToOdbc(connectionString));
        }

        /// <summary>
        /// dsn=NAME names an ODBC data source and dbf=FILE a SQLite file that must already exist;
        /// eng and start name an engine that this machine doesn't run, and are left out.
        /// </summary>
        private static string ToOdbc(string connectionString)
        {
            List<string> odbc = new List<string>();
            foreach (string parameter in connectionString.Split(';'))
            {
                string[] pair = parameter.Split(new[] { '=' }, 2);
                switch (pair[0].Trim().ToLowerInvariant())
                {
                    case "dbf":
                        odbc.Add("Driver=SQLite3;NoCreat=1;Database=" + pair[1].Replace('\\', '/'));
                        break;
                    case "eng":
                    case "start":
                        break;
                    default:
                        odbc.Add(parameter);
                        break;
                }
            }
            return string.Join(";", odbc);
        }

        public void Open()
        {
            Odbc.Open();
        }

        public void Close()
        {
            Odbc.Close();
        }
    }

    public class AsaParameter
    {
        public string ParameterName;

        public object Value;

        public AsaParameter()
        {
        }

        public AsaParameter(string name, object value)
        {
            ParameterName = name;
            Value = value;
        }
    }

    /// <summary>
    /// Parameters bind to the '?' placeholders by position.
    /// </summary>
    public class AsaCommand
    {
        private readonly OdbcCommand odbc;

        public List<AsaParameter> Parameters { get; } = new List<AsaParameter>();

        public AsaCommand(string sql, AsaConnection connection)
        {
            odbc = new OdbcCommand(sql, connection.Odbc);
        }

        private OdbcCommand Bound()
        {
            odbc.Parameters.Clear();
            foreach (AsaParameter parameter in Parameters)
            {
                odbc.Parameters.AddWithValue(parameter.ParameterName ?? "", parameter.Value ?? DBNull.Value);
            }
            return odbc;
        }

        public int ExecuteNonQuery()
        {
            return Bound().ExecuteNonQuery();
        }

        public DbDataReader ExecuteReader()
        {
            return Bound().ExecuteReader();
        }
    }
}

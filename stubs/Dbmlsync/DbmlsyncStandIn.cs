// Stand-in for the sync client's COM component (ProgIds DbmlsyncCOM.Dbmlsync and
// DbmlsyncCOM.DbmlsyncGUI), which can't be had here. Like the COM object, each class is a
// connection point container for _IDbmlsyncEvents, and its events go through the project's
// _IDbmlsyncEvents_EventProvider. Run syncs at once: it uploads the rows added to the remote
// database since its last acknowledged sync to the sync server's stand-in (win32/dbmlsrv9).
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DbmlsyncCOM;
using iAnywhere.Data.AsaClient;

namespace DbmlsyncStandIn
{
    [ProgId("DbmlsyncCOM.Dbmlsync")]
    public class Dbmlsync : DbmlsyncCOM.Dbmlsync, IConnectionPointContainer
    {
        private readonly SyncClient client = new SyncClient();

        private readonly _IDbmlsyncEvents_EventProvider events;

        /// <summary>
        /// Without a window there are no flags to set: every event is raised.
        /// </summary>
        public Dbmlsync()
        {
            events = new _IDbmlsyncEvents_EventProvider(this);
            client.UploadEventsEnabled = client.ErrorMessageEnabled = client.WarningMessageEnabled = client.InfoMessageEnabled = true;
        }

        public event _IDbmlsyncEvents_UploadRowEventHandler UploadRow
        {
            add { events.UploadRow += value; }
            remove { events.UploadRow -= value; }
        }

        public event _IDbmlsyncEvents_MessageEventHandler Message
        {
            add { events.Message += value; }
            remove { events.Message -= value; }
        }

        public void Run(string cmdLine)
        {
            client.Run(cmdLine);
        }

        /// <summary>
        /// Run has ended before it returns, so there is nothing to stop.
        /// </summary>
        public void Stop()
        {
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ppCP = client.Find(riid);
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            // This throws here, whereas under the COM standard a connection point container
            // returns an enumerator of its connection points.
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// The sync control's component: a list of its messages. Each event is raised only while its
    /// flag is on, and every flag starts off.
    /// </summary>
    [ProgId("DbmlsyncCOM.DbmlsyncGUI")]
    public class DbmlsyncGUI : ListBox, DbmlsyncCOM.DbmlsyncGUI, IConnectionPointContainer
    {
        private readonly SyncClient client = new SyncClient();

        private readonly _IDbmlsyncEvents_EventProvider events;

        public DbmlsyncGUI()
        {
            events = new _IDbmlsyncEvents_EventProvider(this);
            client.Log = text => Items.Add(text);
        }

        public event _IDbmlsyncEvents_UploadRowEventHandler UploadRow
        {
            add { events.UploadRow += value; }
            remove { events.UploadRow -= value; }
        }

        public event _IDbmlsyncEvents_MessageEventHandler Message
        {
            add { events.Message += value; }
            remove { events.Message -= value; }
        }

        public string Path
        {
            get { return client.Path; }
            set { client.Path = value; }
        }

        public bool UploadEventsEnabled
        {
            get { return client.UploadEventsEnabled; }
            set { client.UploadEventsEnabled = value; }
        }

        public bool ErrorMessageEnabled
        {
            get { return client.ErrorMessageEnabled; }
            set { client.ErrorMessageEnabled = value; }
        }

        public bool WarningMessageEnabled
        {
            get { return client.WarningMessageEnabled; }
            set { client.WarningMessageEnabled = value; }
        }

        public bool InfoMessageEnabled
        {
            get { return client.InfoMessageEnabled; }
            set { client.InfoMessageEnabled = value; }
        }

        public void Run(string cmdLine)
        {
            client.Run(cmdLine);
        }

        public void Stop()
        {
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ppCP = client.Find(riid);
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// The _IDbmlsyncEvents connection point of either class, and the sync that Run does.
    /// </summary>
    internal class SyncClient : IConnectionPoint
    {
        private const int ServerPort = 2439;

        private const string Build = "1001";

        private readonly Dictionary<int, _IDbmlsyncEvents> sinks = new Dictionary<int, _IDbmlsyncEvents>();

        private int lastCookie;

        public string Path;

        public bool UploadEventsEnabled;

        public bool ErrorMessageEnabled;

        public bool WarningMessageEnabled;

        public bool InfoMessageEnabled;

        public Action<string> Log = text => { };

        public IConnectionPoint Find(Guid iid)
        {
            // An unknown interface id gives a null connection point here. Under COM,
            // FindConnectionPoint fails with CONNECT_E_NOCONNECTION instead.
            return iid == typeof(_IDbmlsyncEvents).GUID ? this : null;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            pdwCookie = ++lastCookie;
            sinks.Add(pdwCookie, (_IDbmlsyncEvents)pUnkSink);
        }

        public void Unadvise(int dwCookie)
        {
            sinks.Remove(dwCookie);
        }

        public void GetConnectionInterface(out Guid pIID)
        {
            // This throws here, whereas a COM connection point reports the interface id it serves,
            // and GetConnectionPointContainer and EnumConnections below likewise return their
            // results under COM.
            throw new NotImplementedException();
        }

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
        {
            throw new NotImplementedException();
        }

        public void EnumConnections(out IEnumConnections ppEnum)
        {
            throw new NotImplementedException();
        }

        private List<_IDbmlsyncEvents> Sinks()
        {
            return new List<_IDbmlsyncEvents>(sinks.Values);
        }

        private void Raise(MessageClass msgClass, int msgId, string msg)
        {
            Log(msg);
            bool enabled = msgClass == MessageClass.MsgError ? ErrorMessageEnabled
                : msgClass == MessageClass.MsgWarning ? WarningMessageEnabled : InfoMessageEnabled;
            if (enabled)
            {
                foreach (_IDbmlsyncEvents sink in Sinks())
                {
                    sink.Message(msgClass, msgId, msg);
                }
            }
        }

        /// <summary>
        /// Takes the remote database's connection parameters from -c; every other option is
        /// left as it is.
        /// </summary>
        public void Run(string cmdLine)
        {
            if (Path != null && !Directory.Exists(Path.Replace('\\', '/')))
            {
                Raise(MessageClass.MsgError, 0, "Cannot find the sync client's folder " + Path);
                return;
            }
            AsaConnection database = new AsaConnection(Regex.Match(cmdLine, @"-c\s+(.*?)(\s+-\w|$)").Groups[1].Value);
            try
            {
                database.Open();
            }
            catch (Exception e)
            {
                Raise(MessageClass.MsgError, 0, "Unable to connect to the remote database: " + e.Message);
                return;
            }
            try
            {
                using (TcpClient server = new TcpClient())
                {
                    try
                    {
                        server.Connect("localhost", ServerPort);
                    }
                    catch (SocketException e)
                    {
                        Raise(MessageClass.MsgError, 0, "Unable to connect to the sync server: " + e.Message);
                        return;
                    }
                    Raise(MessageClass.MsgInfo, 13948, "Sync client stand-in, build " + Build);
                    Upload(database, server.GetStream());
                }
            }
            finally
            {
                database.Close();
            }
        }

        /// <summary>
        /// Sends each row whose rowid is above the last one that the server acknowledged for its
        /// table, and records the new last rowids once the server acknowledges them.
        /// </summary>
        private void Upload(AsaConnection database, NetworkStream server)
        {
            StreamWriter writer = new StreamWriter(server) { AutoFlush = true };
            new AsaCommand("create table if not exists ml_uploaded (table_name varchar(128) primary key, last_rowid integer)", database).ExecuteNonQuery();
            Dictionary<string, long> uploaded = new Dictionary<string, long>();
            writer.WriteLine("SYNC");
            foreach (string table in Tables(database))
            {
                AsaCommand select = new AsaCommand("select rowid as ml_rowid, * from \"" + table + "\" where rowid > coalesce((select last_rowid from ml_uploaded where table_name = ?), 0) order by rowid", database);
                select.Parameters.Add(new AsaParameter("table_name", table));
                using (DbDataReader rows = select.ExecuteReader())
                {
                    while (rows.Read())
                    {
                        RowTransferData row = new RowTransferData(table, rows);
                        uploaded[table] = Convert.ToInt64(rows.GetValue(0));
                        writer.WriteLine(row);
                        if (UploadEventsEnabled)
                        {
                            foreach (_IDbmlsyncEvents sink in Sinks())
                            {
                                sink.UploadRow(row);
                            }
                        }
                    }
                }
            }
            writer.WriteLine("END");
            if (new StreamReader(server).ReadLine() != "ACK")
            {
                Raise(MessageClass.MsgError, 0, "The sync server did not acknowledge the upload");
                return;
            }
            foreach (KeyValuePair<string, long> table in uploaded)
            {
                AsaCommand record = new AsaCommand("insert or replace into ml_uploaded (table_name, last_rowid) values (?, ?)", database);
                record.Parameters.Add(new AsaParameter("table_name", table.Key));
                record.Parameters.Add(new AsaParameter("last_rowid", table.Value));
                record.ExecuteNonQuery();
            }
        }

        private static List<string> Tables(AsaConnection database)
        {
            List<string> tables = new List<string>();
            using (DbDataReader reader = new AsaCommand("select name from sqlite_master where type = 'table' and name <> 'ml_uploaded' and name not like 'sqlite%'", database).ExecuteReader())
            {
                while (reader.Read())
                {
                    tables.Add(reader.GetString(0));
                }
            }
            return tables;
        }
    }

    /// <summary>
    /// One inserted row, column by column; ColumnValue(index) is there for late-bound callers.
    /// </summary>
    public class RowTransferData : IRowTransferData
    {
        private readonly string[] names;

        private readonly object[] values;

        internal RowTransferData(string table, IDataRecord record)
        {
            TableName = table;
            names = new string[record.FieldCount - 1];
            values = new object[names.Length];
            for (int i = 0; i < names.Length; i++)
            {
                names[i] = record.GetName(i + 1);
                values[i] = record.GetValue(i + 1);
            }
        }

        public RowEventOp RowOperation
        {
            // Every row is reported as an insert in this stub. The component's RowEventOp also
            // defines update, delete and truncate.
            get { return RowEventOp.OpInsert; }
        }

        public string TableName { get; }

        [IndexerName("ColumnName")]
        public string this[int index]
        {
            get { return names[index]; }
        }

        public object get_ColumnValue(int index)
        {
            return values[index];
        }

        public object ColumnValue(int index)
        {
            return values[index];
        }

        public int ColumnCount
        {
            get { return names.Length; }
        }

        public override string ToString()
        {
            return TableName + ": " + string.Join(", ", Array.ConvertAll(values, value => value is DBNull ? "NULL" : value.ToString()));
        }
    }
}

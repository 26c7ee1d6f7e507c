/*
 * Runs the windowless sync component from code, the way the library's example does, against a
 * fresh SQLite remote database built from ASANY9/department.sql and holding one department row,
 * with the sync server started from ASANY9. It checks that a kept UploadRow handler sees that row,
 * that a handler removed before Run sees nothing, and that the Message handler gets exactly one
 * message id. ServerUp and WaitFor come from Form1Tests. Parallel runs are turned off because both
 * test classes start the server on the same port and share files.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using DbmlsyncCOM;
using Microsoft.VisualBasic;
using Xunit;
using static WindowsApplication1.Tests.Form1Tests;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WindowsApplication1.Tests
{
    /// <summary>
    /// The sync component without a window, run from code as the library's example runs it.
    /// </summary>
    public class DbmlsyncTests
    {
        [Fact]
        public void RunFromCodeReachesEachHandlerUntilItIsRemoved()
        {
            string asany9 = Environment.GetEnvironmentVariable("ASANY9");
            // A random file name gives each run its own database. It is deleted at the end only if
            // nothing before that throws.
            string database = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            using (OdbcConnection connection = new OdbcConnection("Driver=SQLite3;Database=" + database))
            {
                connection.Open();
                new OdbcCommand(File.ReadAllText(asany9 + "/department.sql"), connection).ExecuteNonQuery();
                OdbcCommand insert = new OdbcCommand("insert into department (dept_name, dept_head_id) values (?, ?)", connection);
                insert.Parameters.AddWithValue("dept_name", "Sales");
                insert.Parameters.AddWithValue("dept_head_id", 501);
                insert.ExecuteNonQuery();
            }
            Process.Start(asany9 + "/win32/dbmlsrv9");
            WaitFor(ServerUp);

            Dbmlsync dbmlsync = (Dbmlsync)Interaction.CreateObject("DbmlsyncCOM.Dbmlsync");
            List<object> kept = new List<object>();
            List<object> removed = new List<object>();
            List<int> messages = new List<int>();
            // The handler is held in a variable because -= removes only a delegate equal to one
            // that was added. Removing a freshly written lambda would leave the added one in
            // place.
            _IDbmlsyncEvents_UploadRowEventHandler removedHandler = rowData => removed.Add(rowData.get_ColumnValue(1));
            // Index 1 is the second column, dept_name, so the one uploaded row adds "Sales".
            dbmlsync.UploadRow += rowData => kept.Add(rowData.get_ColumnValue(1));
            dbmlsync.UploadRow += removedHandler;
            dbmlsync.Message += (msgClass, msgId, msg) => messages.Add(msgId);
            dbmlsync.UploadRow -= removedHandler;
            // The assertions below run straight after Run returns, so they rely on every event
            // having been raised by then.
            dbmlsync.Run("-c dbf=" + database + " -e sv=def;scn=on");

            // The server is stopped and its port is awaited closed, so the next test can start its
            // own server.
            Process.Start(asany9 + "/win32/dbmlstop").WaitForExit();
            WaitFor(() => !ServerUp());
            File.Delete(database);
            Assert.Equal(new object[] { "Sales" }, kept);
            Assert.Empty(removed);
            Assert.Equal(new[] { 13948 }, messages);
        }
    }
}

/*
 * Drives Form1 through its buttons (setup, insert, sync, clean up) and checks the lines in its
 * results list box and the texts of the message boxes it opens. xUnit builds a new instance, and
 * so a new form, for each test. ../remote.db is deleted before and after each test, and Dispose
 * stops a server that a test left running. ServerUp and WaitFor are shared with DbmlsyncTests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using iAnywhere.Data.AsaClient;
using Xunit;

namespace WindowsApplication1.Tests
{
    /// <summary>
    /// Runs Form1 from its own folder, as its users start it, with ASANY9 pointing at stubs/.
    /// </summary>
    public class Form1Tests : IDisposable
    {
        /// <summary>
        /// The path is fixed relative to the folder holding the test binaries, so moving that
        /// output folder breaks every test here.
        /// </summary>
        private static readonly string Src = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src"));

        private readonly Form1 form;

        public Form1Tests()
        {
            // Setting the working directory makes every "../remote.db" in these tests resolve to
            // the folder above src, the file the form's buttons create and remove.
            Environment.CurrentDirectory = Src;
            File.Delete("../remote.db");
            form = new Form1();
            form.Show();
        }

        public void Dispose()
        {
            // The Clean Up click only happens when the server answers. A test that never ran
            // Setup, or that stopped the server itself, skips it.
            if (ServerUp())
            {
                form.CleanUpBtn.PerformClick();
                WaitFor(() => !ServerUp());
            }
            form.Dispose();
            File.Delete("../remote.db");
        }

        internal static bool ServerUp()
        {
            try
            {
                // A completed TCP connect to port 2439 counts as the server being up. A refused
                // connection throws SocketException and gives false; any other exception
                // propagates.
                using (new TcpClient("localhost", 2439))
                {
                    return true;
                }
            }
            catch (SocketException)
            {
                return false;
            }
        }

        internal static void WaitFor(Func<bool> condition)
        {
            // This polls at most 300 times, 100 ms apart, so about 30 seconds. The final Assert
            // makes a timeout fail the test instead of passing silently.
            for (int i = 0; i < 300 && !condition(); i++)
            {
                Thread.Sleep(100);
            }
            Assert.True(condition());
        }

        /// <summary>
        /// Clicks the button and closes each message box that it opens; returns their texts.
        /// </summary>
        private static List<string> ClickClosingBoxes(Button button)
        {
            List<string> texts = new List<string>();
            // A Windows Forms timer ticks on the UI thread. While PerformClick is blocked inside a
            // modal message box, that box's message loop still dispatches the ticks, so the
            // handler can close the box. A click that opens no box returns before any tick, giving
            // an empty list.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (sender, e) =>
            {
                // Boxes are found by an internal type name and read through a private field by
                // reflection. A Windows Forms implementation with other internal names finds no
                // boxes, or fails on the null field. ToList copies the list before any box is
                // closed, because closing changes OpenForms.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    texts.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                    box.Close();
                }
            };
            timer.Start();
            button.PerformClick();
            timer.Dispose();
            return texts;
        }

        private void Setup()
        {
            form.SetupBtn.PerformClick();
            // Setup is finished only when both the database file exists and the server accepts
            // connections.
            WaitFor(() => File.Exists("../remote.db") && ServerUp());
        }

        private void Insert(string deptName)
        {
            form.TextBox1.Text = deptName;
            form.InsertBtn.PerformClick();
        }

        private string[] Results()
        {
            return form.ResultLBox.Items.Cast<object>().Select(item => item.ToString()).ToArray();
        }

        [Fact]
        public void SetupInsertSyncAndCleanUp()
        {
            Setup();
            Insert("Sales");
            Assert.Empty(ClickClosingBoxes(form.SyncBtn));
            // One build line comes first, then one line per uploaded column with its index, name
            // and value. Department ids start at 1 here.
            Assert.Equal(new[] { "Build: 1001", "Column :0: dept_id, 1", "Column :1: dept_name, Sales", "Column :2: dept_head_id, 501" }, Results());
            form.CleanUpBtn.PerformClick();
            WaitFor(() => !File.Exists("../remote.db") && !ServerUp());
        }

        [Fact]
        public void NextSyncListsOnlyNewerRowsAndNullAsNull()
        {
            Setup();
            Insert("Sales");
            ClickClosingBoxes(form.SyncBtn);
            // Clearing the list leaves only the second sync's lines to check.
            form.ResultLBox.Items.Clear();
            Insert("Marketing");
            // Finance is inserted straight into the remote database, not through the form, and
            // with a null head id. So the second sync must list two new rows, ids 2 and 3, and
            // must not list Sales again.
            AsaConnection connection = new AsaConnection("dbf=" + Src + "/../remote.db");
            AsaCommand insert = new AsaCommand("insert into department (dept_name, dept_head_id) values (?, ?)", connection);
            insert.Parameters.Add(new AsaParameter("dept_name", "Finance"));
            insert.Parameters.Add(new AsaParameter("dept_head_id", DBNull.Value));
            connection.Open();
            insert.ExecuteNonQuery();
            connection.Close();
            ClickClosingBoxes(form.SyncBtn);
            Assert.Equal(new[] { "Build: 1001", "Column :0: dept_id, 2", "Column :1: dept_name, Marketing", "Column :2: dept_head_id, 501", "Column :0: dept_id, 3", "Column :1: dept_name, Finance", "Column: 2: dept_head_id, NULL" }, Results());
        }

        [Fact]
        public void SyncWithTheServerStoppedOrAsany9UnsetShowsAnErrorAndNoRow()
        {
            Setup();
            Insert("Sales");
            // The server is stopped from outside the form, so the first Sync click finds no
            // server.
            System.Diagnostics.Process.Start(Environment.GetEnvironmentVariable("ASANY9") + "/win32/dbmlstop").WaitForExit();
            WaitFor(() => !ServerUp());
            List<string> serverStopped = ClickClosingBoxes(form.SyncBtn);
            string asany9 = Environment.GetEnvironmentVariable("ASANY9");
            // ASANY9 is unset only for the second click. The finally block restores it, so later
            // tests still find the sync tools even if the click throws.
            Environment.SetEnvironmentVariable("ASANY9", null);
            List<string> asany9Unset;
            try
            {
                asany9Unset = ClickClosingBoxes(form.SyncBtn);
            }
            finally
            {
                Environment.SetEnvironmentVariable("ASANY9", asany9);
            }
            // Each failure must show exactly one box, starting "Error: ", and add no line to the
            // results.
            Assert.StartsWith("Error: ", Assert.Single(serverStopped));
            Assert.StartsWith("Error: ", Assert.Single(asany9Unset));
            Assert.Empty(Results());
        }

        [Fact]
        public void InsertIntoAMissingDatabaseFailsAndCreatesNone()
        {
            // The constructor deleted ../remote.db and Setup was never clicked, so there is no
            // database to insert into. The second assertion checks that the failed attempt did not
            // create one.
            Assert.ThrowsAny<Exception>(() => form.InsertBtn.PerformClick());
            Assert.False(File.Exists("../remote.db"));
        }
    }
}

/*
 * A window that drives a synchronization client component against a local database file and shows
 * what it reports. Buttons run the setup and clean-up batch scripts, insert a department row named
 * by the text box, and start a synchronization run. During a run the component raises upload-row
 * events, which are listed in the list box, and message events, which appear as dialogs or list
 * entries. Each property setter attaches its event handlers when InitializeComponent assigns the
 * control. Every relative path is resolved against the process's current directory, so the
 * database and scripts must sit one folder above it.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using iAnywhere.Data.AsaClient;
using System.Resources;

namespace WindowsApplication1
{
	public class Form1 :Form
	{
        /// <summary>
        /// Backing field, written only through the property below so that event handlers follow the
        /// instance.
        /// </summary>
        private AxDbmlsyncCOM.AxDbmlsyncGUI _dbmlsync1;
        /// <summary>
        /// The setter detaches UploadRow and Message from the old instance, stores the new one and
        /// attaches to it. Reassigning therefore never subscribes twice, and assigning null just
        /// detaches. Synchronized makes the setter lock on the form instance.
        /// </summary>
        internal virtual AxDbmlsyncCOM.AxDbmlsyncGUI dbmlsync1 
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _dbmlsync1;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                if (_dbmlsync1 != null)
                {
                    _dbmlsync1.UploadRow -= new AxDbmlsyncCOM._IDbmlsyncEvents_UploadRowEventHandler(dbmlsync1_UploadRow);
                    _dbmlsync1.Message -= new AxDbmlsyncCOM._IDbmlsyncEvents_MessageEventHandler(dbmlsync1_Message1);
                }

                _dbmlsync1 = value;
                if (_dbmlsync1 != null)
                {
                    _dbmlsync1.UploadRow += new AxDbmlsyncCOM._IDbmlsyncEvents_UploadRowEventHandler(dbmlsync1_UploadRow);
                    _dbmlsync1.Message += new AxDbmlsyncCOM._IDbmlsyncEvents_MessageEventHandler(dbmlsync1_Message1);
                }
            }
        }
        private Button _SyncBtn;

        /// <summary>
        /// Same detach-store-attach pattern, wiring Click to Sync_Click.
        /// </summary>
        internal virtual Button SyncBtn
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _SyncBtn;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                if (_SyncBtn != null)
                {
                    _SyncBtn.Click -= new EventHandler(Sync_Click);
                }
                _SyncBtn = value;
                if (_SyncBtn != null)
                {
                    _SyncBtn.Click += new EventHandler(Sync_Click);
                }
            }
        }

        private Button _SetupBtn;

        /// <summary>
        /// Same pattern, wiring Click to SetupBtn_Click.
        /// </summary>
        internal virtual Button SetupBtn
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _SetupBtn;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                if (_SetupBtn != null)
                {
                    _SetupBtn.Click -= new EventHandler(SetupBtn_Click);
                }
                _SetupBtn = value;
                if (_SetupBtn != null)
                {
                    _SetupBtn.Click += new EventHandler(SetupBtn_Click);
                }
            }
        }
        private TextBox _TextBox1;

        /// <summary>
        /// No events are wired here, so the setter only stores the value; InsertClick reads its
        /// Text.
        /// </summary>
        internal virtual TextBox TextBox1
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _TextBox1;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                _TextBox1 = value;
            }
        }
        private Button _InsertBtn;

        /// <summary>
        /// Same pattern, wiring Click to InsertClick.
        /// </summary>
        internal virtual Button InsertBtn
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _InsertBtn;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                if (_InsertBtn != null)
                {
                    _InsertBtn.Click -= new EventHandler(InsertClick);
                }
                _InsertBtn = value;
                if (_InsertBtn != null)
                {
                    _InsertBtn.Click += new EventHandler(InsertClick);
                }
            }
        }
        private Button _CleanUpBtn;

        /// <summary>
        /// Same pattern, wiring Click to CleanUp_Click.
        /// </summary>
        internal virtual Button CleanUpBtn
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _CleanUpBtn;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                if (_CleanUpBtn != null)
                {
                    _CleanUpBtn.Click -= new EventHandler(CleanUp_Click);
                }
                _CleanUpBtn = value;
                if (_CleanUpBtn != null)
                {
                    _CleanUpBtn.Click += new EventHandler(CleanUp_Click);
                }
            }
        }
        private ListBox _ResultLBox;

        /// <summary>
        /// Plain store with no handlers; the UploadRow and Message handlers append lines to this
        /// list.
        /// </summary>
        internal virtual ListBox ResultLBox
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _ResultLBox;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                _ResultLBox = value;
            }
        }
        private Label _Results;

        internal virtual Label Results
        {
            [System.Diagnostics.DebuggerStepThrough()]
            get
            {
                return _Results;
            }
            [System.Diagnostics.DebuggerStepThrough()]
            [MethodImpl (MethodImplOptions.Synchronized)]
            set
            {
                _Results = value;
            }
        }

		/// <summary>
		/// InitializeComponent never assigns this field, so it stays null and Dispose skips it
		/// through its null check.
		/// </summary>
		private System.ComponentModel.IContainer components;

		[STAThread]
		public static void Main ()
		{
			// The STA thread attribute on Main is required for hosting the ActiveX control. Run
			// blocks until the form closes.
			Application.Run (new Form1 ());
		}

		public Form1()
        : base()
        {

            //This call is required by the Win Form Designer.
            InitializeComponent();

        }

        //Form overrides dispose to clean up the component list.
        protected override void Dispose(bool disposing)
        {
            // When disposing is false the call comes from finalization, and other managed objects
            // must not be touched.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

		//Required by the Win Form Designer
		//Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent ()
		{
			// Reads Form1's embedded resources, which supply the ActiveX state restored below.
			ResourceManager resources = new System.Resources.ResourceManager(typeof(Form1));
			// Each assignment goes through a property setter, so handlers are attached as the
			// controls are created.
			this.SyncBtn = new System.Windows.Forms.Button();
			this.dbmlsync1 = new AxDbmlsyncCOM.AxDbmlsyncGUI();
			this.SetupBtn = new System.Windows.Forms.Button();
			this.InsertBtn = new System.Windows.Forms.Button();
			this.TextBox1 = new System.Windows.Forms.TextBox();
			this.CleanUpBtn = new System.Windows.Forms.Button();
			this.ResultLBox =  new System.Windows.Forms.ListBox();
			this.Results =  new System.Windows.Forms.Label();
			((System.ComponentModel.ISupportInitialize)(this.dbmlsync1)).BeginInit();
			// Paired with ResumeLayout at the end, so that layout runs once after all properties
			// are set.
			this.SuspendLayout();
			// 
			// SyncBtn
			// 
			this.SyncBtn.Location = new System.Drawing.Point(536, 168);
			this.SyncBtn.Name = "SyncBtn";
			this.SyncBtn.Size = new System.Drawing.Size(88, 23);
			this.SyncBtn.TabIndex = 0;
			this.SyncBtn.Text = "Sync";
			// 
			// dbmlsync1
			// 
			this.dbmlsync1.Enabled = true;
			this.dbmlsync1.Location = new System.Drawing.Point(24, 8);
			this.dbmlsync1.Name = "dbmlsync1";
			// Restores the control's saved state from resources. This must happen between
			// BeginInit and EndInit.
			this.dbmlsync1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("dbmlsync1.OcxState")));
			this.dbmlsync1.Size = new System.Drawing.Size(496, 256);
			this.dbmlsync1.TabIndex = 1;
			// 
			// SetupBtn
			// 
			this.SetupBtn.Location = new System.Drawing.Point(536, 40);
			this.SetupBtn.Name = "SetupBtn";
			this.SetupBtn.Size = new System.Drawing.Size(88, 24);
			this.SetupBtn.TabIndex = 2;
			this.SetupBtn.Text = "Setup";
			// 
			// InsertBtn
			// 
			this.InsertBtn.Location = new System.Drawing.Point(536, 128);
			this.InsertBtn.Name = "InsertBtn";
			this.InsertBtn.Size = new System.Drawing.Size(88, 24);
			this.InsertBtn.TabIndex = 3;
			this.InsertBtn.Text = "Insert into DB";
			// 
			// TextBox1
			// 
			this.TextBox1.Location = new System.Drawing.Point(536, 80);
			this.TextBox1.Name = "TextBox1";
			this.TextBox1.Size = new System.Drawing.Size(88, 20);
			this.TextBox1.TabIndex = 4;
			this.TextBox1.Text = "New Department";
			// 
			// CleanUpBtn
			// 
			this.CleanUpBtn.Location = new System.Drawing.Point(536, 208);
			this.CleanUpBtn.Name = "CleanUpBtn";
			this.CleanUpBtn.Size = new System.Drawing.Size(88, 24);
			this.CleanUpBtn.TabIndex = 5;
			this.CleanUpBtn.Text = "Clean-up";
		    //
			// ResultLBox
			// 
			this.ResultLBox.Location = new System.Drawing.Point(192, 280);
			this.ResultLBox.Name = "ResultLBox";
			this.ResultLBox.Size = new System.Drawing.Size(208, 121);
			this.ResultLBox.TabIndex = 6;
			//
			// Results
			// 
			this.Results.Location = new System.Drawing.Point(80, 288);
			this.Results.Name = "Results";
			this.Results.TabIndex = 7;
			this.Results.Text = "Results:";
			// 
			// Form1
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			// A 664 by 429 client area, with the button column at x=536 to the right of the
			// 496-wide sync control.
			this.ClientSize = new System.Drawing.Size(664, 429);
			this.Controls.Add(this.Results);
			this.Controls.Add(this.ResultLBox);
			this.Controls.Add(this.CleanUpBtn);
			this.Controls.Add(this.TextBox1);
			this.Controls.Add(this.InsertBtn);
			this.Controls.Add(this.SetupBtn);
			this.Controls.Add(this.dbmlsync1);
			this.Controls.Add(this.SyncBtn);
			this.Name = "Form1";
			this.Text = "MobiLink Integration Component Sample 1";
			((System.ComponentModel.ISupportInitialize)(this.dbmlsync1)).EndInit();
			this.ResumeLayout(false);
		}

	/// <summary>
	/// Builds the component's path from an environment variable plus a win32 subfolder. If the
	/// variable is unset, GetEnvironmentVariable returns null and the path becomes just "\win32".
	/// </summary>
	private void Sync_Click(System.Object sender, System.EventArgs e)
        {
			string currentpath;
			string mypath;
			currentpath = System.Environment.GetEnvironmentVariable("ASANY9");
			dbmlsync1.Path = currentpath + "\\win32";
			// Events are enabled before Run so that upload rows and messages reach the handlers
			// during the run.
			dbmlsync1.UploadEventsEnabled = true; // Enable UploadRow Event
			dbmlsync1.ErrorMessageEnabled = true; // Enable Message Event
			dbmlsync1.WarningMessageEnabled = true; // Enable Message Event
			dbmlsync1.InfoMessageEnabled = true; // Enable Message Event
			mypath =  System.Environment.CurrentDirectory;
			// The -c connection string points at remote.db one directory above the current
			// directory; the -e options are passed through as written.
			dbmlsync1.Run("-c dbf=" +  mypath + "\\..\\remote.db;uid=dba;pwd=sql;eng=remote -e sv=def;scn=on");
		}

		/// <summary>
		/// Adds one list line per column of the uploaded row, for indexes 0 to ColumnCount-1. For
		/// example, a row with ColumnCount 3 adds three lines.
		/// </summary>
		private void dbmlsync1_UploadRow (System.Object sender, AxDbmlsyncCOM._IDbmlsyncEvents_UploadRowEvent e)
		{
			int i;

			for (i = 0; i <= e.rowData.ColumnCount - 1; i++)
			{
				// A null variant is printed as the literal NULL rather than converted. Any other
				// value is converted to a string with StringType.FromObject.
				if (Information.VarType(e.rowData.get_ColumnValue(i)) != VariantType.Null)
				{
					ResultLBox.Items.Add("Column :" + StringType.FromInteger(i) + ": " + e.rowData[i] + ", " + StringType.FromObject(e.rowData.get_ColumnValue(i)));
				}
				else
				{
					ResultLBox.Items.Add("Column: " + StringType.FromInteger(i) + ": " + e.rowData[i] + ", " + "NULL");
				}
			}
		}

		private void SetupBtn_Click (System.Object sender, System.EventArgs e)
		{
            // The relative path resolves against the current directory, not the executable's
            // folder. Start returns without waiting for the script to finish.
            System.Diagnostics.Process.Start("..\\setup.bat");
		
		}
		/// <summary>
		/// Inserts one department row whose name comes from the text box and whose head id is fixed
		/// at 501. An empty text box inserts an empty name.
		/// </summary>
		private void InsertClick (System.Object sender, System.EventArgs e)
		{
			string mypath;
			AsaCommand aCommand;
			mypath =  System.Environment.CurrentDirectory;
			// The start option lets the connection launch the database engine if it is not already
			// running.
			AsaConnection aConnection = new AsaConnection("dbf=" + mypath + "\\..\\remote.db;uid=dba;pwd=sql;eng=remote;start=dbeng9");
			// The single ? placeholder is positional and is bound by the order in which parameters
			// are added.
			aCommand = new AsaCommand("insert into department (dept_name,dept_head_id) values (?,501)", aConnection);
			AsaParameter deptName = new AsaParameter();
			deptName.Value = TextBox1.Text;
			aCommand.Parameters.Add(deptName);

			// Open comes before the try block, so a failed open leaves nothing to close.
			aConnection.Open();
			try
			{
				aCommand.ExecuteNonQuery();
			}
			finally
			{
				// Closing in finally releases the connection even when the insert throws. The
				// exception still propagates out of the click handler.
				aConnection.Close();
			}
		}
		private void CleanUp_Click (System.Object sender, System.EventArgs e)
		{
			// Same as the setup button: the path is relative to the current directory, and the
			// call does not wait for the script.
			System.Diagnostics.Process.Start("..\\clean.bat");

		}

		/// <summary>
		/// Errors and warnings each raise a modal dialog, which blocks until dismissed. Info
		/// messages are ignored except for one id, and any other message class falls through the
		/// switch unhandled.
		/// </summary>
		private void dbmlsync1_Message1(object sender, AxDbmlsyncCOM._IDbmlsyncEvents_MessageEvent e)
		{
            switch (e.msgClass)
            {
                case DbmlsyncCOM.MessageClass.MsgError:
                    Interaction.MsgBox("Error: " + e.msg, MsgBoxStyle.OkOnly, null);
                    break;
                case DbmlsyncCOM.MessageClass.MsgWarning:
                    Interaction.MsgBox("Warning: " + e.msg, MsgBoxStyle.OkOnly, null);
                    break;
                case DbmlsyncCOM.MessageClass.MsgInfo:
                    if (e.msgId == 13948)  //ULDBMLSYNC_MSG_BUILD_VERSION
                        ResultLBox.Items.Add("Build: " + Strings.Right(e.msg, 4));
                    break;
             }
        }
    }
}

using System;
using System.ComponentModel;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace AxDbmlsyncCOM
{
    /// <summary>
    /// The sync control that the forms hold. It creates the DbmlsyncGUI component by its ProgId,
    /// forwards Path, the flags and Run to it, and raises the component's UploadRow and Message
    /// events again with itself as sender. A component that is a Control is shown in its place.
    /// </summary>
    public class AxDbmlsyncGUI : Control, ISupportInitialize
    {
        private readonly DbmlsyncCOM.DbmlsyncGUI ocx;

        public AxDbmlsyncGUI()
        {
            ocx = (DbmlsyncCOM.DbmlsyncGUI)Interaction.CreateObject("DbmlsyncCOM.DbmlsyncGUI");
            ocx.UploadRow += RaiseOnUploadRow;
            ocx.Message += RaiseOnMessage;
            Control view = ocx as Control;
            if (view != null)
            {
                view.Dock = DockStyle.Fill;
                Controls.Add(view);
            }
        }

        public event _IDbmlsyncEvents_UploadRowEventHandler UploadRow;

        public event _IDbmlsyncEvents_MessageEventHandler Message;

        /// <summary>
        /// The control's saved state from the form's resources; nothing in it is read.
        /// </summary>
        public AxHost.State OcxState { get; set; }

        public string Path
        {
            get { return ocx.Path; }
            set { ocx.Path = value; }
        }

        public bool UploadEventsEnabled
        {
            get { return ocx.UploadEventsEnabled; }
            set { ocx.UploadEventsEnabled = value; }
        }

        public bool ErrorMessageEnabled
        {
            get { return ocx.ErrorMessageEnabled; }
            set { ocx.ErrorMessageEnabled = value; }
        }

        public bool WarningMessageEnabled
        {
            get { return ocx.WarningMessageEnabled; }
            set { ocx.WarningMessageEnabled = value; }
        }

        public bool InfoMessageEnabled
        {
            get { return ocx.InfoMessageEnabled; }
            set { ocx.InfoMessageEnabled = value; }
        }

        public void Run(string cmdLine)
        {
            ocx.Run(cmdLine);
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        private void RaiseOnUploadRow(DbmlsyncCOM.IRowTransferData rowData)
        {
            if (UploadRow != null)
            {
                UploadRow(this, new _IDbmlsyncEvents_UploadRowEvent(rowData));
            }
        }

        private void RaiseOnMessage(DbmlsyncCOM.MessageClass msgClass, int msgId, string msg)
        {
            if (Message != null)
            {
                Message(this, new _IDbmlsyncEvents_MessageEvent(msgClass, msgId, msg));
            }
        }
    }

    public delegate void _IDbmlsyncEvents_UploadRowEventHandler(object sender, _IDbmlsyncEvents_UploadRowEvent e);

    public delegate void _IDbmlsyncEvents_MessageEventHandler(object sender, _IDbmlsyncEvents_MessageEvent e);

    public class _IDbmlsyncEvents_UploadRowEvent
    {
        /// <summary>
        /// dynamic, so that Visual Basic callers read it late-bound (ColumnValue(index)) and C#
        /// callers bind IRowTransferData's members on the row object at run time.
        /// </summary>
        public dynamic rowData;

        public _IDbmlsyncEvents_UploadRowEvent(DbmlsyncCOM.IRowTransferData rowData)
        {
            this.rowData = rowData;
        }
    }

    public class _IDbmlsyncEvents_MessageEvent
    {
        public DbmlsyncCOM.MessageClass msgClass;

        public int msgId;

        public string msg;

        public _IDbmlsyncEvents_MessageEvent(DbmlsyncCOM.MessageClass msgClass, int msgId, string msg)
        {
            this.msgClass = msgClass;
            this.msgId = msgId;
            this.msg = msg;
        }
    }
}

/*
 * Declares the managed view of a COM type library for a synchronization component: value enums,
 * the dual IDbmlsync interface that starts and stops a run, the dispatch-only event interface the
 * component calls back through, and one delegate type per event. Two creatable coclasses implement
 * IDbmlsync and expose the UploadRow and Message events, one of them adding a Path and
 * message-filter flags. Their members are extern, so each call is routed by the runtime's COM
 * interop to the registered object. A caller creates a coclass, subscribes to events, sets any
 * flags, then calls Run with a command line; row events pass IRowTransferData objects whose
 * columns are read by index.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Diagnostics.CodeAnalysis;
using System.Security;

namespace DbmlsyncCOM
{

	#region Enums


	/// <summary>
	/// Values are not in declaration order, so code must convert by number, not position: an
	/// integer 3 from COM maps to OpUpdate and 2 maps to OpDelete.
	/// </summary>
	public enum __MIDL___MIDL_itf_dbmlsynccom_0000_0001
	{
		OpInsert = 1,
		OpUpdate = 3,
		OpDelete = 2,
		OpTruncate = 10
	}
	/// <summary>
	/// Same values as the enum above; this is the type that IRowTransferData.RowOperation returns.
	/// </summary>
	public enum RowEventOp
	{
		OpInsert = 1,
		OpUpdate = 3,
		OpDelete = 2,
		OpTruncate = 10
	}

	/// <summary>
	/// Members without explicit values count up from zero: StatCommitted is 0, StatRetry 1,
	/// StatFailed 2.
	/// </summary>
	public enum __MIDL___MIDL_itf_dbmlsynccom_0000_0002
	{
		StatCommitted,
		StatRetry,
		StatFailed
	}

	/// <summary>
	/// Passed to the UploadAck event; its numbers must stay aligned with the enum above.
	/// </summary>
	public enum UploadAckStatus
	{
		StatCommitted,
		StatRetry,
		StatFailed
	}

	/// <summary>
	/// Implicit values run from MsgInfo as 0 to MsgError as 3.
	/// </summary>
	public enum __MIDL___MIDL_itf_dbmlsynccom_0000_0003
	{
		MsgInfo,
		MsgDetailedInfo,
		MsgWarning,
		MsgError
	}

	/// <summary>
	/// First argument of the Message event, giving the message's class.
	/// </summary>
	public enum MessageClass
	{
		MsgInfo,
		MsgDetailedInfo,
		MsgWarning,
		MsgError
	}
	#endregion

	#region Interfaces

	/// <summary>
	/// FDual lets callers bind through the vtable or through IDispatch, where the DispId attributes
	/// choose the method.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
	[Guid("A6AB2F04-F936-43D6-9478-6E6740929A28")]
	public interface IDbmlsync
	{
		/// <summary>
		/// The command line is marshalled as a BSTR.
		/// </summary>
		[DispId(1)]
		void Run([In][MarshalAs(UnmanagedType.BStr)] string cmdLine);
		[DispId(3)]
		void Stop();
	}

	/// <summary>
	/// Dispatch-only, so the component raises each event through IDispatch by DispId; a sink's
	/// DispIds must match these numbers, and method order does not matter.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[Guid("3BAE2D08-CC29-440F-8E39-985DDD0724DC")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface _IDbmlsyncEvents
	{
		[DispId(1)]
		void Message([In][ComAliasName("DbmlsyncCOM.MessageClass")] MessageClass msgClass, [In] int msgId, [In][MarshalAs(UnmanagedType.BStr)] string msg);
		[DispId(2)]
		void SetTitle([In][MarshalAs(UnmanagedType.BStr)] string title);
		[DispId(3)]
		void ProgressMessage([In][MarshalAs(UnmanagedType.BStr)] string msg);
		[DispId(4)]
		void ProgressIndex([In] int index, [In] int max);
		[DispId(5)]
		void BeginSynchronization([In][MarshalAs(UnmanagedType.BStr)] string userName, [In][MarshalAs(UnmanagedType.BStr)] string pubNames);
		[DispId(6)]
		void BeginLogScan([In] bool rescanLog);
		[DispId(7)]
		void EndLogScan();
		[DispId(8)]
		void ConnectMobilink();
		[DispId(9)]
		void DisconnectMobilink();
		[DispId(10)]
		void BeginUpload();
		[DispId(11)]
		void EndUpload();
		[DispId(12)]
		void WaitingForUploadAck();
		[DispId(13)]
		void UploadAck([In][ComAliasName("DbmlsyncCOM.UploadAckStatus")] UploadAckStatus status);
		[DispId(14)]
		void BeginDownload();
		[DispId(15)]
		void EndDownload([In] int upsertRows, [In] int deleteRows);
		/// <summary>
		/// restart is passed by reference, so a value the sink sets is returned to the component.
		/// </summary>
		[DispId(16)]
		void EndSynchronization([In] int ExitCode, ref bool restart);
		/// <summary>
		/// The row is handed over as a COM interface pointer whose columns are read through
		/// IRowTransferData.
		/// </summary>
		[DispId(17)]
		void UploadRow([In][MarshalAs(UnmanagedType.Interface)] IRowTransferData rowData);
		[DispId(18)]
		void DownloadRow([In][MarshalAs(UnmanagedType.Interface)] IRowTransferData rowData);
		[DispId(19)]
		void DoneExecution();
	}

	/// <summary>
	/// Each delegate mirrors one event method's parameters and is hidden from COM, so it is used
	/// only by managed subscribers.
	/// </summary>
	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_BeginDownloadEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_BeginLogScanEventHandler([In] bool rescanLog);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_BeginSynchronizationEventHandler([In][MarshalAs(UnmanagedType.BStr)] string userName, [In][MarshalAs(UnmanagedType.BStr)] string pubNames);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_BeginUploadEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_ConnectMobilinkEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_DisconnectMobilinkEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_DoneExecutionEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_DownloadRowEventHandler([In][MarshalAs(UnmanagedType.Interface)] IRowTransferData rowData);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_EndDownloadEventHandler([In] int upsertRows, [In] int deleteRows);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_EndLogScanEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_EndSynchronizationEventHandler([In] int ExitCode, out bool restart);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_EndUploadEventHandler();

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_MessageEventHandler([In][ComAliasName("DbmlsyncCOM.MessageClass")] MessageClass msgClass, [In] int msgId, [In][MarshalAs(UnmanagedType.BStr)] string msg);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_ProgressIndexEventHandler([In] int index, [In] int max);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_ProgressMessageEventHandler([In][MarshalAs(UnmanagedType.BStr)] string msg);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_SetTitleEventHandler([In][MarshalAs(UnmanagedType.BStr)] string title);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_UploadAckEventHandler([In][ComAliasName("DbmlsyncCOM.UploadAckStatus")] UploadAckStatus status);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_UploadRowEventHandler([In][MarshalAs(UnmanagedType.Interface)] IRowTransferData rowData);

	[ComVisible(false)]
	public delegate void _IDbmlsyncEvents_WaitingForUploadAckEventHandler();

	/// <summary>
	/// Dispatch interface describing one row in an UploadRow or DownloadRow event.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[Guid("81E9E29A-6321-4975-964F-9F2D8318FAD8")]
	public interface IRowTransferData
	{
		[DispId(1)]
		[ComAliasName("DbmlsyncCOM.RowEventOp")]
		RowEventOp RowOperation
		{
			[return: ComAliasName("DbmlsyncCOM.RowEventOp")]
			get;
		}
		[DispId(2)]
		string TableName
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
		/// <summary>
		/// IndexerName compiles this C# indexer as a property named ColumnName, so COM clients call
		/// it as ColumnName(index).
		/// </summary>
		[DispId(3)]
		[IndexerName("ColumnName")]
		string this[[In] int index]
		{
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
		/// <summary>
		/// SpecialName marks this as a property accessor, and the object result is marshalled as a
		/// VARIANT, so the value's runtime type depends on the column.
		/// </summary>
		[SpecialName]
		[return: MarshalAs(UnmanagedType.Struct)]
		object get_ColumnValue([In] int index);
		[DispId(5)]
		int ColumnCount
		{
			get;
		}
		
	}

	/// <summary>
	/// The events of _IDbmlsyncEvents that are handled here; for a COM object they are added and
	/// removed through _IDbmlsyncEvents_EventProvider.
	/// </summary>
	[ComEventInterface(typeof(_IDbmlsyncEvents), typeof(_IDbmlsyncEvents_EventProvider))]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ComVisible(false)]
	public interface _IDbmlsyncEvents_Event
	{
		/// <summary>
		/// These two are the only events subscribable through this interface; the other event
		/// methods of _IDbmlsyncEvents have no managed event here.
		/// </summary>
		event _IDbmlsyncEvents_UploadRowEventHandler UploadRow;
		event _IDbmlsyncEvents_MessageEventHandler Message;
	}

	/// <summary>
	/// Coclass interface of DbmlsyncClass, the sync component without a window.
	/// </summary>
	public interface Dbmlsync : IDbmlsync, _IDbmlsyncEvents_Event
	{
	}

	/// <summary>
	/// Coclass interface of DbmlsyncGUIClass, the sync control; Path is the folder that holds the
	/// sync client, and each flag must be on before Run for its events to be raised.
	/// </summary>
	public interface DbmlsyncGUI : IDbmlsync, _IDbmlsyncEvents_Event
	{
		string Path { get; set; }
		bool UploadEventsEnabled { get; set; }
		bool ErrorMessageEnabled { get; set; }
		bool WarningMessageEnabled { get; set; }
		bool InfoMessageEnabled { get; set; }
	}
	#endregion

	#region CoClasses

	/// <summary>
	/// ComImport with this Guid makes a new DbmlsyncClass create the COM object by its class ID
	/// instead of running managed code.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[Guid("8D203C2B-DA18-4273-9373-4949E4135C8B")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComSourceInterfaces("DbmlsyncCOM._IDbmlsyncEvents\0\0")]
	[ComImport]
	public class DbmlsyncClass : IDbmlsync, Dbmlsync, _IDbmlsyncEvents_Event
	{
		/// <summary>
		/// InternalCall on an extern method means there is no managed body; the runtime forwards
		/// the call to the COM object.
		/// </summary>
		[DispId(1)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Run([In][MarshalAs(UnmanagedType.BStr)] string cmdLine);

		[DispId(3)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Stop();

		/// <summary>
		/// Adding or removing a handler goes through the runtime's COM event support, which
		/// connects a sink to the object's source interface.
		/// </summary>
		public virtual extern event _IDbmlsyncEvents_UploadRowEventHandler UploadRow;

		public virtual extern event _IDbmlsyncEvents_MessageEventHandler Message;
	}

	/// <summary>
	/// Window-hosting variant, created by its own class ID and exposing the same events.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[Guid("C7E4CC97-2488-484B-9E42-08C6BEB7B79A")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComSourceInterfaces("DbmlsyncCOM._IDbmlsyncEvents\0\0")]
	[ComImport]
	public class DbmlsyncGUIClass : IDbmlsync, DbmlsyncGUI, _IDbmlsyncEvents_Event
	{
		[DispId(1)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Run([In][MarshalAs(UnmanagedType.BStr)] string cmdLine);

		[DispId(3)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Stop();

		public virtual extern event _IDbmlsyncEvents_UploadRowEventHandler UploadRow;

		public virtual extern event _IDbmlsyncEvents_MessageEventHandler Message;

		/// <summary>
		/// Each property is read and written on the COM object itself, not in a managed field.
		/// </summary>
		public virtual extern string Path { get; set; }

		/// <summary>
		/// With the flag off, UploadRow handlers attached to this control are not raised.
		/// </summary>
		public virtual extern bool UploadEventsEnabled { get; set; }

		public virtual extern bool ErrorMessageEnabled { get; set; }

		public virtual extern bool WarningMessageEnabled { get; set; }

		public virtual extern bool InfoMessageEnabled { get; set; }
	}
	#endregion
}

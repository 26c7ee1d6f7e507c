/*
 * Bridges COM connection-point events from a synchronization source object to .NET delegates. The
 * sink class implements the _IDbmlsyncEvents callback interface and forwards each incoming call to
 * the matching delegate field, doing nothing when that field is null. The event provider turns
 * each added handler into a new sink holding just that delegate and advises it on the source
 * object's connection point. It keeps the sink in a list together with the cookie the connection
 * point returned. Removing a handler finds the first sink holding an equal delegate, unadvises it
 * by that cookie and drops it from the list, all under a lock on that list.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace DbmlsyncCOM
{
    /// <summary>
    /// COM reaches this class only through the interfaces it implements, because
    /// ClassInterfaceType.None generates no class interface. The provider sets one delegate field
    /// per sink, so for any one sink every method but one does nothing.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _IDbmlsyncEvents_SinkHelper : _IDbmlsyncEvents
    {
        public _IDbmlsyncEvents_DoneExecutionEventHandler m_DoneExecutionDelegate;

        public _IDbmlsyncEvents_DownloadRowEventHandler m_DownloadRowDelegate;

        public _IDbmlsyncEvents_UploadRowEventHandler m_UploadRowDelegate;

        public _IDbmlsyncEvents_EndSynchronizationEventHandler m_EndSynchronizationDelegate;

        public _IDbmlsyncEvents_EndDownloadEventHandler m_EndDownloadDelegate;

        public _IDbmlsyncEvents_BeginDownloadEventHandler m_BeginDownloadDelegate;

        public _IDbmlsyncEvents_UploadAckEventHandler m_UploadAckDelegate;

        public _IDbmlsyncEvents_WaitingForUploadAckEventHandler m_WaitingForUploadAckDelegate;

        public _IDbmlsyncEvents_EndUploadEventHandler m_EndUploadDelegate;

        public _IDbmlsyncEvents_BeginUploadEventHandler m_BeginUploadDelegate;

        public _IDbmlsyncEvents_DisconnectMobilinkEventHandler m_DisconnectMobilinkDelegate;

        public _IDbmlsyncEvents_ConnectMobilinkEventHandler m_ConnectMobilinkDelegate;

        public _IDbmlsyncEvents_EndLogScanEventHandler m_EndLogScanDelegate;

        public _IDbmlsyncEvents_BeginLogScanEventHandler m_BeginLogScanDelegate;

        public _IDbmlsyncEvents_BeginSynchronizationEventHandler m_BeginSynchronizationDelegate;

        public _IDbmlsyncEvents_ProgressIndexEventHandler m_ProgressIndexDelegate;

        public _IDbmlsyncEvents_ProgressMessageEventHandler m_ProgressMessageDelegate;

        public _IDbmlsyncEvents_SetTitleEventHandler m_SetTitleDelegate;

        public _IDbmlsyncEvents_MessageEventHandler m_MessageDelegate;

        /// <summary>
        /// Cookie returned by IConnectionPoint.Advise for this sink. The provider passes it back to
        /// Unadvise to end exactly this sink's connection; it is zero until the sink is advised.
        /// </summary>
        public int m_dwCookie;

        public void DoneExecution()
        {
            if (m_DoneExecutionDelegate != null)
            {
                m_DoneExecutionDelegate();
                return;
            }
        }

        public void DownloadRow(IRowTransferData rowData)
        {
            if (m_DownloadRowDelegate != null)
            {
                m_DownloadRowDelegate(rowData);
                return;
            }
        }

        public void UploadRow(IRowTransferData rowData)
        {
            if (m_UploadRowDelegate != null)
            {
                m_UploadRowDelegate(rowData);
                return;
            }
        }

        /// <summary>
        /// restart is handed on as an out argument, so an attached delegate must assign it, and
        /// that value replaces the one the COM caller sent. With no delegate, the caller's value is
        /// left unchanged.
        /// </summary>
        public void EndSynchronization(int exitCode, ref bool restart)
        {
            if (m_EndSynchronizationDelegate != null)
            {
                m_EndSynchronizationDelegate(exitCode, out restart);
                return;
            }
        }

        public void EndDownload(int upsertRows, int deleteRows)
        {
            if (m_EndDownloadDelegate != null)
            {
                m_EndDownloadDelegate(upsertRows, deleteRows);
                return;
            }
        }

        public void BeginDownload()
        {
            if (m_BeginDownloadDelegate != null)
            {
                m_BeginDownloadDelegate();
                return;
            }
        }

        public void UploadAck(UploadAckStatus status)
        {
            if (m_UploadAckDelegate != null)
            {
                m_UploadAckDelegate(status);
                return;
            }
        }

        public void WaitingForUploadAck()
        {
            if (m_WaitingForUploadAckDelegate != null)
            {
                m_WaitingForUploadAckDelegate();
                return;
            }
        }

        public void EndUpload()
        {
            if (m_EndUploadDelegate != null)
            {
                m_EndUploadDelegate();
                return;
            }
        }

        public void BeginUpload()
        {
            if (m_BeginUploadDelegate != null)
            {
                m_BeginUploadDelegate();
                return;
            }
        }

        public void DisconnectMobilink()
        {
            if (m_DisconnectMobilinkDelegate != null)
            {
                m_DisconnectMobilinkDelegate();
                return;
            }
        }

        public void ConnectMobilink()
        {
            if (m_ConnectMobilinkDelegate != null)
            {
                m_ConnectMobilinkDelegate();
                return;
            }
        }

        public void EndLogScan()
        {
            if (m_EndLogScanDelegate != null)
            {
                m_EndLogScanDelegate();
                return;
            }
        }

        public void BeginLogScan(bool rescanLog)
        {
            if (m_BeginLogScanDelegate != null)
            {
                m_BeginLogScanDelegate(rescanLog);
                return;
            }
        }

        public void BeginSynchronization(string userName, string publicationNames)
        {
            if (m_BeginSynchronizationDelegate != null)
            {
                m_BeginSynchronizationDelegate(userName, publicationNames);
                return;
            }
        }

        public void ProgressIndex(int index, int max)
        {
            if (m_ProgressIndexDelegate != null)
            {
                m_ProgressIndexDelegate(index, max);
                return;
            }
        }

        public void ProgressMessage(string text)
        {
            if (m_ProgressMessageDelegate != null)
            {
                m_ProgressMessageDelegate(text);
                return;
            }
        }

        public void SetTitle(string title)
        {
            if (m_SetTitleDelegate != null)
            {
                m_SetTitleDelegate(title);
                return;
            }
        }

        public void Message(MessageClass messageClass, int messageId, string text)
        {
            if (m_MessageDelegate != null)
            {
                m_MessageDelegate(messageClass, messageId, text);
                return;
            }
        }

        /// <summary>
        /// Internal, so sinks are created only within this assembly. The provider's object
        /// initializers set one delegate after this body runs; the null and zero assignments only
        /// repeat the field defaults.
        /// </summary>
        internal _IDbmlsyncEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_DoneExecutionDelegate = null;
            m_DownloadRowDelegate = null;
            m_UploadRowDelegate = null;
            m_EndSynchronizationDelegate = null;
            m_EndDownloadDelegate = null;
            m_BeginDownloadDelegate = null;
            m_UploadAckDelegate = null;
            m_WaitingForUploadAckDelegate = null;
            m_EndUploadDelegate = null;
            m_BeginUploadDelegate = null;
            m_DisconnectMobilinkDelegate = null;
            m_ConnectMobilinkDelegate = null;
            m_EndLogScanDelegate = null;
            m_BeginLogScanDelegate = null;
            m_BeginSynchronizationDelegate = null;
            m_ProgressIndexDelegate = null;
            m_ProgressMessageDelegate = null;
            m_SetTitleDelegate = null;
            m_MessageDelegate = null;
        }
    }

    /// <summary>
    /// Puts the _IDbmlsyncEvents connection point of a COM object behind _IDbmlsyncEvents_Event:
    /// each handler added gets a sink of its own, advised on that connection point, and a handler
    /// removed ends its sink's connection with the cookie kept in m_dwCookie.
    /// </summary>
    public sealed class _IDbmlsyncEvents_EventProvider : _IDbmlsyncEvents_Event
    {
        private readonly IConnectionPointContainer m_ConnectionPointContainer;

        /// <summary>
        /// Looked up lazily on the first Advise and reused after that. It is null until a handler
        /// is added and non-null whenever the list holds a sink, which Unadvise relies on when it
        /// calls through it without a check.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Every sink currently advised, in the order added. It also serves as the lock object, so
        /// the lookup, the advise or unadvise and the list change happen as one step per call.
        /// </summary>
        private readonly List<_IDbmlsyncEvents_SinkHelper> m_aEventSinkHelpers = new List<_IDbmlsyncEvents_SinkHelper>();

        public _IDbmlsyncEvents_EventProvider(object source)
        {
            // The cast throws InvalidCastException when the source does not implement
            // IConnectionPointContainer, so a bad source fails here rather than at the first
            // subscription.
            m_ConnectionPointContainer = (IConnectionPointContainer)source;
        }

        private void Advise(_IDbmlsyncEvents_SinkHelper sink)
        {
            lock (m_aEventSinkHelpers)
            {
                // If FindConnectionPoint throws, the field stays null and the next Advise tries
                // the lookup again.
                if (m_ConnectionPoint == null)
                {
                    Guid iid = typeof(_IDbmlsyncEvents).GUID;
                    m_ConnectionPointContainer.FindConnectionPoint(ref iid, out m_ConnectionPoint);
                }
                // The cookie is written straight into the sink before it is listed. If Advise
                // throws, the sink is never added, so the list holds only connected sinks.
                m_ConnectionPoint.Advise(sink, out sink.m_dwCookie);
                m_aEventSinkHelpers.Add(sink);
            }
        }

        private void Unadvise(Predicate<_IDbmlsyncEvents_SinkHelper> handles)
        {
            lock (m_aEventSinkHelpers)
            {
                // FindIndex returns only the first match. A handler added twice has two sinks, and
                // each remove ends just one of them; for example, add h, add h, remove h leaves
                // one sink calling h.
                int index = m_aEventSinkHelpers.FindIndex(handles);
                if (index < 0)
                {
                    // Removing a handler that was never added, or was already removed, silently
                    // does nothing.
                    return;
                }
                // Unadvise runs before RemoveAt, so if it throws, the sink stays listed and a
                // later remove can try again.
                m_ConnectionPoint.Unadvise(m_aEventSinkHelpers[index].m_dwCookie);
                m_aEventSinkHelpers.RemoveAt(index);
            }
        }

        public event _IDbmlsyncEvents_UploadRowEventHandler UploadRow
        {
            add { Advise(new _IDbmlsyncEvents_SinkHelper { m_UploadRowDelegate = value }); }
            // Delegate == compares target and method, so a newly built delegate for the same
            // method on the same object still matches the sink made on add.
            remove { Unadvise(sink => sink.m_UploadRowDelegate == value); }
        }

        public event _IDbmlsyncEvents_MessageEventHandler Message
        {
            // Follows the same pattern as UploadRow: one sink and one connection per added
            // handler, so N added handlers mean N separate callbacks from the source for each
            // message.
            add { Advise(new _IDbmlsyncEvents_SinkHelper { m_MessageDelegate = value }); }
            remove { Unadvise(sink => sink.m_MessageDelegate == value); }
        }
    }
}

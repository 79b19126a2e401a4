/*
 * Bridges a COM connection point to .NET delegates for two events, Nfy and Nfy_Edit_Tmpl_MnuID.
 * The constructor keeps the source object as an IConnectionPointContainer. The first add call runs
 * Init, which finds the connection point for a fixed interface ID and creates the helper list.
 * Each add advises a new sink helper and stores the returned cookie with the delegate, and each
 * remove unadvises the first helper holding an equal delegate. Both events share one list and one
 * connection point, and every add and remove locks on this instance.
 */
using System;
using System.Threading;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace cyrilin
{
    internal sealed partial class IContrEvents_EventProvider : IContrEvents_Event, IDisposable
    {
        public IContrEvents_EventProvider(Object container)
        {
            // The cast throws InvalidCastException if the object does not implement
            // IConnectionPointContainer.
            m_ConnectionPointContainer = (IConnectionPointContainer) container;
        }

        public void Dispose()
        {
            // Runs the Finalize cleanup, then tells the GC not to finalize this object again.
            Finalize();
            System.GC.SuppressFinalize(this);
        }

        private void Init()
        {
            IConnectionPoint tmpConnectionPoint = null;
            Guid tmpIID = new Guid(new byte[] { 0xff, 0x7f, 0x46, 0x2f, 0x07, 0xb8, 0x82, 0x42, 0x93, 0x09, 0x1d, 0x8c, 0x15, 0xc3, 0xd8, 0x0d });
            // The interface ID is a fixed 16-byte GUID, and the connection point found for it
            // serves both events.
            m_ConnectionPointContainer.FindConnectionPoint(ref tmpIID, out tmpConnectionPoint);
            m_ConnectionPoint = tmpConnectionPoint;
            m_aEventSinkHelpers = new ArrayList();
        }

        public void add_Nfy(IContrEvents_NfyEventHandler eventDelegate)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                // Init runs on the first add, and again after the last remove has reset both
                // fields to null, so the list and the connection point are always recreated
                // together.
                if (m_ConnectionPoint == null) { Init(); }
                IContrEvents_SinkHelper eventSinkHelper = new IContrEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_NfyDelegate = eventDelegate;
                // Adding the same delegate twice gives two advised sinks, and each remove call
                // drops only one of them.
                m_aEventSinkHelpers.Add(eventSinkHelper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void remove_Nfy(IContrEvents_NfyEventHandler eventDelegate)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (m_aEventSinkHelpers != null)
                {
                    // The count is taken before any removal, so a value of 1 means the list is
                    // about to become empty. For example, with one Nfy helper and one
                    // Nfy_Edit_Tmpl_MnuID helper the count is 2, so the connection point stays.
                    int eventCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < eventCount; i++)
                    {
                        IContrEvents_SinkHelper eventSinkHelper = (IContrEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Delegate Equals matches on target and method. Helpers registered for the
                        // other event have null here and are skipped.
                        if (eventSinkHelper.m_NfyDelegate != null && eventSinkHelper.m_NfyDelegate.Equals(eventDelegate))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            if (eventCount == 1)
                            {
                                // Releasing the last sink also releases the connection point, so a
                                // later add must look it up again through Init.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Stops after the first match, so the loop never reads past the
                            // shortened list.
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void add_Nfy_Edit_Tmpl_MnuID(IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler eventDelegate)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (m_ConnectionPoint == null) { Init(); }
                IContrEvents_SinkHelper eventSinkHelper = new IContrEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSinkHelper, out cookie);
                eventSinkHelper.m_dwCookie = cookie;
                eventSinkHelper.m_Nfy_Edit_Tmpl_MnuIDDelegate = eventDelegate;
                m_aEventSinkHelpers.Add(eventSinkHelper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void remove_Nfy_Edit_Tmpl_MnuID(IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler eventDelegate)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (m_aEventSinkHelpers != null)
                {
                    int eventCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < eventCount; i++)
                    {
                        IContrEvents_SinkHelper eventSinkHelper = (IContrEvents_SinkHelper)m_aEventSinkHelpers[i];
                        if (eventSinkHelper.m_Nfy_Edit_Tmpl_MnuIDDelegate != null && eventSinkHelper.m_Nfy_Edit_Tmpl_MnuIDDelegate.Equals(eventDelegate))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                            // The list is shared, so removing the last helper of either event
                            // releases the connection point.
                            if (eventCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Set once by the constructor and used by Init to look up the connection point.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds sink helpers for both events. It is null before the first add and after the last
        /// remove.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means Init has not run since the last helper was removed.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
    }
}

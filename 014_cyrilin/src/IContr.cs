using System.Runtime.InteropServices;
using System.Threading;

namespace cyrilin
{
    /// <summary>
    /// The A2A document-template controller: template merge, template editor panel and its menu.
    /// </summary>
    public interface IContr
    {
        bool TestMode { get; set; }
        void Init(string a_Pj, string a_KdID, string a_DbServer, string a_DbName = "", int a_hWnd = 0);
        void Process(object a_params);
        bool Sync_Merge_Call(string a_tmpl, string a_ctrl_params, object a_params);
        object Sync_Merge_Result { get; }
        void Sync_Release();
        void Sync_Cancel();
        void Sync_Edit_Tmpl();
        void Sync_Edit_Tmpl_Init(string a_tmpl, object a_params);
        bool Sync_Query_Tmpl(string a_kind, ref string ret_tmpl, ref string a_ctrl_params);
        bool Sync_Edit_Tmpl_Do(int a_ID, ref string a_ctrl_params);
        bool Sync_Edit_Tmpl_Menu(int a_hWnd, int a_xPos, int a_yPos);
        void EdPan_Init(int a_hWnd);
        void EdPan_Close();
        void EdPan_SizeChanged();
    }

    /// <summary>A notification of the controller: a key and its parameters.</summary>
    public delegate void IContrEvents_NfyEventHandler(string key, object notify_params);

    /// <summary>The id of the entry chosen in the template editor's menu.</summary>
    public delegate void IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler(int mnuID);

    /// <summary>
    /// The controller's events as the connection-point provider adds and removes them.
    /// </summary>
    public interface IContrEvents_Event
    {
        void add_Nfy(IContrEvents_NfyEventHandler eventDelegate);
        void remove_Nfy(IContrEvents_NfyEventHandler eventDelegate);
        void add_Nfy_Edit_Tmpl_MnuID(IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler eventDelegate);
        void remove_Nfy_Edit_Tmpl_MnuID(IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler eventDelegate);
    }

    /// <summary>
    /// The sink advised at the connection point: calls the one delegate it holds.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class IContrEvents_SinkHelper
    {
        public int m_dwCookie;
        public IContrEvents_NfyEventHandler m_NfyDelegate;
        public IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler m_Nfy_Edit_Tmpl_MnuIDDelegate;

        public void Nfy(string key, object notify_params)
        {
            m_NfyDelegate?.Invoke(key, notify_params);
        }

        public void Nfy_Edit_Tmpl_MnuID(int mnuID)
        {
            m_Nfy_Edit_Tmpl_MnuIDDelegate?.Invoke(mnuID);
        }
    }

    internal sealed partial class IContrEvents_EventProvider
    {
        /// <summary>
        /// Unadvises every sink still connected and releases the connection point.
        /// </summary>
        public void Finalize()
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (m_ConnectionPoint != null)
                {
                    foreach (IContrEvents_SinkHelper eventSinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                    Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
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
    }
}

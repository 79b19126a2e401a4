// Stand-in for the A2A document-template controller cyrilin.Contr, a COM server that does not exist here.
// It keeps what it is told and raises the controller's notifications; it holds no templates, so it merges,
// offers and edits none, and its template editor menu has no entries to choose.
namespace cyrilin
{
    public class Contr : IContr
    {
        public event IContrEvents_NfyEventHandler Nfy;
        public event IContrEvents_Nfy_Edit_Tmpl_MnuIDEventHandler Nfy_Edit_Tmpl_MnuID;

        public bool TestMode { get; set; }
        public object Sync_Merge_Result { get; private set; }

        public void Init(string a_Pj, string a_KdID, string a_DbServer, string a_DbName = "", int a_hWnd = 0) { }

        // Every command is acknowledged with a notification keyed by the command, carrying its parameters.
        public void Process(object a_params)
        {
            string cmd = null;
            foreach (object item in (object[])a_params)
                if (item is object[] pair && "cmd".Equals(pair[0])) cmd = pair[1] as string;
            Nfy?.Invoke(cmd, a_params);
        }

        // No template is held, so nothing is merged and there is no progress to report.
        public bool Sync_Merge_Call(string a_tmpl, string a_ctrl_params, object a_params)
        {
            Sync_Merge_Result = null;
            return false;
        }

        public void Sync_Release() => Sync_Merge_Result = null;
        public void Sync_Cancel() { }
        public void Sync_Edit_Tmpl() { }
        public void Sync_Edit_Tmpl_Init(string a_tmpl, object a_params) { }
        public bool Sync_Query_Tmpl(string a_kind, ref string ret_tmpl, ref string a_ctrl_params) => false;

        // A chosen menu entry is reported first, then carried out; with no entries none is chosen.
        public bool Sync_Edit_Tmpl_Menu(int a_hWnd, int a_xPos, int a_yPos) => false;
        public bool Sync_Edit_Tmpl_Do(int a_ID, ref string a_ctrl_params) => false;

        public void EdPan_Init(int a_hWnd) { }
        public void EdPan_Close() { }
        public void EdPan_SizeChanged() { }
    }
}

''' <summary>
''' Declares a controller that a host configures through Init and then drives through Process and
''' the Sync_ members, which merge and edit templates. The controller reports back through two
''' events: Nfy, which carries a string key and an untyped payload, and Nfy_Edit_Tmpl_MnuID, which
''' carries an integer menu ID.
''' </summary>
Friend Interface IA2AController

    Delegate Sub NfyEventHandler(ByVal key As String, ByVal notify_params As Object)
    Delegate Sub Nfy_Edit_Tmpl_MnuIDEventHandler(ByVal mnuID As Integer)
    Event Nfy As NfyEventHandler
    Event Nfy_Edit_Tmpl_MnuID As Nfy_Edit_Tmpl_MnuIDEventHandler
    Property TestMode() As Boolean
    ReadOnly Property Sync_Merge_Result() As Object

    Sub Init(ByVal a_Pj As String, ByVal a_KdID As String, ByVal a_DbServer As String, Optional ByVal a_DbName As String = "", Optional ByVal a_hWnd As Integer = 0)
    Sub Process(ByVal a_params As Object)
    Sub Sync_Release()


    Sub EdPan_Init(ByVal v As Integer)
    Sub EdPan_SizeChanged()
    Function EdPan_Close() As Boolean


    Sub Sync_Cancel()
    Function Sync_Merge_Call(ByVal a_tmpl As String, ByVal a_ctrl_params As String, ByVal a_params As Object) As Boolean
    Sub Sync_Edit_Tmpl()
    Function Sync_Edit_Tmpl_Init(ByVal a_tmpl As String, ByVal a_params As Object) As Boolean

    ''' <summary>
    ''' ret_tmpl and a_ctrl_params are ByRef, so the chosen template and its control parameters come
    ''' back to the caller along with the Boolean result.
    ''' </summary>
    Function Sync_Query_Tmpl(ByVal a_kind As String, ByRef ret_tmpl As String, ByRef a_ctrl_params As String) As Boolean
    Function Sync_Edit_Tmpl_Do(ByVal a_ID As Integer, ByRef a_ctrl_params As String) As Boolean
    Function Sync_Edit_Tmpl_Menu(ByVal a_hWnd As Integer, Optional ByVal a_xPos As Integer = 0, Optional ByVal a_yPos As Integer = 0) As Boolean
End Interface

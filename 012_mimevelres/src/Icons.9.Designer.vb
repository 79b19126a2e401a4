Partial Public Module Icons

    Public ReadOnly Property ticketnew_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ticketnew_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property tif_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tif_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property timeplanner_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("timeplanner_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property timeplanner_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("timeplanner_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property timeplanner_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("timeplanner_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property timeplanner_dist_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("timeplanner_dist_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property timeplanner_dist_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("timeplanner_dist_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property timeplanner_dist_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("timeplanner_dist_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property toggle_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("toggle_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property tools_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tools_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property tools_24() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tools_24", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property tracer_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tracer_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transaction_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transaction_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transaction_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transaction_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transaction_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transaction_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transactions_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transactions_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transactionsexport_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transactionsexport_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transactionsglobal_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transactionsglobal_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transfertype_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transfertype_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transfertype_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transfertype_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transfertype_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transfertype_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property translate_code_disabling_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("translate_code_disabling_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property translate_code_disabling_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("translate_code_disabling_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property translate_code_enabling_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("translate_code_enabling_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property translate_code_enabling_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("translate_code_enabling_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transparencyregister_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transparencyregister_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transparencyregister_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transparencyregister_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transparencyregister_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transparencyregister_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transparent_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transparent_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property transparent_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("transparent_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property trash_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("trash_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property trash_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("trash_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property trash_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("trash_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property uhr_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("uhr_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property ui_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ui_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property ui_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ui_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property ui_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ui_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property unfilter_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("unfilter_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property unfilter_24() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("unfilter_24", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property unknown_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("unknown_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property unpark_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("unpark_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property unpark_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("unpark_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property unpark_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("unpark_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property update_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("update_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property update_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("update_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property user_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("user_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property user_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("user_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property users_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("users_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property users_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("users_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property users_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("users_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property userspecial_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("userspecial_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property values_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("values_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property versioncontrol_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("versioncontrol_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property versioncontrol_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("versioncontrol_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property versioncontrol_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("versioncontrol_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property vorwaerts_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("vorwaerts_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wahrscheinlichkeiten_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wahrscheinlichkeiten_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wahrscheinlichkeiten_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wahrscheinlichkeiten_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wahrscheinlichkeiten_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wahrscheinlichkeiten_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wait() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wait", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wait_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wait_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wait_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wait_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property warning_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("warning_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property warning_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("warning_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property Webcam_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Webcam_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property Webcam_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Webcam_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property webhook_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("webhook_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property webhook_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("webhook_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property webhook_64() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("webhook_64", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property WiedervorlageHistorie() As Global.System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("WiedervorlageHistorie", resourceCulture)
            Return CType(obj, Global.System.Drawing.Icon)
        End Get
    End Property

    Public ReadOnly Property wiedervorlageliste_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wiedervorlageliste_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wiedervorlageliste_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wiedervorlageliste_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property wiedervorlageliste_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("wiedervorlageliste_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property word_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("word_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property word_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("word_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property workflow_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("workflow_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property workflowstart_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("workflowstart_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property workflowstart_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("workflowstart_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property world_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("world_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property world_24() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("world_24", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property world_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("world_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property world_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("world_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property writedocument_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("writedocument_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property writedocument_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("writedocument_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property writedocument_48() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("writedocument_48", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property writemail_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("writemail_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property writemail_32() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("writemail_32", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property xls_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("xls_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property

    Public ReadOnly Property zip_16() As Global.System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("zip_16", resourceCulture)
            Return CType(obj, Global.System.Drawing.Bitmap)
        End Get
    End Property
End Module

'''<summary>
'''Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
Partial Public Module Icons

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungkurseholen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungkurseholen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungkurseholen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungkurseholen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungkurseholen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungkurseholen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungloeschen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungloeschen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungloeschen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungloeschen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungloeschen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungloeschen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachricht_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachricht_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachricht_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachricht_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachricht_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachricht_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachricht2_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachricht2_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachricht2_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachricht2_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachricht2_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachricht2_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachrichtfehler_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachrichtfehler_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachrichtfehler_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachrichtfehler_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungnachrichtfehler_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungnachrichtfehler_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungoeffnen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungoeffnen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungoeffnen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungoeffnen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungoeffnen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungoeffnen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungsart_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungsart_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungsart_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungsart_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungsart_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungsart_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungstorno_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungstorno_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungstorno_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungstorno_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungstorno_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungstorno_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungupload_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungupload_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungupload_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungupload_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungupload_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungupload_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungwerteabfragen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungwerteabfragen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungwerteabfragen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungwerteabfragen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungwerteabfragen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungwerteabfragen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property minus2_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("minus2_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property minus2_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("minus2_24", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mitarbeiter_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mitarbeiter_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property moneylaundering_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("moneylaundering_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property moneylaundering_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("moneylaundering_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property navback_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("navback_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property navback_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("navback_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property navback_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("navback_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property new_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("new_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property nopic() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("nopic", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property notification_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("notification_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property notification_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("notification_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property notification_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("notification_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property objekte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("objekte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property objekte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("objekte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property objekte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("objekte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property observe_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("observe_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property observe_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("observe_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property observe_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("observe_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property observeactive_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("observeactive_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property observeactive_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("observeactive_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property observeactive_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("observeactive_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_black_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_black_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_black_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_black_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_black_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_black_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_grey_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_grey_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_grey_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_grey_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ok_grey_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ok_grey_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property open_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("open_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property openinmailsoftware_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("openinmailsoftware_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property openpositions_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("openpositions_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property opos_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("opos_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property opos_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("opos_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property opos_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("opos_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property optimize_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("optimize_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property optimize_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("optimize_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property others_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("others_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property others_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("others_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay_add_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay_add_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay_add_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay_add_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay_add_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay_add_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay_delete_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay_delete_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay_delete_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay_delete_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay_delete_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay_delete_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay1_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay1_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay2_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay2_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay3_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay3_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay4_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay4_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay5_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay5_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay6_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay6_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay7_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay7_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay8_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay8_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay9_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay9_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property overlay9more_30() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("overlay9more_30", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property park_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("park_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property park_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("park_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property park_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("park_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property password_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("password_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property password_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("password_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property password_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("password_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property payments_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("payments_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property pdf_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("pdf_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property pdf_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("pdf_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property pdf_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("pdf_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property pdf_uploaded_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("pdf_uploaded_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property percentages_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("percentages_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property percentages_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("percentages_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property percentages_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("percentages_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property phasen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("phasen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property phasen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("phasen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property phasen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("phasen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property phone_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("phone_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property phone_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("phone_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property phone_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("phone_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property piechart_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("piechart_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property piechart_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("piechart_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property piechart_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("piechart_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property planaktualisieren_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planaktualisieren_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property planaktualisieren_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planaktualisieren_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property planaktualisieren_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planaktualisieren_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property plananlass_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plananlass_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property plananlass_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plananlass_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property plananlass_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plananlass_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property planaufbau_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planaufbau_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property planaufbau_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planaufbau_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property planaufbau_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planaufbau_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
End Module

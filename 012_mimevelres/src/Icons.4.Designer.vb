Option Strict On
Option Explicit On


Partial Public Module Icons
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property globe_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("globe_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gold_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gold_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gold_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gold_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property group_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("group_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property haken_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("haken_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property heritage_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("heritage_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property heritage_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("heritage_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property hierarchy_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("hierarchy_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property hierarchy_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("hierarchy_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property hierarchy_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("hierarchy_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ictagreement_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ictagreement_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ictagreement_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ictagreement_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ictagreement_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ictagreement_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property identifiaction_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("identifiaction_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property identification_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("identification_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property identification_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("identification_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ignore_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ignore_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ignore_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ignore_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ignore_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ignore_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property import_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("import_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property import_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("import_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property import_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("import_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property import_email_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("import_email_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property importdata_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("importdata_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property importdata_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("importdata_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property infinity_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("infinity_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property infinity_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("infinity_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property infinity_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("infinity_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property info_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("info_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property info_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("info_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property Info_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Info_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property journal_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("journal_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property jpg_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("jpg_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Icon ähnlich wie (Symbol).
    '''</summary>
    Public ReadOnly Property kanban() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("kanban", resourceCulture)
            Return CType(obj,System.Drawing.Icon)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property kanban_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("kanban_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property kanban_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("kanban_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property kanban_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("kanban_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property katalog_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("katalog_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property katalog_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("katalog_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property katalog_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("katalog_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property keys_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("keys_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property keys_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("keys_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property keys_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("keys_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Icon ähnlich wie (Symbol).
    '''</summary>
    Public ReadOnly Property kist() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("kist", resourceCulture)
            Return CType(obj,System.Drawing.Icon)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property language_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("language_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property language_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("language_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property language_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("language_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property license_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("license_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property license_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("license_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property licenseconditions_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("licenseconditions_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lifesaver_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lifesaver_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lifesaver_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lifesaver_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lifesaver_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lifesaver_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property list_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("list_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property liste_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("liste_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property listentries_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("listentries_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property listentries_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("listentries_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property listentries_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("listentries_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_locked_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_locked_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_locked_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_locked_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_locked_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_locked_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_unlocked_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_unlocked_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_unlocked_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_unlocked_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property lock_unlocked_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("lock_unlocked_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property locked_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("locked_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property log_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("log_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property log_20() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("log_20", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property log_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("log_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property log_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("log_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property logg_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("logg_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property macro_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("macro_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property macro_321() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("macro_321", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mail_unread_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mail_unread_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mail_unread_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mail_unread_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mail_unread_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mail_unread_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property main_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("main_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property man_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("man_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property man_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("man_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property man_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("man_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property man_suitcase_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("man_suitcase_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property man_suitcase_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("man_suitcase_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property man_suitcase_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("man_suitcase_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mandator_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mandator_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mandator_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mandator_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mandator_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mandator_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mandatortype_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mandatortype_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mandatortype_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mandatortype_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property mandatortype_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("mandatortype_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property manual_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("manual_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property massaction_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("massaction_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property masteragreement_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("masteragreement_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property masteragreement_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("masteragreement_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property masteragreement_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("masteragreement_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldung_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldung_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungaufbauaktualisieren_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungaufbauaktualisieren_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungaufbauaktualisieren_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungaufbauaktualisieren_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungaufbauaktualisieren_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungaufbauaktualisieren_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungberechnung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungberechnung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungberechnung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungberechnung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungberechnung_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungberechnung_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungberichtanzeigen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungberichtanzeigen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungberichtanzeigen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungberichtanzeigen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungberichtanzeigen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungberichtanzeigen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungcopyzeitraum_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungcopyzeitraum_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungcopyzeitraum_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungcopyzeitraum_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungcopyzeitraum_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungcopyzeitraum_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungdateierzeugen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungdateierzeugen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungdateierzeugen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungdateierzeugen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungdateierzeugen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungdateierzeugen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungdownload_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungdownload_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungdownload_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungdownload_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungdownload_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungdownload_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungfreigabe_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungfreigabe_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungfreigabe_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungfreigabe_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property meldungfreigabe_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("meldungfreigabe_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
End Module

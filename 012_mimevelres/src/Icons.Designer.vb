'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
Partial Public Module Icons
    
    Private resourceMan As Global.System.Resources.ResourceManager
    
    Private resourceCulture As Global.System.Globalization.CultureInfo
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Icons", GetType(Icons).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property a2a_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("a2a_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property a2a_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("a2a_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property a2a_no_ctxt_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("a2a_no_ctxt_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property a2amass_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("a2amass_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property about_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("about_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property aboutdalmeria_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("aboutdalmeria_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property aboutdalmeria_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("aboutdalmeria_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property aboutxpecto_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("aboutxpecto_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property academy_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("academy_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property academy_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("academy_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property academy_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("academy_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property add_14() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("add_14", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property add_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("add_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property add_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("add_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property add_to_massaction_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("add_to_massaction_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property address_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("address_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property address_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("address_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property address_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("address_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property dalmeRia() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("dalmeRia", resourceCulture)
            Return CType(obj,System.Drawing.Icon)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dalmeRia_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dalmeRia_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dalmeRia_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dalmeRia_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property alarm_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("alarm_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property anonymise_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("anonymise_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property anonymise_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("anonymise_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property anonymise_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("anonymise_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property anydesk_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("anydesk_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property anydesk_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("anydesk_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property anydesk_64() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("anydesk_64", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property apiprotocol_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("apiprotocol_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property apiprotocol_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("apiprotocol_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property apiprotocol_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("apiprotocol_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_off_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_off_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_off_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_off_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_off_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_off_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_on_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_on_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_on_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_on_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property archive_on_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("archive_on_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrangewindows_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrangewindows_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_down_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_down_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_first_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_first_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_last_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_last_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_left_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_left_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_left_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_left_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_next_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_next_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_prev_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_prev_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_right_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_right_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_right_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_right_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property arrow_up_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("arrow_up_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property asset_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("asset_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property asset_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("asset_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property asset_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("asset_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property aufbauaktualisieren_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("aufbauaktualisieren_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property aufbauaktualisieren_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("aufbauaktualisieren_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property aufbauaktualisieren_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("aufbauaktualisieren_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property avi_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("avi_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property backup_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("backup_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property backup_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("backup_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bank_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bank_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bank_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bank_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bank_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bank_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankaddress_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankaddress_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankaddress_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankaddress_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankaddress_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankaddress_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankassign_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankassign_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankassign_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankassign_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankassign_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankassign_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankcall_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankcall_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bankimport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bankimport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property barcode_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("barcode_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property barcode_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("barcode_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property basket_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("basket_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property basket_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("basket_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property basket_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("basket_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property basketgreen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("basketgreen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property basketgreen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("basketgreen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property basketgreen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("basketgreen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property batchjob_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("batchjob_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property batchjob_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("batchjob_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bell_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bell_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bericht_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bericht_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bericht_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bericht_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property berichtanzeigen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("berichtanzeigen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property berichtanzeigen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("berichtanzeigen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property berichtanzeigen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("berichtanzeigen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property breadcrumb() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("breadcrumb", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property breadcrumb_active() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("breadcrumb_active", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property breadcrumb_disabled() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("breadcrumb_disabled", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnFileCompany_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnFileCompany_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnFileNewContract_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnFileNewContract_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnFileNewCustomer_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnFileNewCustomer_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnFileNewMitarbeiter_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnFileNewMitarbeiter_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnFileProduct_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnFileProduct_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnFileSave_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnFileSave_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnNavigateBack_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnNavigateBack_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnNewProcess_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnNewProcess_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnPayPal() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnPayPal", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnPrintDMSLabel_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnPrintDMSLabel_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnPrintPreview_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnPrintPreview_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnPrintReport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnPrintReport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnQuickFind_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnQuickFind_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnReportEdit_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnReportEdit_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnReportShow_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnReportShow_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property btnShowFilterFieldIDs_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("btnShowFilterFieldIDs_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bulb_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bulb_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bulb_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bulb_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bulb_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bulb_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bulktransactions_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bulktransactions_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bzst_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bzst_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bzst_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bzst_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property bzst_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("bzst_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calcreceipt_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calcreceipt_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calcreceipt_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calcreceipt_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calcreceipt_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calcreceipt_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
End Module

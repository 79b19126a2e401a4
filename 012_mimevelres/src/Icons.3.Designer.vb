Option Strict On
Option Explicit On


Partial Public Module Icons

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dateierzeugen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dateierzeugen_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dateierzeugen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dateierzeugen_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property deduplicate_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("deduplicate_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property deduplicate_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("deduplicate_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property default_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("default_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property default_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("default_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property default_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("default_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property default_form_icon_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("default_form_icon_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property delete_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("delete_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property delete_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("delete_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property deleteobject_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("deleteobject_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property diff_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("diff_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property diff_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("diff_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property diff_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("diff_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property doc_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("doc_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property document_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("document_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property document_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("document_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property document_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("document_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property documentupload_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("documentupload_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property documentupload_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("documentupload_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property documentupload_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("documentupload_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property docx_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("docx_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_green_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_green_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_green_20() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_green_20", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_green_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_green_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_green_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_green_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_red_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_red_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_red_20() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_red_20", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_red_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_red_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_red_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_red_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_yellow_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_yellow_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_yellow_20() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_yellow_20", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_yellow_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_yellow_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dot_yellow_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dot_yellow_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drag_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drag_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drawer_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drawer_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drawer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drawer_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drawer_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drawer_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drilldown_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drilldown_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drilldown_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drilldown_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property drilldown_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("drilldown_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dropdown_8() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dropdown_8", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property duplicate_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("duplicate_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property eAgentur() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("eAgentur", resourceCulture)
            Return CType(obj, System.Drawing.Icon)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eAgentur_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eAgentur_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eAgentur_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eAgentur_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ebenen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ebenen_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ebenen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ebenen_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ebenen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ebenen_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property ebrief() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("ebrief", resourceCulture)
            Return CType(obj, System.Drawing.Icon)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ebrief_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ebrief_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ebrief_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ebrief_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ebrief_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ebrief_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property edit_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("edit_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property edit_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("edit_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property EditCustomForm() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("EditCustomForm", resourceCulture)
            Return CType(obj, System.Drawing.Icon)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property empty_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("empty_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eraser_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eraser_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eraser_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eraser_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eraser_64() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eraser_64", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property error_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("error_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property error_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("error_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_calc_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_calc_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_calc_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_calc_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_calc_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_calc_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_grey_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_grey_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_grey_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_grey_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property euro_grey_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("euro_grey_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eurogrey_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eurogrey_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property excel_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("excel_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property expanded_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("expanded_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property export_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("export_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property export_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("export_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property export_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("export_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property export_package_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("export_package_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property export_package_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("export_package_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property export_package_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("export_package_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property exportstructure_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("exportstructure_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property exportstructure_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("exportstructure_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property exportstructure_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("exportstructure_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property extshare_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("extshare_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property extshare_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("extshare_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property extshare_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("extshare_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eye_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eye_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property eye_crossed_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("eye_crossed_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property favorites_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("favorites_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property favoritesset_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("favoritesset_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filedelete_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filedelete_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filedelete_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filedelete_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filedelete_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filedelete_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filenew_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filenew_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filenew_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filenew_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filenew_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filenew_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filter_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filter_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filter_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filter_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filter_lines_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filter_lines_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filter_lines_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filter_lines_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filter_lines_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filter_lines_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property filter_options_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("filter_options_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property firma() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("firma", resourceCulture)
            Return CType(obj, System.Drawing.Icon)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property firma_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("firma_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property flag_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("flag_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property flag_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("flag_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property flag_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("flag_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property flag_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("flag_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property folder_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("folder_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property folder_161() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("folder_161", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property folder_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("folder_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property folder_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("folder_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property form_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("form_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property form_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("form_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property form_default_icon() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("form_default_icon", resourceCulture)
            Return CType(obj, System.Drawing.Icon)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gauge_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gauge_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gauge_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gauge_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gauge_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gauge_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gauge_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gauge_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property gif_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("gif_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property globe_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("globe_16", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property globe_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("globe_32", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

End Module

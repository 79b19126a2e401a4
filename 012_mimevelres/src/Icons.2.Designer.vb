Option Strict On
Option Explicit On

Imports System


Partial Public Module Icons
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calculatevalues_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calculatevalues_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calculator_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calculator_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calculator_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calculator_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calculator_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calculator_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calendar_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calendar_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calendar_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calendar_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property calendar_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("calendar_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property campaign_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("campaign_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property campaign_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("campaign_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property campaign_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("campaign_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property car_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("car_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property car_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("car_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property car_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("car_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property career_stages_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("career_stages_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property career_stages_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("career_stages_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property career_stages_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("career_stages_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property carer_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("carer_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property carer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("carer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property carer_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("carer_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property carergrey_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("carergrey_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_calc_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_calc_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_comment_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_comment_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_comment_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_comment_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_file_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_file_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_file_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_file_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_list_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_list_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_list_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_list_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_lock_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_lock_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_lock_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_lock_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cell_partiallock_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cell_partiallock_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property certificate_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("certificate_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property certificate_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("certificate_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property certificate_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("certificate_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property change_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("change_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property change_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("change_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property change_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("change_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property changekey_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("changekey_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property changelog_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("changelog_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property check_checked_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("check_checked_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property check_unchecked_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("check_unchecked_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property chevronleft_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("chevronleft_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property chevronleft_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("chevronleft_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property chevronright_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("chevronright_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property chevronright_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("chevronright_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property church_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("church_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property city_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("city_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property city_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("city_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property city_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("city_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clipboard_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clipboard_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clipboard_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clipboard_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clipboard_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clipboard_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clipboardgreen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clipboardgreen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clipboardgreen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clipboardgreen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clipboardgreen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clipboardgreen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clockblue_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clockblue_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clockgreen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clockgreen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clockgrey_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clockgrey_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property clockred_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("clockred_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property close_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("close_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property close_6() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("close_6", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cms_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cms_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cms_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cms_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cms_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cms_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_center_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_center_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_center_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_center_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_center_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_center_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_csharp_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_csharp_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_html_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_html_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_java_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_java_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_json_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_json_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_jsx_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_jsx_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_sql_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_sql_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_vbnet_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_vbnet_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property code_xml_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("code_xml_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property collapsed_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("collapsed_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property combo_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("combo_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property company_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("company_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property company_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("company_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property company_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("company_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property complainregister_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("complainregister_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property complaint_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("complaint_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property complaint_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("complaint_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property complaint_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("complaint_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property compliance_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("compliance_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property compliance_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("compliance_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property compliance_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("compliance_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property contract_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("contract_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property contract_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("contract_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property contract_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("contract_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property controllingreport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("controllingreport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property controllingreport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("controllingreport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property controllingreport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("controllingreport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property copy_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("copy_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property copy_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("copy_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property copyzeitraum_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("copyzeitraum_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property copyzeitraum_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("copyzeitraum_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property copyzeitraum_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("copyzeitraum_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
    '''</summary>
    Public ReadOnly Property corporation() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("corporation", resourceCulture)
            Return CType(obj,System.Drawing.Icon)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property corporation_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("corporation_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property corporation_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("corporation_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property corporation_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("corporation_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property crm_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("crm_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cube_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cube_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cube_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cube_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cube_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cube_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property currency_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("currency_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property currency_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("currency_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property currency_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("currency_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property customer_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("customer_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property customer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("customer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property customer_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("customer_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property customer_states_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("customer_states_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property customer_states_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("customer_states_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property customer_states_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("customer_states_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cut_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cut_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property cut_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("cut_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property database_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("database_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property database_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("database_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property dateierzeugen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("dateierzeugen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
End Module

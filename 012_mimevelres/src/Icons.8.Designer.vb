Option Strict On
Option Explicit On

Imports System

Partial Public Module Icons
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskreloadreport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskreloadreport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskreloadreport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskreloadreport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskreloadreport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskreloadreport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskreport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskreport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskreport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskreport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskreport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskreport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risktemplate_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risktemplate_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risktemplate_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risktemplate_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risktemplate_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risktemplate_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskuploadreport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskuploadreport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskuploadreport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskuploadreport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskuploadreport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskuploadreport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rotateleft_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rotateleft_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rotateleft_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rotateleft_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rotateleft_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rotateleft_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rotateright_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rotateright_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rotateright_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rotateright_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rotateright_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rotateright_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property rtf_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("rtf_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property save_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("save_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property save_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("save_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property save_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("save_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property saveall_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("saveall_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property scan_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("scan_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property script_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("script_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property script_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("script_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property script_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("script_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property search_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("search_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property search_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("search_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property search_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("search_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property searchcarer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("searchcarer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property searchcustomer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("searchcustomer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property searchman_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("searchman_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property searchman_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("searchman_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property searchprospect_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("searchprospect_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property searchtimeplanner_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("searchtimeplanner_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property selectreport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("selectreport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property selectreport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("selectreport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property selectreport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("selectreport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property sentitems_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("sentitems_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property service_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("service_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property service_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("service_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property service_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("service_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property settings_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("settings_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property settings_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("settings_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_error_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_error_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_error_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_error_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_error_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_error_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_green_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_green_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_green_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_green_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_green_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_green_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_yellow_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_yellow_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_yellow_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_yellow_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property shield_yellow_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("shield_yellow_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property singlereport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("singlereport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property siren_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("siren_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property siren_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("siren_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property siren_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("siren_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property sms_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("sms_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property sms_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("sms_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property sms_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("sms_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property Splash_dalmeRia() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Splash_dalmeRia", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property Splash_eAgentur() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Splash_eAgentur", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property split_main_xml_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("split_main_xml_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property split_main_xml_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("split_main_xml_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property split_main_xml_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("split_main_xml_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stop_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stop_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stop_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stop_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stop_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stop_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stopwatch_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stopwatch_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stopwatch_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stopwatch_24", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stopwatch_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stopwatch_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stopwatch_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stopwatch_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property storage_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("storage_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property storage_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("storage_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property storage_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("storage_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property structure_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("structure_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property structure_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("structure_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property structure_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("structure_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stufen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stufen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stufen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stufen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property stufen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("stufen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property support_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("support_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property switch_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("switch_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property switch_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("switch_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property switch_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("switch_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property sync_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("sync_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property sync_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("sync_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tabclose_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tabclose_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tabclose_active_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tabclose_active_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property table_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("table_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property table_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("table_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property table_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("table_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tag_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tag_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tag_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tag_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tag_grey_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tag_grey_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tag_grey_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tag_grey_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property tarif_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("tarif_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property taxoffice_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("taxoffice_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property taxoffice_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("taxoffice_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property taxoffice_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("taxoffice_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property teamviewer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("teamviewer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property testapi_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("testapi_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property testapi_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("testapi_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property testapi_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("testapi_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property testmode_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("testmode_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property text_bullets_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("text_bullets_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property text_font_bigger_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("text_font_bigger_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property text_font_smaller_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("text_font_smaller_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property text_indent_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("text_indent_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property text_un_indent_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("text_un_indent_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property textblock_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("textblock_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property textblock_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("textblock_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property textblock_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("textblock_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property textkategorie_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("textkategorie_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property textkategorie_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("textkategorie_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property thirdparty_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("thirdparty_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property thirdparty_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("thirdparty_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property thirdparty_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("thirdparty_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property ticket_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ticket_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
End Module

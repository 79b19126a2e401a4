Option Strict On
Option Explicit On

Imports System


Partial Public Module Icons
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property regulatory_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("regulatory_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property reminderbar_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reminderbar_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property reminderlist_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reminderlist_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property report_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("report_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property report_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("report_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property report_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("report_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property reportdesign_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reportdesign_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property reportdesign_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reportdesign_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property reportdesign_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reportdesign_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property reportedit_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reportedit_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Icon ähnelt.
    '''</summary>
    Public ReadOnly Property ReportPreview() As System.Drawing.Icon
        Get
            Dim obj As Object = ResourceManager.GetObject("ReportPreview", resourceCulture)
            Return CType(obj,System.Drawing.Icon)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property return_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("return_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property return_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("return_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property return_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("return_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risiko_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risiko_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risiko_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risiko_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risiko_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risiko_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoaufbauaktualisieren_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoaufbauaktualisieren_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoaufbauaktualisieren_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoaufbauaktualisieren_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoaufbauaktualisieren_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoaufbauaktualisieren_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoberichte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoberichte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoberichte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoberichte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoberichte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoberichte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungletzte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungletzte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungletzte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungletzte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungletzte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungletzte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungoffen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungoffen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungoffen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungoffen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungoffen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungoffen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungsquelle_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungsquelle_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungsquelle_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungsquelle_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungsquelle_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungsquelle_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungstarten_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungstarten_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungstarten_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungstarten_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikobewertungstarten_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikobewertungstarten_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikodashboard_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikodashboard_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikodashboard_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikodashboard_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikodashboard_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikodashboard_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikodiagramme_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikodiagramme_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikodiagramme_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikodiagramme_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikodiagramme_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikodiagramme_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoebenen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoebenen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoebenen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoebenen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoebenen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoebenen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzel_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzel_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzel_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzel_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzel_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzel_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzelheavy_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzelheavy_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzelheavy_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzelheavy_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzelheavy_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzelheavy_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzellight_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzellight_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzellight_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzellight_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoeinzellight_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoeinzellight_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikokatalog_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikokatalog_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikokatalog_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikokatalog_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikokatalog_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikokatalog_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikokategorie_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikokategorie_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikokategorie_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikokategorie_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikokategorie_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikokategorie_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse1_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse1_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse1_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse1_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse2_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse2_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse3_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse3_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse4_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse4_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse4_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse4_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse5_12() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse5_12", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse5_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse5_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklasse6_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklasse6_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoklassenull_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoklassenull_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikolimits_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikolimits_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikolimits_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikolimits_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikolimits_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikolimits_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikomassnahme_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikomassnahme_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikomassnahme_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikomassnahme_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikomassnahme_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikomassnahme_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoobjekte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoobjekte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoobjekte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoobjekte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoobjekte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoobjekte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikophasen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikophasen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikophasen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikophasen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikophasen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikophasen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoprognosen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoprognosen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoprognosen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoprognosen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoprognosen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoprognosen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoschadensfall_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoschadensfall_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoschadensfall_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoschadensfall_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikoschadensfall_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikoschadensfall_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikostufen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikostufen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikostufen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikostufen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikostufen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikostufen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotexte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotexte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotexte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotexte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotexte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotexte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotextkategorie_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotextkategorie_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotextkategorie_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotextkategorie_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotextkategorie_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotextkategorie_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotextliste_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotextliste_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotextliste_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotextliste_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikotextliste_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikotextliste_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikowahrscheinlichkeiten_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikowahrscheinlichkeiten_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikowahrscheinlichkeiten_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikowahrscheinlichkeiten_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risikowahrscheinlichkeiten_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risikowahrscheinlichkeiten_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risk_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risk_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risk_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risk_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property risk_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("risk_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskapprovereport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskapprovereport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskapprovereport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskapprovereport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskapprovereport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskapprovereport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskcopy_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskcopy_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskcopy_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskcopy_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskcopy_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskcopy_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskcreatereport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskcreatereport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskcreatereport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskcreatereport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    '''<summary>
    '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
    '''</summary>
    Public ReadOnly Property riskcreatereport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("riskcreatereport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
End Module

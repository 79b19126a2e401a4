Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
Partial Public Module Icons
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planberechnung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planberechnung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planberechnung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planberechnung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planberechnung_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planberechnung_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planbuhaimport_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planbuhaimport_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planbuhaimport_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planbuhaimport_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planbuhaimport_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planbuhaimport_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plancopytexte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plancopytexte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plancopytexte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plancopytexte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plancopytexte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plancopytexte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planfestschreibung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planfestschreibung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planfestschreibung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planfestschreibung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planfestschreibung_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planfestschreibung_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planfreigeben_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planfreigeben_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planfreigeben_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planfreigeben_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planfreigeben_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planfreigeben_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plankalkulation_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plankalkulation_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plankalkulation_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plankalkulation_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plankalkulation_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plankalkulation_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plankurseholen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plankurseholen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plankurseholen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plankurseholen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plankurseholen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plankurseholen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planloeschen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planloeschen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planloeschen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planloeschen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planloeschen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planloeschen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planning_phase_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planning_phase_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planning_phase_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planning_phase_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planning_phase_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planning_phase_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planpostenliste_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planpostenliste_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planpostenliste_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planpostenliste_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planpostenliste_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planpostenliste_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planreferenzenaktualisieren_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planreferenzenaktualisieren_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planreferenzenaktualisieren_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planreferenzenaktualisieren_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planreferenzenaktualisieren_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planreferenzenaktualisieren_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plansortierung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plansortierung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plansortierung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plansortierung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plansortierung_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plansortierung_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantexte_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantexte_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantexte_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantexte_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantexte_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantexte_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantextkategorie_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantextkategorie_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantextkategorie_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantextkategorie_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantextkategorie_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantextkategorie_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantextliste_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantextliste_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantextliste_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantextliste_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plantextliste_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plantextliste_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planung_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planung_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwaehrung_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwaehrung_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwaehrung_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwaehrung_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwechselkurs_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwechselkurs_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwechselkurs_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwechselkurs_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwerteloeschen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwerteloeschen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwerteloeschen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwerteloeschen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property planwerteloeschen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("planwerteloeschen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property play_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("play_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property play_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("play_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plus_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plus_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plus_161() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plus_161", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plus_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plus_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plus2_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plus2_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property plus2_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("plus2_24", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property ppt_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("ppt_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property preview_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("preview_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property preview_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("preview_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property preview_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("preview_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property print_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("print_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property print_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("print_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property print_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("print_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property printer_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("printer_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property printer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("printer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property printer_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("printer_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property printhistory_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("printhistory_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property printhistory_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("printhistory_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property printhistory_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("printhistory_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property process_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("process_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property process_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("process_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property process_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("process_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property processhistory_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("processhistory_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property processhistory_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("processhistory_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property processstep_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("processstep_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property processstep_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("processstep_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property product_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("product_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property product_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("product_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property product_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("product_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prognosen_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prognosen_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prognosen_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prognosen_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prognosen_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prognosen_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property properties_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("properties_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property properties_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("properties_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property properties_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("properties_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prospect_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prospect_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prospect_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prospect_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prospect_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prospect_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prospect_types_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prospect_types_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prospect_types_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prospect_types_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property prospect_types_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("prospect_types_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property provtest_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("provtest_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property qr_barcode_platzhalter() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("qr_barcode_platzhalter", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property queryedit_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("queryedit_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property queryedit_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("queryedit_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property question_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("question_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property question_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("question_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property question_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("question_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property reassigncustomer_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reassigncustomer_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property reassigncustomer_321() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("reassigncustomer_321", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receipt_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receipt_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receipt_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receipt_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receiptnumberrange_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receiptnumberrange_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receiptnumberrange_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receiptnumberrange_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receiptnumberrange_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receiptnumberrange_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receipttype_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receipttype_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receipttype_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receipttype_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property receipttype_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("receipttype_48", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property refinitiv_worldcheck() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("refinitiv_worldcheck", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property refresh_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("refresh_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property refresh_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("refresh_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property regulatory_16() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("regulatory_16", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    ''' <summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    ''' </summary>
    Public ReadOnly Property regulatory_32() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("regulatory_32", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
End Module

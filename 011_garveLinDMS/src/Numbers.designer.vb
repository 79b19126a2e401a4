Option Strict On
Option Explicit On



'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Friend Class Numbers
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("garveLin.DMS.Numbers", GetType(Numbers).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
    '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property
    
    Friend Shared ReadOnly Property _0() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_0", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _1() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_1", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _2() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_2", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _3() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_3", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _4() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_4", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _5() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_5", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _6() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_6", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _7() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_7", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _8() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_8", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property _9() As System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("_9", resourceCulture),System.Drawing.Bitmap)
        End Get
    End Property
End Class

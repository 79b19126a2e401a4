''' <summary>
''' SubCategoryControl has this same type, so filters can chain to any depth.
''' </summary>
Public Interface ICategoryFilterControl

    ''' <summary>
    ''' UserControl, Typ Kategorie
    ''' </summary>
    Property CategoryControl As ICustomFormControl
    ''' <summary>
    ''' Child Kategorien -&gt; Wenn gesetzt muss auch Category Filter Field (Feldbedingung) gesetzt werden
    ''' </summary>
    Property SubCategoryControl As ICategoryFilterControl
    ''' <summary>
    ''' Name nach welchem im Tabreihenfolge-Format gesucht wird
    ''' </summary>
    Property CategoryControlName As String
    Property CategoryFilterFieldID As String

    ''' <summary>
    ''' Read-only, so callers cannot set the key directly.
    ''' </summary>
    ReadOnly Property FilterKey As String
    Sub CategoryControl_Change(ByVal Sender As Object)

End Interface

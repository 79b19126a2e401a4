''' <summary>
''' Weitere Arten einer Konfiguration in Config_CF_CustomForms (CF_Type, 91802), nach clCustomForm.enCFType.
''' </summary>
Public Enum enConfigurationType
    ERIC_TemplateXForm = 13
    BFS_TemplateXForm = 14
End Enum

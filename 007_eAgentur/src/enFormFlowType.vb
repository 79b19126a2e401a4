''' <summary>
''' Ablauf-Arten einer Oberfläche in Config_CF_CustomForms (CF_Type, 91802), nach enConfigurationType.
''' </summary>
Public Enum enFormFlowType
    enPfad = 15
    enBranch = 16
    enSubForm = 17
End Enum

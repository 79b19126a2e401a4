Imports eAgentur.BKEBase
Imports eAgentur.xtbl

Imports vb = Microsoft.VisualBasic


Namespace XSettings

#Region "Kontakte"


#End Region

End Namespace

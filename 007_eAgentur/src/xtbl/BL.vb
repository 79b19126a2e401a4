Namespace xtbl
''' <summary>
''' Field keys of table 6H. Each key is TableID plus three characters, and the 900 range holds the
''' system fields. As Const values they are compiled into callers.
''' </summary>
Public Class BL
	'Tabellen-ID
	Public Const TableID As String = "6H"


	' -- ID
	Public Const ID As String = "6H000"
	Public Const WirtschaftsPeriode As String = "6H62B"
	Public Const CalcProfile As String = "6H66F"

	' -- Systemfelder --
	'Letze Änderung
	Public Const Changed As String = "6H900"
	'Replikationsdatum
	Public Const ReplicationDate As String = "6H901"
	'Anlagedatum
	Public Const Created As String = "6H903"
	'Anwender
	Public Const CreatedBy As String = "6H904"
	'Letze berechnung
	Public Const Modified As String = "6H907"
	'Letze Berechnung durch
	Public Const ModifiedBy As String = "6H908"
	'Besitzer
	Public Const Owner As String = "6H999"

	''' <summary>
	''' Tabellendefinition ermitteln
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return TableMap(TableID)
		End Get
	End Property

End Class
End Namespace

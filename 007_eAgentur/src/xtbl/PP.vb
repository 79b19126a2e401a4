' Declares the field codes of table P1 as constants and resolves its map entry through Table on
' each read. Five codes use the 6xx form: MandatorID ends in H0, StrukturPosten in this table's
' own ID P1, Typ in PY's ID P5, and AssetID in AZ's ID P7. Land and Vertrieb use 608 and 724
' instead of the 8xx range. PN.PlanPostenID refers to this table.
Namespace xtbl
Public Class PP
  Public Const TableID As String = "P1"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P1000"
  Public Const Name As string = "P1800" ' String
  Public Const Land as string = "P1608"
  Public Const MandatorID As String = "P16H0"
  ''' <summary>
  ''' Ends in P1, this class's own TableID, so it refers to another row of the same table.
  ''' </summary>
  Public Const StrukturPosten As string = "P16P1"
  Public Const Typ As string = "P16P5"
  Public Const AssetID as string = "P16P7"
  Public Const Vertrieb as string = "P1724"
  ''' <summary>
  ''' SollKto and IstKto use the same 801 and 802 suffixes as AZ's fields of these names.
  ''' </summary>
  Public Const SollKto As string = "P1801"
  Public Const IstKto As string = "P1802"
  Public Const Berechnung As string = "P1803"
  Public Const Bemerkung As string = "P1804"
  Public Const Style As string = "P1807"
  Public Const Currency as string = "P1808"
  Public Const Extern as string = "P1809"
  ''' <summary>
  ''' The obsolete PN.Sort message points callers to this code, P1810.
  ''' </summary>
  Public Const Sort As String = "P1810"
  Public Const Param1 As string = "P1811"
  Public Const Param2 As string = "P1812"
  Public Const Param3 as string = "P1813"
  Public Const Sektor as string = "P1814"
  Public Const Fristigkeit as string = "P1815"
  Public Const MindestReservePflichtig as string = "P1816"
  Public Const VerbUnternehmen as string = "P1817"
   Public Const Bestand as string = "P1818"
   Public Const QuelleArt as string = "P1819"
   Public Const QuelleQuery as string = "P1820"
   ''' <summary>
   ''' The WP codes run from P1821 to P1826, and two more follow later at P1835 and P1836.
   ''' </summary>
   Public Const WPArt as string = "P1821"
   Public Const WPEmission as string = "P1822"
   Public Const WPFaelligkeit as string = "P1823"
   Public Const WPLeihgeschaeft as string = "P1824"
   Public Const WPPensionsgeschaeft as string = "P1825"
   Public Const WPISIN as string = "P1826"
  Public Const NameZusatz as string = "P1827" ' Modification (es ist wahscheinlich dass nur 1 Namenzusatz im Plan pro Posteninstanz gewünscht ist Name stammt aus 0,1 aber Tabelle kann ja mehrere Namen beinhalten)
   Public Const Precision as string = "P1828"
   Public Const Distribution as string = "P1829"
   Public Const InhaberOffen as string = "P1830" ' Boolean
   Public Const Belegart as string = "P1831"
   Public Const Kennzahl as string = "P1832"
   Public Const Zahlungszweck as string = "P1833"
   Public Const Warencode as string = "P1834"
   Public Const WPStueck as string = "P1835"
   Public Const WPIstNominal as string = "P1836"
   Public Const Anlass as string = "P1837"
   Public Const ValueType as string = "P1838"
   Public Const LeveragedLoan As string = "P1839"
   Public Const InterestRate As string = "P1840"
   ''' <summary>
   ''' P1841 is the highest 8xx code here, so a new field would take P1842.
   ''' </summary>
   Public Const AssetPosition as string = "P1841"

  Public Const Changed As String = "P1900"
  Public Const Replicationdate As String = "P1901"
  Public Const Created As String = "P1903"
  Public Const CreatedBy As String = "P1904"
  Public Const Modified As String = "P1907"
  Public Const ModifiedBy As String = "P1908"
  ''' <summary>
  ''' ConfigHash and ConfigPath share the 914 and 917 suffixes with PH, PL and PN.
  ''' </summary>
  Public Const ConfigHash As String = "P1914"
  Public Const ConfigPath As String = "P1917"
  Public Const Owner As string = "P1999"
End Class
End Namespace

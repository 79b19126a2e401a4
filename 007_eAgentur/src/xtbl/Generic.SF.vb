' Lists the field codes of table S1 and resolves its map entry through Table. Unlike most sibling
' classes, these constants have no As clause, so each one takes its type, String, from its
' literal.
Namespace xtbl
Public Class SF
    Public Const TableID = "S1"
    Public Const ID = "S1000"
    Public Const Username = "S1698"
    Public Const RisikoID = "S16R7"
    Public Const ProjectID = "S167V"
    Public Const MandatorID = "S16H0"
    ''' <summary>
    ''' Referencing this constant or Mandator raises an Obsolete compiler warning, but the values
    ''' remain available.
    ''' </summary>
    <Obsolete>
    Public Const Objektname = "S1500"
    <Obsolete>
    Public Const Mandator = "S1501"
    ''' <summary>
    ''' The table's own fields run from S1800 to S1821 without gaps.
    ''' </summary>
    Public Const Name = "S1800"
    Public Const Description = "S1801"
    Public Const Beginn = "S1802"
    Public Const Ende = "S1803"
    Public Const Art = "S1804"
    Public Const Auskunftsperson = "S1805"
    Public Const IstFolgeschaden = "S1806"
    Public Const Abgeschlossen = "S1807"
    Public Const WertBrutto = "S1808"
    Public Const WertKompensation = "S1809"
    Public Const KompensationsTraeger = "S1810"
    Public Const WertNetto = "S1811"
    Public Const Folgeschaeden = "S1812"
    Public Const Entdeckungsursache = "S1813"
    Public Const Massnahmen = "S1814"
    Public Const Datei = "S1815"
    Public Const FolgeschadenVon = "S1816"
    Public Const DamageReported = "S1817"
    Public Const CostEstimated = "S1818"
    Public Const DateCostEstimated = "S1819"
    Public Const DateWertBrutto = "S1820"
    Public Const Priority = "S1821"
    Public Const Changed = "S1900"
    ''' <summary>
    ''' The lowercase d differs from most other classes' spelling, but VB names are
    ''' case-insensitive.
    ''' </summary>
    Public Const Replicationdate = "S1901"
    Public Const Created = "S1903"
    Public Const CreatedBy = "S1904"
    Public Const Modified = "S1907"
    Public Const ModifiedBy = "S1908"
    Public Const Owner = "S1999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace

' Lists the field codes of table "60" as string constants, so callers can name a field without
' writing its code, and returns the table's entry from the global table map. Every code begins
' with "60" and has five characters. The last three are mostly digits, but letters occur too, as
' in "6066M" or "606B0", so codes must be handled as text and never as numbers.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBD
Imports mdFieldmap
Namespace xtbl
Public Class BD
    Public Const TableID = "60"
    Public Const ID                                 = "60000"
    Public Const BuchungsText                       = "60003"
    Public Const BuchungsSumme                      = "60004"
    Public Const BuchungsDatum                      = "60005"
    Public Const Transaction                        = "60006"
    Public Const FondsID                            = "60007"
    Public Const Gegenkonto                         = "60008"
    Public Const FWCurrency                         = "60364"
    Public Const VertragsNr                         = "60620"
    Public Const SourceID                           = "60660"
    Public Const BuchungsSchluessel                 = "60661"
    Public Const Currency                           = "60664"
    Public Const SollBuchungsID                     = "60665"
    Public Const ImportBuchungsID                   = "60668"
    Public Const OPOS                               = "6066M"
    Public Const TargetID                           = "6066W"
    Public Const BetNr                              = "60680"
    Public Const AddressID                          = "606B0"
    Public Const WertID                             = "606G0"
    ''' <summary>
    ''' &lt;Obsolete()&gt; turns each use of EreignisID into a compiler warning, while the constant
    ''' still yields "60670". EventReferenceID just below has its own code, "6067L", so the two
    ''' names do not refer to the same field.
    ''' </summary>
    <Obsolete()> Public Const EreignisID                          = "60670"
    Public Const EventReferenceID                   = "6067L"

    Public Const Vertrieb                           = "60724"
    Public Const TargetOwner                        = "6076W"

    Public Const BelegDatum                         = "60800"
    Public Const JournalDatum                       = "60801"
    Public Const JournalUser                        = "60802"
    Public Const ExportDatum                        = "60803"
    Public Const ExportUser                         = "60804"
    Public Const Provision                          = "60805"
    Public Const Bemerkung                          = "60806"
    Public Const VAT                                = "60807"
    Public Const BelegNr                            = "60808"
    Public Const Index                              = "60809"
    Public Const ParentID                           = "60810"
    Public Const FWBuchungsSumme                    = "60811"
    Public Const FWKurs                             = "60812"
    Public Const FWUmrechnung                       = "60813"
    Public Const UTKennz                            = "60814"
    Public Const FWBuchung                          = "60815"
    Public Const Anlass                             = "60816"
    Public Const FWQuelle                           = "60818"


    ''' <summary>
    ''' Changed through Owner reuse the endings 900 to 999 that the other classes in this namespace
    ''' use as well. For example, Created is "60903" here and "62903" in AT.
    ''' </summary>
    Public Const Changed                            = "60900"
    Public Const ReplicationDate                    = "60901"
    Public Const Created                            = "60903"
    Public Const CreatedBy                          = "60904"
    Public Const Modified                           = "60907"
    Public Const ModifiedBy                         = "60908"
    Public Const ExtID                              = "60912"
    Public Const Search                             = "60930"

    Public Const Owner                              = "60999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            ' Written tableID, but Visual Basic names are case-insensitive, so this reads the
            ' TableID constant above, "60".
            Return mdGlobals.TableMap(tableID)
        End Get
    End Property
End Class
End Namespace

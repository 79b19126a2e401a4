' Collects the field codes of table "63" as constants and returns its entry from the global table
' map. BT marks its bank-related codes obsolete, but here BZahler, Bank, BLZ, KtoNr, BIC, IBAN and
' KVLand are live constants with the same last three characters as BT's.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmFK
Imports mdFieldmap
Namespace xtbl
Public Class FK
    Public Const TableID = "63"
    Public Const ID                        = "63000"
    Public Const BuSchluessel              = "63001"
    Public Const BuText                    = "63002"
    Public Const USt                       = "63003"
    Public Const CalcValue                 = "63004"
    Public Const CalcUnit                  = "63005"
    Public Const BZahler                   = "63006"
    Public Const Bank                      = "63007"
    Public Const BLZ                       = "63008"
    Public Const KtoNr                     = "63009"
    Public Const Strasse                   = "63011"
    Public Const PLZ                       = "63012"
    Public Const Wohnort                   = "63013"
    Public Const SteuerNr                  = "63014"
    Public Const Productname               = "63621"
    Public Const Tarif                     = "63629"
    Public Const ReportID                  = "63690"
    Public Const AddressID                 = "636B0"
    ''' <summary>
    ''' Named as it stands. Its code, "63790", lies outside the 900 block, so it is a different
    ''' field from Owner at "63999".
    ''' </summary>
    Public Const t63t90owner               = "63790"

    Public Const BIC                       = "63801"
    Public Const IBAN                      = "63802"
    Public Const KVLand                    = "63806"

    Public Const Description               = "63810"
    Public Const Sort                      = "63811"
    Public Const Intervall                 = "63812"

    Public Const Changed                   = "63900"
    Public Const ReplicationDate           = "63901"
    Public Const Created                   = "63903"
    Public Const CreatedBy                 = "63904"
    Public Const Modified                  = "63907"
    Public Const ModifiedBy                = "63908"
    Public Const ConfigHash                = "63914"
    Public Const ConfigPath                = "63917"
    Public Const Owner                     = "63999"

    ''' <summary>
    ''' Looks up "63" in mdGlobals.TableMap on each access; nothing is cached here.
    ''' </summary>
    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace

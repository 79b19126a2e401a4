' Names the field codes of table "61" as string constants and returns its entry from the global
' table map. Many of the codes are marked obsolete. They still resolve to their strings, so
' existing references compile with a warning instead of failing.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBT
Imports mdFieldmap
Namespace xtbl
Public Class BT
    Public Const TableID = "61"
    Public Const BuchungsSchluessel        = "61000"
    Public Const BuText                    = "61001"
    Public Const Extern                    = "61002"
    ''' <summary>
    ''' The codes 61006 to 61009 are obsolete, while KontoVerbindung ("616B2") and FinanceAccount
    ''' ("613B2") are live codes in the same class.
    ''' </summary>
    <Obsolete()> Public Const BZahler                   = "61006"
    <Obsolete()> Public Const Bank                      = "61007"
    <Obsolete()> Public Const BLZ                       = "61008"
    <Obsolete()> Public Const KtoNr                     = "61009"
    Public Const Type                      = "61010"
    <Obsolete()> Public Const SummeGewinn               = "61011"       '[obsolete per 3.00.1]
    <Obsolete()> Public Const SummeZins                 = "61012"       '[obsolete per 3.00.1]
    <Obsolete()> Public Const SummeEntnahme             = "61013"       '[obsolete per 3.00.1]
    Public Const FinanceAccount            = "613B2"
    Public Const Gruppe                    = "6166B"
    Public Const AddressID                 = "616B0"
    Public Const KontoVerbindung           = "616B2"

    Public Const Vertrieb                  = "61724"
    <Obsolete()> Public Const Negieren                  = "61800"
    <Obsolete()> Public Const BIC                       = "61801"
    <Obsolete()> Public Const IBAN                      = "61802"
    <Obsolete()> Public Const KVLand                    = "61806"
    Public Const ExportSchluessel          = "61807"

    ''' <summary>
    ''' Of the Fints codes from 61808 to 61815, only FintsSQL is not marked obsolete.
    ''' </summary>
    <Obsolete()> Public Const FintsContactFile          = "61808"
    <Obsolete()> Public Const FintsContactPin           = "61809"
    <Obsolete()> Public Const FintsContactUserID        = "61810"
    <Obsolete()> Public Const FintsAccountBankcode      = "61811"
    <Obsolete()> Public Const FintsAccountNo            = "61812"
    <Obsolete()> Public Const FintsAccountCurrency      = "61813"
    <Obsolete()> Public Const FintsFetchCamt            = "61814"

    Public Const FintsSQL                  = "61815"

    ''' <summary>
    ''' OPOS and OPOSAusgleichKonto continue the run of consecutive codes 61816 to 61820 that ends
    ''' with ShowInPortal.
    ''' </summary>
    Public Const OPOS                       = "61816"
    Public Const OPOSAusgleichKonto         = "61817"

    Public Const Vortrag                    = "61818"
    Public Const Hidden                     = "61819"
    Public Const ShowInPortal               = "61820"

    Public Const Changed                   = "61900"
    Public Const ReplicationDate           = "61901"
    Public Const Created                   = "61903"
    Public Const CreatedBy                 = "61904"
    Public Const Modified                  = "61907"
    Public Const ModifiedBy                = "61908"
    Public Const ConfigHash                = "61914"
    Public Const ConfigPath                = "61917"
    Public Const Owner                     = "61999"
    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            ' Written tableID, but Visual Basic resolves names without regard to case, so this is
            ' the TableID constant, "61".
            Return mdGlobals.TableMap(tableID)
        End Get
    End Property
End Class
End Namespace

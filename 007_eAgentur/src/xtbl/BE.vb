' Maps table "50" to its field codes. Each public constant pairs a name with a five-character code
' that starts with the table ID, and the shared Table property returns the entry for "50" from
' mdGlobals.TableMap. Many constants carry <Obsolete()>. They still compile to their codes, so
' existing callers keep building but get a compiler warning on each use. Live and obsolete codes
' are mixed in one region, so check the attribute before using a name.
#Region "    ///// Imports "
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBE
Imports mdFieldmap
#End Region
Namespace xtbl
Public Class BE
#Region "//// # Mapping Static 'BE' --> TableID #####################################################"
    ''' <summary>
    ''' Prefix of every field code below. The field codes are literals and are not built from
    ''' TableID, so changing this value alone would leave them all on the old prefix.
    ''' </summary>
    Public Const TableID = "50"
#End Region
#Region "//// # Mapping Fields"
    Public Const BeNr                        = "50000"
    Public Const Bemerkung                   = "50012"
    Public Const Eintritt                    = "50013"
    Public Const Karriere                    = "50635"
    Public Const StrukturBeNr                = "50650"
    Public Const Status                      = "50658"
    ''' <summary>
    ''' AddressID and KontoVerbindung end in "6B0" and "6B2", letters included, so these codes
    ''' compare as strings, not numbers. BD, BT and FK use the same endings for their constants of
    ''' these names.
    ''' </summary>
    Public Const AddressID                   = "506B0"
    Public Const KontoVerbindung             = "506B2"
    Public Const Prov                        = "50022"
    Public Const USt                         = "50024"
    Public Const StdProdukt                  = "50025"
    <Obsolete()> Public Const Passwort                     = "50802"
    Public Const Benutzer                    = "50803"
    <Obsolete()> Public Const Gesperrt                     = "50804"
    Public Const WerberBeNr                  = "50805"
    <Obsolete()> Public Const Image                        = "50806"
    <Obsolete()> Public Const ImageType                    = "50807"
    Public Const Versteckt                   = "50808"
    <Obsolete()> Public Const WebGesperrt                  = "50809"
    <Obsolete()> Public Const AuszahlungGesperrt           = "50812"
    <Obsolete()> Public Const ExtBeNr                      = "50814"
    Public Const StrukturArt                 = "50816"
    <Obsolete()> Public Const Spitzname                    = "50817"
    Public Const Suchname                    = "50890"
    Public Const Haftungsdach                = "50891"
    Public Const Changed                     = "50900"
    Public Const ReplicationDate             = "50901"
    Public Const Created                     = "50903"
    Public Const CreatedBy                   = "50904"
    Public Const Modified                    = "50907"
    Public Const ModifiedBy                  = "50908"
    Public Const ExtID                       = "50912"
    Public Const ConfigHash                  = "50914"
    Public Const ConfigPath                  = "50917"
    Public Const Search                      = "50930"
    Public Const Owner                       = "50999"
    ''' <summary>
    ''' Every constant from here to the end of the region is obsolete, including the codes below
    ''' 50800 that sit out of order with the rest. References to them still compile, with a warning.
    ''' </summary>
    <Obsolete()> Public Const Name2                        = "50021"
    <Obsolete()> Public Const Text1                        = "50019"
    <Obsolete()> Public Const Text2                        = "50020"
    <Obsolete()> Public Const Datanruf                     = "50026"
    <Obsolete()> Public Const Anrede                       = "50001"
    <Obsolete()> Public Const Strasse                      = "50004"
    <Obsolete()> Public Const PLZ                          = "50005"
    <Obsolete()> Public Const Wohnort                      = "50006"
    <Obsolete()> Public Const Land                         = "50007"
    <Obsolete()> Public Const GebDat                       = "50008"
    <Obsolete()> Public Const Familienstand                = "50009"
    <Obsolete()> Public Const Telefon                      = "50010"
    <Obsolete()> Public Const Telefax                      = "50011"
    <Obsolete()> Public Const MobilTel                     = "50023"
    <Obsolete()> Public Const EMail                        = "50033"
    <Obsolete()> Public Const BWsFa                        = "50045"
    <Obsolete()> Public Const BStNr                        = "50046"
    <Obsolete()> Public Const Language                     = "50606"
    <Obsolete()> Public Const Vorname                      = "50800"
    <Obsolete()> Public Const Name                         = "50801"
    <Obsolete()> Public Const SteuerID                     = "50810"
    <Obsolete()> Public Const Titel                        = "50811"
    <Obsolete()> Public Const Staatsangehoerigkeit         = "50813"
    <Obsolete()> Public Const Website                      = "50815"
    <Obsolete()> Public Const Briefanrede                  = "50818"
    <Obsolete()> Public Const Adressfeld                   = "50819"
    <Obsolete()> Public Const CO                           = "50820"
    <Obsolete()> Public Const UStID                        = "50821"
    <Obsolete()> Public Const TwoFactorAuthMethod          = "50822"
    <Obsolete()> Public Const TwoFactorAuthParameter       = "50823"
    <Obsolete()> Public Const ForceChangePassword          = "50824"
    <Obsolete()> Public Const TwoFactorAuthLogin           = "50825"
    <Obsolete()> Public Const ActivationRequired           = "50826"
    <Obsolete()> Public Const Firma                        = "50870"
    <Obsolete()> Public Const FirmaZusatz                  = "50871"
    <Obsolete()> Public Const FirmaSitz                    = "50872"
    <Obsolete()> Public Const FirmaGruendung               = "50873"
    <Obsolete()> Public Const RegisterNr                   = "50874"
    <Obsolete()> Public Const Registergericht              = "50875"
#End Region
    ''' <summary>
    ''' Evaluated on each access with no field caching the result, so an entry replaced in
    ''' mdGlobals.TableMap shows up here at once.
    ''' </summary>
    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace

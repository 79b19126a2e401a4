' Gives each of 34 tables a set of string codes. Every class holds a two-character TableID and
' field constants made of that TableID plus a three-character suffix; for example, MB.Status is
' "8F" followed by "800". Callers use these constants instead of literal codes. A class's Table
' property hands its TableID to TableMap.Item to get the mdFieldmap.TableMap.Entry for that table.
' Suffixes recur across classes: every class has a 000 field, Changed at 900, ReplicationDate at
' 901 and Owner at 999. The classes share no state and need no call order.
Namespace xtbl
''' <summary>
''' Codes for table 8F, whose 000 field is named BestellNr rather than ID. MP.BestellNr is written
''' as a literal ending in 8F, so it would not follow a change to this TableID.
''' </summary>
Public Class MB
    ''' <summary>
    ''' This two-character prefix starts every field code in the class, and it is also the key
    ''' handed to TableMap.Item in the Table property. Because these are Const values, the strings
    ''' are compiled into the code that reads them, so changing one takes effect only where that
    ''' code is rebuilt.
    ''' </summary>
    Public Const TableID As String = "8F"
    Public Const BestellNr As String = "8F000"
    Public Const BeNr As String = "8F650"
    ''' <summary>
    ''' Status and the three dates at 801 to 803 fill the 800 block. Most classes in this file place
    ''' their own data fields in that block and keep the 900 block for the fields named Changed,
    ''' Created, Modified and so on.
    ''' </summary>
    Public Const Status As String = "8F800"
    Public Const DateBestellung As String = "8F801"
    Public Const DateLieferung As String = "8F802"
    Public Const DateRechnung As String = "8F803"
    Public Const RechnungsNr As String = "8F804"
    Public Const Bemerkung As String = "8F805"
    ''' <summary>
    ''' Changed 900, ReplicationDate 901, Created 903, CreatedBy 904, Modified 907 and ModifiedBy
    ''' 908 carry the same suffixes in most classes. Joining any TableID with one of these suffixes
    ''' therefore gives the same-named field wherever that class declares it. DL is the exception
    ''' for 903 and 904.
    ''' </summary>
    Public Const Changed As String = "8F900"
    Public Const ReplicationDate As String = "8F901"
    Public Const Created As String = "8F903"
    Public Const CreatedBy As String = "8F904"
    Public Const Modified As String = "8F907"
    Public Const ModifiedBy As String = "8F908"
    Public Const ExtID As String = "8F912"
    ''' <summary>
    ''' Owner is at 999, the highest suffix, in every class of this file.
    ''' </summary>
    Public Const Owner As String = "8F999"
    ''' <summary>
    ''' Each read calls TableMap.Item again; nothing is cached. Every class below repeats this
    ''' property unchanged, so it returns a different entry only because TableID differs; a copied
    ''' class must get its own TableID.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            ' Passing the constant rather than a literal keeps the lookup key and the field
            ' prefixes tied to one value.
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 8G. ArtikelNr and BestellNr use suffixes made of 6 plus two characters instead
''' of 8xx codes, while Anzahl is the only field in the 800 block.
''' </summary>
Public Class MP
    Public Const TableID As String = "8G"
    Public Const ID As String = "8G000"
    Public Const ArtikelNr As String = "8G68E"
    ''' <summary>
    ''' The suffix 68F ends in 8F, MB's TableID, and the name matches MB's 000 field. This tie
    ''' exists only in the literal text.
    ''' </summary>
    Public Const BestellNr As String = "8G68F"
    Public Const Anzahl As String = "8G800"
    Public Const Changed As String = "8G900"
    Public Const ReplicationDate As String = "8G901"
    Public Const Created As String = "8G903"
    Public Const CreatedBy As String = "8G904"
    Public Const Modified As String = "8G907"
    Public Const ModifiedBy As String = "8G908"
    Public Const ExtID As String = "8G912"
    Public Const Owner As String = "8G999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' The largest class here, for table 90. Its fields spread over 001 to 007, several 6xx codes, an
''' 800 block running from 800 to 837, the 9xx fields and the config codes 914 to 917. The
''' declaration order does not follow numeric order.
''' </summary>
Public Class RE
    Public Const TableID As String = "90"
    Public Const ID As String = "90000"
    Public Const ReportName As String = "90001"
    Public Const FileName As String = "90002"
    Public Const Query As String = "90003"
    Public Const Parameter As String = "90004"
    Public Const Category As String = "90005"
    Public Const Header As String = "90006"
    Public Const Footer As String = "90007"
    ''' <summary>
    ''' BelegTyp, Group, Language and MasterReportId use 6xx suffixes. Group's 697 ends in 97, RG's
    ''' TableID, and MasterReportId's 690 ends in 90, this class's own TableID.
    ''' </summary>
    Public Const BelegTyp As String = "90656"
    Public Const Group As String = "90697"
    Public Const Language As String = "90606"
    Public Const MasterReportId As String = "90690"
    Public Const ReportData As String = "90800"
    Public Const ReportType As String = "90801"
    Public Const ArchivSendSMS As String = "90802"
    Public Const ArchivSMSText As String = "90803"
    Public Const ArchivSendEMail As String = "90804"
    Public Const ArchivEMailSubject As String = "90805"
    Public Const ArchivEMailBody As String = "90806"
    Public Const ArchivFriendlyName As String = "90807"
    Public Const ArchivSubject As String = "90808"
    Public Const Description As String = "90809"
    Public Const Image As String = "90810"
    Public Const ImageType As String = "90811"
    Public Const EServiceExportFormat As String = "90812"
    Public Const AttachmentReportIDs As String = "90813"
    Public Const CategoryOwners As String = "90814"
    Public Const PrintFlags As String = "90815"
    Public Const SpecificPrinter As String = "90816"
    ''' <summary>
    ''' Because of Obsolete, code that still reads VersionDate compiles with a warning. The constant
    ''' keeps 90817 in use, so giving 817 to a new field would make that field indistinguishable
    ''' from VersionDate.
    ''' </summary>
    <Obsolete>
    Public Const VersionDate As String = "90817"
    Public Const ReportDataBinary As String = "90818"
    Public Const StationaryID As String = "90819"
    Public Const ArchivEMailFrom As String = "90820"
    Public Const Script As String = "90821"
    Public Const SubCategory As String = "90822"
    Public Const EditablePDFFields As String = "90823"
    Public Const ArchiveFlags As String = "90824"
    Public Const ArchivEMailToFieldId As String = "90825"
    Public Const ArchivEMailCoverId As String = "90826"
    Public Const Adressverwendung As String = "90827"
    Public Const CategoryCompany As String = "90828"
    Public Const ArchiveTableId As String = "90829"
    Public Const ArchivEMailCcFieldId As String = "90830"
    Public Const ArchivEMailBccFieldId As String = "90831"
    Public Const LetterReason As String = "90832"
    Public Const EBriefBeilagen As String = "90833"
    Public Const EBriefAdditionalConfig As String = "90834"
    Public Const ArchivEMailReplyTo As String = "90835"
    Public Const QueryDefinition As String = "90836"
    Public Const EvaluationTableId As String = "90837"
    Public Const Changed As String = "90900"
    Public Const ReplicationDate As String = "90901"
    Public Const Created As String = "90903"
    Public Const CreatedBy As String = "90904"
    Public Const Modified As String = "90907"
    Public Const ModifiedBy As String = "90908"
    ''' <summary>
    ''' The brackets let ReadOnly, a Visual Basic keyword, serve as the constant's name. Its suffix
    ''' 906 lies between CreatedBy 904 and Modified 907 even though it is declared after them.
    ''' </summary>
    Public Const [ReadOnly] As String = "90906"
    ''' <summary>
    ''' ConfigHash 914, ConfigIgnore 915, Version 916 and ConfigPath 917 keep these suffixes in
    ''' every class that has them. Not every class has all four; PM, for example, has only 914 and
    ''' 917.
    ''' </summary>
    Public Const ConfigHash As String = "90914"
    Public Const ConfigIgnore As String = "90915"
    Public Const Version As String = "90916"
    Public Const ConfigPath As String = "90917"
    Public Const Owner As String = "90999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 91, holding XML at 001 and OrigXML at 801. Angepasst at 500 is one of only two
''' 5xx suffixes in this file; UG.FullName is the other.
''' </summary>
Public Class CF
    Public Const TableID As String = "91"
    Public Const ID As String = "91000"
    Public Const XML As String = "91001"
    Public Const Angepasst As String = "91500"
    Public Const OrigXML As String = "91801"
    Public Const Type As String = "91802"
    Public Const Code As String = "91803"
    Public Const Comment As String = "91804"
    Public Const Changed As String = "91900"
    Public Const ReplicationDate As String = "91901"
    Public Const Created As String = "91903"
    Public Const CreatedBy As String = "91904"
    Public Const Modified As String = "91907"
    Public Const ModifiedBy As String = "91908"
    Public Const ConfigHash As String = "91914"
    Public Const ConfigIgnore As String = "91915"
    Public Const Version As String = "91916"
    Public Const ConfigPath As String = "91917"
    Public Const Owner As String = "91999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 92. Its own fields use the low suffixes 001 to 004 rather than the 800 block,
''' and it declares no config codes.
''' </summary>
Public Class CR
    Public Const TableID As String = "92"
    Public Const ID As String = "92000"
    Public Const FondsID As String = "92001"
    Public Const VertragsNr As String = "92002"
    Public Const Rule As String = "92003"
    Public Const ToDo As String = "92004"
    Public Const Changed As String = "92900"
    Public Const ReplicationDate As String = "92901"
    Public Const Created As String = "92903"
    Public Const CreatedBy As String = "92904"
    Public Const Modified As String = "92907"
    Public Const ModifiedBy As String = "92908"
    Public Const Owner As String = "92999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 93, where the 000 field is named Key, Value sits at 001 and Category at 800.
''' ConfigHash and ConfigPath appear here without ConfigIgnore or Version.
''' </summary>
Public Class PM
    Public Const TableID As String = "93"
    Public Const Key As String = "93000"
    Public Const Value As String = "93001"
    Public Const Category As String = "93800"
    Public Const Changed As String = "93900"
    Public Const ReplicationDate As String = "93901"
    Public Const Created As String = "93903"
    Public Const CreatedBy As String = "93904"
    Public Const Modified As String = "93907"
    Public Const ModifiedBy As String = "93908"
    Public Const ConfigHash As String = "93914"
    Public Const ConfigPath As String = "93917"
    Public Const Owner As String = "93999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 94. It shares Table_ID at 001, UniqueID at 002 and WVID at 678 with LO, keeps a
''' single Data field where LO has DataOld and DataNew, and declares no Modified fields.
''' </summary>
Public Class DL
    Public Const TableID As String = "94"
    Public Const ID As String = "94000"
    ''' <summary>
    ''' The underscore is needed because a constant named Table would clash with the shared Table
    ''' property declared in the same class.
    ''' </summary>
    Public Const Table_ID As String = "94001"
    Public Const UniqueID As String = "94002"
    Public Const Data As String = "94003"
    ''' <summary>
    ''' LO.WVID uses the same suffix, 678.
    ''' </summary>
    Public Const WVID As String = "94678"
    Public Const Changed As String = "94900"
    Public Const ReplicationDate As String = "94901"
    ''' <summary>
    ''' Here 903 and 904 are named Deleted and DeletedBy, while other classes use Created and
    ''' CreatedBy for the same suffixes. A shared suffix therefore does not guarantee a shared name
    ''' or use.
    ''' </summary>
    Public Const Deleted As String = "94903"
    Public Const DeletedBy As String = "94904"
    Public Const Owner As String = "94999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 95, one of the smallest classes. It has ID, GUID and LicenseKey, and from the
''' 900 block only Changed and ReplicationDate, with Owner at 999.
''' </summary>
Public Class LC
    Public Const TableID As String = "95"
    Public Const ID As String = "95000"
    Public Const GUID As String = "95001"
    Public Const LicenseKey As String = "95002"
    Public Const Changed As String = "95900"
    Public Const ReplicationDate As String = "95901"
    Public Const Owner As String = "95999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 96. Counter, ReservedFor, Value, Pattern and Web fill 800 to 804 and, like LC,
''' the class has no Created or Modified fields.
''' </summary>
Public Class CC
    Public Const TableID As String = "96"
    Public Const ID As String = "96000"
    Public Const Counter As String = "96800"
    Public Const ReservedFor As String = "96801"
    Public Const Value As String = "96802"
    Public Const Pattern As String = "96803"
    Public Const Web As String = "96804"
    Public Const Changed As String = "96900"
    Public Const ReplicationDate As String = "96901"
    Public Const Owner As String = "96999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 97, whose 000 field is named Group. RE.Group's suffix 697 ends in this TableID.
''' The class has ConfigHash, Version and ConfigPath but no ConfigIgnore.
''' </summary>
Public Class RG
    Public Const TableID As String = "97"
    Public Const Group As String = "97000"
    Public Const Desc As String = "97001"
    Public Const Hidden As String = "97800"
    Public Const MainGroup As String = "97801"
    Public Const Changed As String = "97900"
    Public Const ReplicationDate As String = "97901"
    Public Const Created As String = "97903"
    Public Const CreatedBy As String = "97904"
    Public Const Modified As String = "97907"
    Public Const ModifiedBy As String = "97908"
    Public Const ConfigHash As String = "97914"
    Public Const Version As String = "97916"
    Public Const ConfigPath As String = "97917"
    Public Const Owner As String = "97999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 98, whose 000 field is also named Group. Six fields elsewhere use the suffix
''' 698, ending in 98: RS.Username, UP.Username, UG.Group, KF.User, IP.AssignedTo and ZU.UserName.
''' </summary>
Public Class US
    Public Const TableID As String = "98"
    Public Const Group As String = "98000"
    ''' <summary>
    ''' Like Format at 815 below, this constant is Obsolete, so references compile with a warning.
    ''' The suffix 606 is also used, without the attribute, by RE.Language and CS.Language.
    ''' </summary>
    <Obsolete>
    Public Const Language As String = "98606"
    Public Const EntryType As String = "98800"
    Public Const FullName As String = "98801"
    Public Const Kuerzel As String = "98802"
    Public Const Telefon As String = "98803"
    Public Const Telefax As String = "98804"
    Public Const EMail As String = "98805"
    Public Const Signature As String = "98806"
    Public Const GroupPrio As String = "98807"
    Public Const Position As String = "98808"
    Public Const Passwort As String = "98809"
    Public Const SignatureImage As String = "98810"
    Public Const SignatureImageType As String = "98811"
    Public Const UserMenue As String = "98812"
    Public Const APIKey As String = "98813"
    Public Const KeyValidUntil As String = "98814"
    <Obsolete>
    Public Const Format As String = "98815"
    Public Const Locale As String = "98816"
    Public Const TelMobile As String = "98817"
    Public Const TwoFactorAuthMethod As String = "98818"
    Public Const TwoFactorAuthParameter As String = "98819"
    Public Const Changed As String = "98900"
    Public Const ReplicationDate As String = "98901"
    Public Const Created As String = "98903"
    Public Const CreatedBy As String = "98904"
    Public Const Modified As String = "98907"
    Public Const ModifiedBy As String = "98908"
    Public Const ConfigHash As String = "98914"
    Public Const Version As String = "98916"
    Public Const ConfigPath As String = "98917"
    Public Const Owner As String = "98999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 99. Username at 698 ends in 98, US's TableID, and Key, Value and Element fill
''' 800 to 802. Note that Owner here is 99999.
''' </summary>
Public Class RS
    Public Const TableID As String = "99"
    Public Const ID As String = "99000"
    Public Const Username As String = "99698"
    Public Const Key As String = "99800"
    Public Const Value As String = "99801"
    Public Const Element As String = "99802"
    Public Const Changed As String = "99900"
    Public Const ReplicationDate As String = "99901"
    Public Const Created As String = "99903"
    Public Const CreatedBy As String = "99904"
    Public Const Modified As String = "99907"
    Public Const ModifiedBy As String = "99908"
    Public Const ConfigHash As String = "99914"
    Public Const Version As String = "99916"
    Public Const ConfigPath As String = "99917"
    Public Const Owner As String = "99999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9A. Group is at 698, FullName at 500 and ContainedUser at 800, so the own fields
''' span three different suffix ranges.
''' </summary>
Public Class UG
    Public Const TableID As String = "9A"
    Public Const ID As String = "9A000"
    Public Const FullName As String = "9A500"
    Public Const Group As String = "9A698"
    Public Const ContainedUser As String = "9A800"
    Public Const Changed As String = "9A900"
    Public Const ReplicationDate As String = "9A901"
    Public Const Created As String = "9A903"
    Public Const CreatedBy As String = "9A904"
    Public Const Modified As String = "9A907"
    Public Const ModifiedBy As String = "9A908"
    Public Const Owner As String = "9A999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' The brackets let AS, a Visual Basic keyword, be the class name. Unqualified references need the
''' same brackets, as in [AS].TableID. The 000 field is named Action.
''' </summary>
Public Class [AS]
    Public Const TableID As String = "9B"
    Public Const Action As String = "9B000"
    Public Const SessionID As String = "9B800"
    Public Const HostName As String = "9B801"
    Public Const ProcessID As String = "9B802"
    Public Const Changed As String = "9B900"
    Public Const ReplicationDate As String = "9B901"
    Public Const Created As String = "9B903"
    Public Const CreatedBy As String = "9B904"
    Public Const Modified As String = "9B907"
    Public Const ModifiedBy As String = "9B908"
    Public Const Owner As String = "9B999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9C. It shares 001, 002 and 678 with DL, stores DataOld and DataNew where DL has
''' one Data field, and has Created but no Modified fields.
''' </summary>
Public Class LO
    Public Const TableID As String = "9C"
    Public Const ID As String = "9C000"
    Public Const Table_ID As String = "9C001"
    Public Const UniqueID As String = "9C002"
    Public Const DataOld As String = "9C003"
    Public Const DataNew As String = "9C004"
    Public Const Action As String = "9C005"
    Public Const WVID As String = "9C678"
    Public Const Changed As String = "9C900"
    Public Const ReplicationDate As String = "9C901"
    Public Const Created As String = "9C903"
    Public Const CreatedBy As String = "9C904"
    Public Const Owner As String = "9C999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9D. The 800 to 810 block holds the script and run values, namely NextRun,
''' Intervall, LastRun, LastRunEnd, RunCounter, Disabled and so on. Of the config codes only
''' ConfigHash and ConfigPath appear.
''' </summary>
Public Class BJ
    Public Const TableID As String = "9D"
    Public Const ID As String = "9D000"
    Public Const ScriptModule As String = "9D800"
    Public Const Script As String = "9D801"
    Public Const NextRun As String = "9D802"
    Public Const Intervall As String = "9D803"
    Public Const LastRun As String = "9D804"
    Public Const LastRunEnd As String = "9D805"
    Public Const RunCounter As String = "9D806"
    Public Const Disabled As String = "9D807"
    Public Const Parameters As String = "9D808"
    Public Const Flags As String = "9D809"
    Public Const LastRunResult As String = "9D810"
    Public Const Changed As String = "9D900"
    Public Const ReplicationDate As String = "9D901"
    Public Const Created As String = "9D903"
    Public Const CreatedBy As String = "9D904"
    Public Const Modified As String = "9D907"
    Public Const ModifiedBy As String = "9D908"
    Public Const ConfigHash As String = "9D914"
    Public Const ConfigPath As String = "9D917"
    Public Const Owner As String = "9D999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9E. MarketingAction at 69G ends in 9G, MC's TableID, and Report1 to Report5 take
''' the consecutive suffixes 808 to 812.
''' </summary>
Public Class KP
    Public Const TableID As String = "9E"
    Public Const ID As String = "9E000"
    Public Const MarketingAction As String = "9E69G"
    Public Const Name As String = "9E800"
    Public Const Description As String = "9E801"
    Public Const LastRun As String = "9E802"
    Public Const RecipientSource As String = "9E803"
    Public Const RecipientReport As String = "9E804"
    Public Const RecipientQuery As String = "9E805"
    Public Const RecipientTable As String = "9E806"
    Public Const Action As String = "9E807"
    Public Const Report1 As String = "9E808"
    Public Const Report2 As String = "9E809"
    Public Const Report3 As String = "9E810"
    Public Const Report4 As String = "9E811"
    Public Const Report5 As String = "9E812"
    Public Const Printer As String = "9E813"
    Public Const Archive As String = "9E814"
    Public Const OpenFiles As String = "9E815"
    Public Const ExportDir As String = "9E816"
    Public Const SMSText As String = "9E817"
    Public Const EventData As String = "9E818"
    Public Const OpenMasterFile As String = "9E819"
    Public Const AllowedTables As String = "9E820"
    Public Const IdenticalForAllRecipient As String = "9E821"
    Public Const DateiUploadSettings As String = "9E822"
    Public Const MiscSettings As String = "9E823"
    Public Const PrePostScript As String = "9E824"
    Public Const RecipientData As String = "9E825"
    Public Const Changed As String = "9E900"
    Public Const ReplicationDate As String = "9E901"
    Public Const Created As String = "9E903"
    Public Const CreatedBy As String = "9E904"
    Public Const Modified As String = "9E907"
    Public Const ModifiedBy As String = "9E908"
    Public Const Owner As String = "9E999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

Public Class SL
    Public Const TableID As String = "9F"
    Public Const ID As String = "9F000"
    Public Const Severity As String = "9F001"
    Public Const Subsystem As String = "9F002"
    Public Const Message As String = "9F003"
    Public Const VerboseMessage As String = "9F004"
    Public Const Changed As String = "9F900"
    Public Const ReplicationDate As String = "9F901"
    Public Const Created As String = "9F903"
    Public Const CreatedBy As String = "9F904"
    Public Const Owner As String = "9F999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9G. Zahlfirma, ProvType, Produkt, Tarif and Coupon use 6xx suffixes declared out
''' of numeric order (623, 633, 621, 629, 690), and Coupon's 690 ends in 90, RE's TableID.
''' </summary>
Public Class MC
    Public Const TableID As String = "9G"
    Public Const ID As String = "9G000"
    Public Const Zahlfirma As String = "9G623"
    Public Const ProvType As String = "9G633"
    Public Const Produkt As String = "9G621"
    Public Const Tarif As String = "9G629"
    Public Const Coupon As String = "9G690"
    Public Const ValidFrom As String = "9G800"
    Public Const ValidUntil As String = "9G801"
    Public Const Limit As String = "9G802"
    Public Const CalcValue As String = "9G803"
    Public Const CalcUnit As String = "9G804"
    Public Const Message As String = "9G805"
    Public Const Processdef As String = "9G806"
    Public Const Name As String = "9G807"
    Public Const Description As String = "9G808"
    Public Const MinSumInvestments As String = "9G809"
    ''' <summary>
    ''' MinInvestmentSum at 810 is a different code from MinSumInvestments at 809 despite the
    ''' similar names.
    ''' </summary>
    Public Const MinInvestmentSum As String = "9G810"
    Public Const MinInvestmentCount As String = "9G811"
    Public Const MaxInvestmentCount As String = "9G812"
    Public Const DiscountType As String = "9G813"
    Public Const Changed As String = "9G900"
    Public Const ReplicationDate As String = "9G901"
    Public Const Created As String = "9G903"
    Public Const CreatedBy As String = "9G904"
    Public Const Modified As String = "9G907"
    Public Const ModifiedBy As String = "9G908"
    Public Const Owner As String = "9G999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9H. Name, Script, Description, ScriptRunner, Sequential, Multischedule and
''' CodeType fill 800 to 806, followed by ConfigHash, Version and ConfigPath without ConfigIgnore.
''' </summary>
Public Class WS
    Public Const TableID As String = "9H"
    Public Const ID As String = "9H000"
    Public Const Name As String = "9H800"
    Public Const Script As String = "9H801"
    Public Const Description As String = "9H802"
    Public Const ScriptRunner As String = "9H803"
    Public Const Sequential As String = "9H804"
    Public Const Multischedule As String = "9H805"
    Public Const CodeType As String = "9H806"
    Public Const Changed As String = "9H900"
    Public Const ReplicationDate As String = "9H901"
    Public Const Created As String = "9H903"
    Public Const CreatedBy As String = "9H904"
    Public Const Modified As String = "9H907"
    Public Const ModifiedBy As String = "9H908"
    Public Const ConfigHash As String = "9H914"
    Public Const Version As String = "9H916"
    Public Const ConfigPath As String = "9H917"
    Public Const Owner As String = "9H999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9I. It has a Key and Value pair at 800 and 801 with Username at 698, laid out
''' like RS but without Element and without Created or Modified fields.
''' </summary>
Public Class UP
    Public Const TableID As String = "9I"
    Public Const ID As String = "9I000"
    Public Const Username As String = "9I698"
    Public Const Key As String = "9I800"
    Public Const Value As String = "9I801"
    Public Const Changed As String = "9I900"
    Public Const ReplicationDate As String = "9I901"
    Public Const Owner As String = "9I999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9J. Suffix 800 is unused, Rank1Fields to Rank5Fields take 802 to 806, and 808
''' and 809 are skipped before StaticFilter at 810.
''' </summary>
Public Class SX
    Public Const TableID As String = "9J"
    Public Const ID As String = "9J000"
    Public Const TitleField As String = "9J801"
    Public Const Rank1Fields As String = "9J802"
    Public Const Rank2Fields As String = "9J803"
    Public Const Rank3Fields As String = "9J804"
    Public Const Rank4Fields As String = "9J805"
    Public Const Rank5Fields As String = "9J806"
    Public Const BulkSize As String = "9J807"
    Public Const StaticFilter As String = "9J810"
    Public Const EnableAISearch As String = "9J811"
    Public Const Changed As String = "9J900"
    Public Const ReplicationDate As String = "9J901"
    Public Const Owner As String = "9J999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9K. User is declared after the 800 fields yet keeps the same 698 suffix as
''' RS.Username.
''' </summary>
Public Class KF
    Public Const TableID As String = "9K"
    Public Const ID As String = "9K000"
    Public Const Type As String = "9K800"
    Public Const Name As String = "9K801"
    Public Const Definition As String = "9K802"
    Public Const User As String = "9K698"
    Public Const Changed As String = "9K900"
    Public Const ReplicationDate As String = "9K901"
    Public Const Created As String = "9K903"
    Public Const CreatedBy As String = "9K904"
    Public Const Modified As String = "9K907"
    Public Const ModifiedBy As String = "9K908"
    Public Const Owner As String = "9K999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9R. The TableIDs jump from 9K to 9R in declaration order, while 9L and 9M are
''' declared further down by IW and IP. Order of declaration has no effect on the values.
''' </summary>
Public Class CK
    Public Const TableID As String = "9R"
    Public Const ID As String = "9R000"
    Public Const Key As String = "9R800"
    Public Const Type As String = "9R801"
    Public Const TargetTable As String = "9R802"
    Public Const DisplayRestriction As String = "9R803"
    Public Const ValidFrom As String = "9R804"
    Public Const ValidUntil As String = "9R805"
    Public Const Changed As String = "9R900"
    Public Const ReplicationDate As String = "9R901"
    Public Const Created As String = "9R903"
    Public Const CreatedBy As String = "9R904"
    Public Const Modified As String = "9R907"
    Public Const ModifiedBy As String = "9R908"
    Public Const ConfigHash As String = "9R914"
    Public Const Version As String = "9R916"
    Public Const ConfigPath As String = "9R917"
    Public Const Owner As String = "9R999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9S. Language at 606 and FileSequence at 67Q use 6xx suffixes, and Type and
''' FreeKey are marked Obsolete, so using them compiles with a warning.
''' </summary>
Public Class CS
    Public Const TableID As String = "9S"
    Public Const ID As String = "9S000"
    Public Const Language As String = "9S606"
    Public Const FileSequence As String = "9S67Q"
    Public Const Key As String = "9S800"
    Public Const Content As String = "9S801"
    <Obsolete>
    Public Const Type As String = "9S802"
    ''' <summary>
    ''' The TargetID, TargetOwner and TargetTable trio recurs in UE, XX and IP but not always at
    ''' these suffixes: UE uses 810 to 812 and IP uses 801 to 803. A suffix taken from one class
    ''' must be checked before reuse in another.
    ''' </summary>
    Public Const TargetID As String = "9S803"
    Public Const TargetOwner As String = "9S804"
    Public Const TargetTable As String = "9S805"
    <Obsolete>
    Public Const FreeKey As String = "9S806"
    Public Const Country As String = "9S807"
    Public Const Published As String = "9S808"
    Public Const DeletionDate As String = "9S809"
    Public Const PortalKey As String = "9S810"
    Public Const Changed As String = "9S900"
    Public Const ReplicationDate As String = "9S901"
    Public Const Created As String = "9S903"
    Public Const CreatedBy As String = "9S904"
    Public Const Modified As String = "9S907"
    Public Const ModifiedBy As String = "9S908"
    Public Const ConfigHash As String = "9S914"
    Public Const Version As String = "9S916"
    Public Const ConfigPath As String = "9S917"
    Public Const Owner As String = "9S999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9T, whose 000 field is TicketNr. Suffix 808 is skipped between FixedInVersion at
''' 807 and ReleaseNotes at 809.
''' </summary>
Public Class TS
    Public Const TableID As String = "9T"
    Public Const TicketNr As String = "9T000"
    Public Const Betreff As String = "9T800"
    Public Const Bemerkung As String = "9T801"
    Public Const Typ As String = "9T802"
    Public Const Priority As String = "9T803"
    Public Const Status As String = "9T804"
    Public Const Assigned As String = "9T805"
    Public Const StableInVersion As String = "9T806"
    Public Const FixedInVersion As String = "9T807"
    Public Const ReleaseNotes As String = "9T809"
    Public Const Category As String = "9T810"
    Public Const BillingSum As String = "9T811"
    Public Const HourlyRate As String = "9T812"
    Public Const ApprovedBy As String = "9T813"
    Public Const ApprovedAt As String = "9T814"
    Public Const RequestedCompletion As String = "9T815"
    Public Const Changed As String = "9T900"
    Public Const ReplicationDate As String = "9T901"
    Public Const Created As String = "9T903"
    Public Const CreatedBy As String = "9T904"
    Public Const Modified As String = "9T907"
    Public Const ModifiedBy As String = "9T908"
    Public Const Owner As String = "9T999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9U. Suffixes 800 and 806 to 809 are unused, with TargetID, TargetOwner and
''' TargetTable placed at 810 to 812.
''' </summary>
Public Class UE
    Public Const TableID As String = "9U"
    Public Const ID As String = "9U000"
    Public Const Name As String = "9U801"
    Public Const Description As String = "9U802"
    Public Const Type As String = "9U803"
    Public Const SubType As String = "9U804"
    Public Const TestData As String = "9U805"
    Public Const TargetID As String = "9U810"
    Public Const TargetOwner As String = "9U811"
    Public Const TargetTable As String = "9U812"
    Public Const Changed As String = "9U900"
    Public Const ReplicationDate As String = "9U901"
    Public Const Created As String = "9U903"
    Public Const CreatedBy As String = "9U904"
    Public Const Modified As String = "9U907"
    Public Const ModifiedBy As String = "9U908"
    Public Const Owner As String = "9U999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9V. Element, Hash and Branch fill 800 to 802, alongside Changed through
''' ModifiedBy and Owner, with no config codes.
''' </summary>
Public Class CE
    Public Const TableID As String = "9V"
    Public Const ID As String = "9V000"
    Public Const Element As String = "9V800"
    Public Const Hash As String = "9V801"
    Public Const Branch As String = "9V802"
    Public Const Changed As String = "9V900"
    Public Const ReplicationDate As String = "9V901"
    Public Const Created As String = "9V903"
    Public Const CreatedBy As String = "9V904"
    Public Const Modified As String = "9V907"
    Public Const ModifiedBy As String = "9V908"
    Public Const Owner As String = "9V999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9W, whose 000 field is PackageName. TargetID, TargetOwner and TargetTable sit at
''' 803 to 805 as in CS, leaving 801 and 802 unused.
''' </summary>
Public Class XX
    Public Const TableID As String = "9W"
    Public Const PackageName As String = "9W000"
    Public Const PackageVersion As String = "9W800"
    Public Const TargetID As String = "9W803"
    Public Const TargetOwner As String = "9W804"
    Public Const TargetTable As String = "9W805"
    Public Const References As String = "9W806"
    Public Const Changed As String = "9W900"
    Public Const ReplicationDate As String = "9W901"
    Public Const Created As String = "9W903"
    Public Const CreatedBy As String = "9W904"
    Public Const Modified As String = "9W907"
    Public Const ModifiedBy As String = "9W908"
    Public Const Owner As String = "9W999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9L, declared after 9W. It and IP are the only classes here with Verified at 910
''' and VerifiedBy at 911, and 805 is skipped between CountErrors and Description.
''' </summary>
Public Class IW
    Public Const TableID As String = "9L"
    Public Const ID As String = "9L000"
    Public Const Name As String = "9L800"
    Public Const CheckRun As String = "9L801"
    Public Const CheckRunType As String = "9L802"
    Public Const CheckRunSource As String = "9L803"
    Public Const CountErrors As String = "9L804"
    Public Const Description As String = "9L806"
    Public Const Changed As String = "9L900"
    Public Const ReplicationDate As String = "9L901"
    Public Const Created As String = "9L903"
    Public Const CreatedBy As String = "9L904"
    Public Const Modified As String = "9L907"
    Public Const ModifiedBy As String = "9L908"
    Public Const Verified As String = "9L910"
    Public Const VerifiedBy As String = "9L911"
    Public Const Owner As String = "9L999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table 9M. CheckRunID at 69L ends in 9L, IW's TableID, and AssignedTo at 698 ends in
''' 98, US's TableID.
''' </summary>
Public Class IP
    Public Const TableID As String = "9M"
    Public Const ID As String = "9M000"
    Public Const CheckRunID As String = "9M69L"
    Public Const AssignedTo As String = "9M698"
    Public Const CheckResultCode As String = "9M800"
    Public Const TargetID As String = "9M801"
    Public Const TargetOwner As String = "9M802"
    Public Const TargetTable As String = "9M803"
    Public Const TargetName As String = "9M804"
    Public Const Status As String = "9M805"
    Public Const Comment As String = "9M806"
    Public Const Changed As String = "9M900"
    Public Const ReplicationDate As String = "9M901"
    Public Const Created As String = "9M903"
    Public Const CreatedBy As String = "9M904"
    Public Const Modified As String = "9M907"
    Public Const ModifiedBy As String = "9M908"
    Public Const Verified As String = "9M910"
    Public Const VerifiedBy As String = "9M911"
    Public Const Owner As String = "9M999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table A0, the first TableID here that starts with a letter. AutostartCondition at 806
''' is Obsolete, and all four config codes 914 to 917 are present.
''' </summary>
Public Class PZ
    Public Const TableID As String = "A0"
    Public Const ID As String = "A0000"
    Public Const Name As String = "A0800"
    Public Const Description As String = "A0801"
    Public Const DesignerInfos As String = "A0802"
    Public Const MaxActiveProcessesPerRecipient As String = "A0803"
    Public Const PossibleAttributes As String = "A0804"
    Public Const Hidden As String = "A0805"
    <Obsolete>
    Public Const AutostartCondition As String = "A0806"
    Public Const TargetTables As String = "A0807"
    Public Const Processor As String = "A0808"
    Public Const EndOnLogoff As String = "A0809"
    Public Const Flags As String = "A0810"
    Public Const Type As String = "A0811"
    Public Const FrontdeskRightName As String = "A0812"
    Public Const Changed As String = "A0900"
    Public Const ReplicationDate As String = "A0901"
    Public Const Created As String = "A0903"
    Public Const CreatedBy As String = "A0904"
    Public Const Modified As String = "A0907"
    Public Const ModifiedBy As String = "A0908"
    Public Const ConfigHash As String = "A0914"
    Public Const ConfigIgnore As String = "A0915"
    Public Const Version As String = "A0916"
    Public Const ConfigPath As String = "A0917"
    Public Const Owner As String = "A0999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table A1. PZID at 6A0 ends in A0, PZ's TableID, and UserName uses the same 698 suffix
''' found in RS, UP and others.
''' </summary>
Public Class ZU
    Public Const TableID As String = "A1"
    Public Const ID As String = "A1000"
    Public Const UserName As String = "A1698"
    Public Const PZID As String = "A16A0"
    Public Const IsStarter As String = "A1800"
    Public Const Name As String = "A1801"
    Public Const SpecialForm As String = "A1802"
    Public Const DesignerInfos As String = "A1803"
    Public Const DefaultPriority As String = "A1804"
    Public Const UserTable As String = "A1805"
    Public Const Description As String = "A1806"
    Public Const IsTerminate As String = "A1807"
    Public Const IsGlobalCondition As String = "A1808"
    Public Const Changed As String = "A1900"
    Public Const ReplicationDate As String = "A1901"
    Public Const Created As String = "A1903"
    Public Const CreatedBy As String = "A1904"
    Public Const Modified As String = "A1907"
    Public Const ModifiedBy As String = "A1908"
    Public Const ConfigHash As String = "A1914"
    Public Const Version As String = "A1916"
    Public Const ConfigPath As String = "A1917"
    Public Const Owner As String = "A1999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

''' <summary>
''' Codes for table A2. ZUID at 6A1 ends in A1, ZU's TableID, while TargetZUID at 802 is a plain 8xx
''' code that does not follow the 6-plus-TableID form. Sort at 816 closes the 800 block.
''' </summary>
Public Class PA
    Public Const TableID As String = "A2"
    Public Const ID As String = "A2000"
    Public Const ZUID As String = "A26A1"
    Public Const Type As String = "A2800"
    Public Const Value As String = "A2801"
    Public Const TargetZUID As String = "A2802"
    Public Const RecipientClass As String = "A2803"
    Public Const Parameter As String = "A2804"
    Public Const DesignerInfos As String = "A2805"
    Public Const AllowedAttributes As String = "A2806"
    Public Const AddAttributes As String = "A2807"
    Public Const DeleteAttributes As String = "A2808"
    Public Const StartProcessID As String = "A2809"
    Public Const StartProcessAttributes As String = "A2810"
    Public Const EventType As String = "A2811"
    Public Const EventSubject As String = "A2812"
    Public Const Condition As String = "A2813"
    Public Const Name As String = "A2814"
    Public Const XFormParameter As String = "A2815"
    Public Const Sort As String = "A2816"
    Public Const Changed As String = "A2900"
    Public Const ReplicationDate As String = "A2901"
    Public Const Created As String = "A2903"
    Public Const CreatedBy As String = "A2904"
    Public Const Modified As String = "A2907"
    Public Const ModifiedBy As String = "A2908"
    Public Const ConfigHash As String = "A2914"
    Public Const Version As String = "A2916"
    Public Const ConfigPath As String = "A2917"
    Public Const Owner As String = "A2999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap.Item(TableID)
        End Get
    End Property

End Class

End Namespace

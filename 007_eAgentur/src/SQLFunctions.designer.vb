Option Strict On
Option Explicit On


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class SQLFunctions
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("eAgentur.SQLFunctions", GetType(SQLFunctions).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Friend Shared ReadOnly Property assembly_mimevelXPforMsSqlServer() As String
        Get
            Return ResourceManager.GetString("assembly_mimevelXPforMsSqlServer", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property BankAccountHolderName() As String
        Get
            Return ResourceManager.GetString("BankAccountHolderName", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CounterValueAutoCounter() As String
        Get
            Return ResourceManager.GetString("CounterValueAutoCounter", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CounterValueAutoCounterPsql() As String
        Get
            Return ResourceManager.GetString("CounterValueAutoCounterPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CounterValuePattern() As String
        Get
            Return ResourceManager.GetString("CounterValuePattern", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CounterValuePatternPsql() As String
        Get
            Return ResourceManager.GetString("CounterValuePatternPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CreateConstraint() As String
        Get
            Return ResourceManager.GetString("CreateConstraint", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property CreateIndex() As String
        Get
            Return ResourceManager.GetString("CreateIndex", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property EncodeHtml() As String
        Get
            Return ResourceManager.GetString("EncodeHtml", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property EncodeHtmlPsql() As String
        Get
            Return ResourceManager.GetString("EncodeHtmlPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FindBlockingQueries() As String
        Get
            Return ResourceManager.GetString("FindBlockingQueries", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FKT_Config_CC_Counters_mk() As String
        Get
            Return ResourceManager.GetString("FKT_Config_CC_Counters_mk", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Fmt() As String
        Get
            Return ResourceManager.GetString("Fmt", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FormatIBAN() As String
        Get
            Return ResourceManager.GetString("FormatIBAN", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FormatNumberEx() As String
        Get
            Return ResourceManager.GetString("FormatNumberEx", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FormatNumberGerman() As String
        Get
            Return ResourceManager.GetString("FormatNumberGerman", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property FormatNumberSQLEx() As String
        Get
            Return ResourceManager.GetString("FormatNumberSQLEx", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAddressForRow() As String
        Get
            Return ResourceManager.GetString("GetAddressForRow", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdresse() As String
        Get
            Return ResourceManager.GetString("GetAdresse", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdresseEx() As String
        Get
            Return ResourceManager.GetString("GetAdresseEx", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdresseExPsql() As String
        Get
            Return ResourceManager.GetString("GetAdresseExPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressePR() As String
        Get
            Return ResourceManager.GetString("GetAdressePR", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressePrDummy() As String
        Get
            Return ResourceManager.GetString("GetAdressePrDummy", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressePrDummyPsql() As String
        Get
            Return ResourceManager.GetString("GetAdressePrDummyPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressePRPsql() As String
        Get
            Return ResourceManager.GetString("GetAdressePRPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressePsql() As String
        Get
            Return ResourceManager.GetString("GetAdressePsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressId() As String
        Get
            Return ResourceManager.GetString("GetAdressId", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressIdForEtikett() As String
        Get
            Return ResourceManager.GetString("GetAdressIdForEtikett", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressIdForEtikettPsql() As String
        Get
            Return ResourceManager.GetString("GetAdressIdForEtikettPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressIdPsql() As String
        Get
            Return ResourceManager.GetString("GetAdressIdPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetAdressIdWithDistributionLocked() As String
        Get
            Return ResourceManager.GetString("GetAdressIdWithDistributionLocked", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetContactPersonDownline() As String
        Get
            Return ResourceManager.GetString("GetContactPersonDownline", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetDatePsql() As String
        Get
            Return ResourceManager.GetString("GetDatePsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetDistance() As String
        Get
            Return ResourceManager.GetString("GetDistance", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetDistancePlzAddressId() As String
        Get
            Return ResourceManager.GetString("GetDistancePlzAddressId", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetDistanceWohnortAddressId() As String
        Get
            Return ResourceManager.GetString("GetDistanceWohnortAddressId", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetInvVDataByDateByProduct() As String
        Get
            Return ResourceManager.GetString("GetInvVDataByDateByProduct", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetMandatorStructureByDate() As String
        Get
            Return ResourceManager.GetString("GetMandatorStructureByDate", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetStrukturBeNrDownline() As String
        Get
            Return ResourceManager.GetString("GetStrukturBeNrDownline", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetUnifiedTelNo() As String
        Get
            Return ResourceManager.GetString("GetUnifiedTelNo", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetViewRiskByDate() As String
        Get
            Return ResourceManager.GetString("GetViewRiskByDate", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetZweckkonten() As String
        Get
            Return ResourceManager.GetString("GetZweckkonten", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetZweckkontenList() As String
        Get
            Return ResourceManager.GetString("GetZweckkontenList", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetZweckkontenListPsql() As String
        Get
            Return ResourceManager.GetString("GetZweckkontenListPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetZweckkontenListWithTarget() As String
        Get
            Return ResourceManager.GetString("GetZweckkontenListWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetZweckkontenPsql() As String
        Get
            Return ResourceManager.GetString("GetZweckkontenPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property GetZweckkontenWithTarget() As String
        Get
            Return ResourceManager.GetString("GetZweckkontenWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property IdListType() As String
        Get
            Return ResourceManager.GetString("IdListType", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property IdOwnerListType() As String
        Get
            Return ResourceManager.GetString("IdOwnerListType", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property IsInState() As String
        Get
            Return ResourceManager.GetString("IsInState", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property IsNumericPsql() As String
        Get
            Return ResourceManager.GetString("IsNumericPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property KeyValuePairType() As String
        Get
            Return ResourceManager.GetString("KeyValuePairType", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LENPsql() As String
        Get
            Return ResourceManager.GetString("LENPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LevenshteinScore() As String
        Get
            Return ResourceManager.GetString("LevenshteinScore", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LevenshteinScoreCLR() As String
        Get
            Return ResourceManager.GetString("LevenshteinScoreCLR", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LevenshteinScorePsql() As String
        Get
            Return ResourceManager.GetString("LevenshteinScorePsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Lookup() As String
        Get
            Return ResourceManager.GetString("Lookup", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property LookupPsql() As String
        Get
            Return ResourceManager.GetString("LookupPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Metaphone() As String
        Get
            Return ResourceManager.GetString("Metaphone", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property MetaphonePsql() As String
        Get
            Return ResourceManager.GetString("MetaphonePsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Migrate_Berechnungen() As String
        Get
            Return ResourceManager.GetString("Migrate_Berechnungen", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Min2() As String
        Get
            Return ResourceManager.GetString("Min2", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property NextAutoCounterValue() As String
        Get
            Return ResourceManager.GetString("NextAutoCounterValue", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property OffenePosten() As String
        Get
            Return ResourceManager.GetString("OffenePosten", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property OffenePostenPsql() As String
        Get
            Return ResourceManager.GetString("OffenePostenPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property OffenePostenStichtag() As String
        Get
            Return ResourceManager.GetString("OffenePostenStichtag", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property OffenePostenStichtagWithTarget() As String
        Get
            Return ResourceManager.GetString("OffenePostenStichtagWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property OffenePostenWithTarget() As String
        Get
            Return ResourceManager.GetString("OffenePostenWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property OnlyNumbers() As String
        Get
            Return ResourceManager.GetString("OnlyNumbers", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property PowerIntPsql() As String
        Get
            Return ResourceManager.GetString("PowerIntPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Regex() As String
        Get
            Return ResourceManager.GetString("Regex", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property ReplaceUmlaute() As String
        Get
            Return ResourceManager.GetString("ReplaceUmlaute", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Saldo() As String
        Get
            Return ResourceManager.GetString("Saldo", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoBeleg() As String
        Get
            Return ResourceManager.GetString("SaldoBeleg", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoBelegPsql() As String
        Get
            Return ResourceManager.GetString("SaldoBelegPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoBelegWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldoBelegWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoBet() As String
        Get
            Return ResourceManager.GetString("SaldoBet", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoBetPsql() As String
        Get
            Return ResourceManager.GetString("SaldoBetPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoFW() As String
        Get
            Return ResourceManager.GetString("SaldoFW", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoFWWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldoFWWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoList() As String
        Get
            Return ResourceManager.GetString("SaldoList", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListBet() As String
        Get
            Return ResourceManager.GetString("SaldoListBet", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListBetPsql() As String
        Get
            Return ResourceManager.GetString("SaldoListBetPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListFW() As String
        Get
            Return ResourceManager.GetString("SaldoListFW", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListFWBet() As String
        Get
            Return ResourceManager.GetString("SaldoListFWBet", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListFWWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldoListFWWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListPsql() As String
        Get
            Return ResourceManager.GetString("SaldoListPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoListWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldoListWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoPayDate() As String
        Get
            Return ResourceManager.GetString("SaldoPayDate", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoPayDateWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldoPayDateWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoPsql() As String
        Get
            Return ResourceManager.GetString("SaldoPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Saldos() As String
        Get
            Return ResourceManager.GetString("Saldos", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldosBet() As String
        Get
            Return ResourceManager.GetString("SaldosBet", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldosWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldosWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SaldoWithTarget() As String
        Get
            Return ResourceManager.GetString("SaldoWithTarget", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SetClrRights() As String
        Get
            Return ResourceManager.GetString("SetClrRights", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SetRights() As String
        Get
            Return ResourceManager.GetString("SetRights", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SetRightsPsql() As String
        Get
            Return ResourceManager.GetString("SetRightsPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SimpleCarerTree() As String
        Get
            Return ResourceManager.GetString("SimpleCarerTree", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SollProvision() As String
        Get
            Return ResourceManager.GetString("SollProvision", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SollProvisionPsql() As String
        Get
            Return ResourceManager.GetString("SollProvisionPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property StringAgg() As String
        Get
            Return ResourceManager.GetString("StringAgg", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property SXSaldo() As String
        Get
            Return ResourceManager.GetString("SXSaldo", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property TimeseriesBalance() As String
        Get
            Return ResourceManager.GetString("TimeseriesBalance", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property UnHtml() As String
        Get
            Return ResourceManager.GetString("UnHtml", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property UnHtmlPsql() As String
        Get
            Return ResourceManager.GetString("UnHtmlPsql", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property View_MU_MandatorStructure() As String
        Get
            Return ResourceManager.GetString("View_MU_MandatorStructure", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property View_RI_Risiko() As String
        Get
            Return ResourceManager.GetString("View_RI_Risiko", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Votes() As String
        Get
            Return ResourceManager.GetString("Votes", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Votes1() As String
        Get
            Return ResourceManager.GetString("Votes1", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property VW_Config_CC_Counters_upd() As String
        Get
            Return ResourceManager.GetString("VW_Config_CC_Counters_upd", resourceCulture)
        End Get
    End Property
End Class

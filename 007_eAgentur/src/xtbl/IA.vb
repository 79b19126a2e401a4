' Declares the codes of table L0 as string constants. The codes fall into three groups: one 6xx
' reference, a block of fields from L0800 to L0867, and the 9xx bookkeeping codes. Table returns
' the map entry for L0 from mdGlobals.TableMap. Constants are fixed at compile time, so changing a
' code here only reaches other assemblies that use it once they are rebuilt.
Namespace xtbl
Public Class IA
  Public Const TableID As String = "L0"

  ''' <summary>
  ''' Evaluated on every read and never cached, so it always reflects the current contents of
  ''' mdGlobals.TableMap.
  ''' </summary>
  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "L0000"
  ''' <summary>
  ''' Ends in L0, this class's own TableID, so it points at another row of the same table;
  ''' CO.ImmoAssetID (K16L0) ends in the same ID.
  ''' </summary>
  Public Const ImmoAssetID As String = "L06L0"
  Public Const Projektname as string = "L0800"
  Public Const AssetType As String = "L0801"
  Public Const AssetSubType As String = "L0802"
  Public Const Description As string = "L0803"
  Public Const Tags As string = "L0804"
  Public Const Status As string = "L0805"
  Public Const Strategy As string = "L0806"
  Public Const Condition As String = "L0807"
  Public Const Ownership As String = "L0808"
  Public Const Area As string = "L0809"
  Public Const Comment As string = "L0810"
  Public Const Level As string = "L0811"
  Public Const HouseEntrance As String = "L0812"
  Public Const FloorPlanRooms As string = "L0813"
  Public Const ConstructionYear as string = "L0814"
  Public Const ModificationYear As string = "L0815"
  Public Const PurchaseDate As string = "L0816"
  Public Const PurchasePrice As String = "L0817"
  Public Const SellingPrice As String = "L0818"
  Public Const BuildingAcquisition As string = "L0819"
  Public Const LandAcquisition As string = "L0820"
  Public Const GroundValue As string = "L0821"
  Public Const Valuation As string = "L0822"
  Public Const MarketValue As string = "L0823"
  Public Const TotalInvestment As string = "L0824"
  Public Const PriceSqm As String = "L0825"
  Public Const LeaseYield As String = "L0826"
  Public Const LandRegister As string = "L0827"
  Public Const ParcelNumber As string = "L0828"
  Public Const DistrictCourt As string = "L0829"
  Public Const LotNumber As string = "L0830"
  Public Const LRNumber as string = "L0831"
  Public Const MonumentProtection As string = "L0832"
  Public Const Leasehold As string = "L0833"
  Public Const Commitment As string = "L0834"
  Public Const RentCap As string = "L0835"
  Public Const TransferTax as string = "L0836"
  Public Const NotaryCost As string = "L0837"
  Public Const AgentCost As string = "L0838"
  Public Const Renovation As string = "L0839"
  Public Const EnergyCertificate as string = "L0840"
  Public Const EnergyEfficiency as string = "L0841"
  Public Const PrimaryEnergy as string = "L0842"
  Public Const FinalEnergy As String = "L0843"
  Public Const Insurance As string = "L0844"
  ''' <summary>
  ''' Three fields each have a Status field right after them: 845 and 846, 847 and 848, 849 and 850.
  ''' AdditionalSettlement (851) has none.
  ''' </summary>
  Public Const BuyersSettlement As String = "L0845"
  Public Const BuyersSettlementStatus As String = "L0846"
  Public Const DepositForwarding as string = "L0847"
  Public Const DepositForwardingStatus as string = "L0848"
  Public Const LeaseForwarding As string = "L0849"
  Public Const LeaseForwardingStatus As String = "L0850"
  Public Const AdditionalSettlement As String = "L0851"
  Public Const Ligitation As string = "L0852"
  ''' <summary>
  ''' These obsolete constants keep their codes L0853 to L0855, L0857 and L0858, and each use
  ''' compiles with this warning. IncidentalCostSqm (L0856) sits between them and is not obsolete.
  ''' </summary>
  <Obsolete("use PerformanceAssumption instead")>
  Public Const TargetYield As string = "L0853"
  <Obsolete("use PerformanceAssumption instead")>
  Public Const TargetPerformance42M As string = "L0854"
  <Obsolete("use PerformanceAssumption instead")>
  Public Const TargetPerformance78M As String = "L0855"
  Public Const IncidentalCostSqm As String = "L0856"
  <Obsolete("use PerformanceAssumption instead")>
  Public Const Vacancy As String = "L0857"
  <Obsolete("use PerformanceAssumption instead")>
  Public Const VacancyDate As String = "L0858"
  Public Const RentalIndex As String = "L0859"
  Public Const RentalIndexUntil As String = "L0860"
  Public Const ExitStrategy As String = "L0861"
  Public Const PurchaseType As String = "L0862"
  Public Const BeginnTransfer As String = "L0863"
  Public Const EndTransfer As String = "L0864"
  Public Const SellingDate As String = "L0865"
  ''' <summary>
  ''' L0867 is the highest 8xx code declared here, so a new field would take L0868 rather than reuse
  ''' a code held by an obsolete constant.
  ''' </summary>
  Public Const TotalPurchaseCosts As String = "L0866"
  Public Const TotalRentOnPurchase As String = "L0867"
  Public Const Changed As String = "L0900"
  Public Const ReplicationDate As String = "L0901"
  Public Const Created As String = "L0903"
  Public Const CreatedBy As String = "L0904"
  Public Const Modified As String = "L0907"
  Public Const ModifiedBy As string = "L0908"
  ''' <summary>
  ''' The suffix 912 also appears as ExtID in AC, AG, AI, CO, EA, IE, IV and TO.
  ''' </summary>
  Public Const ExtID As string = "L0912"
  Public Const Owner As string = "L0999"
End Class
End Namespace

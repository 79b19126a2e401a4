' Field-code constants for table L2 with a Table accessor over mdGlobals.TableMap. LeaseID ends in
' IV's table ID L1, and Type ends in IY's table ID L3.
Namespace xtbl
Public Class IE
  Public Const TableID As String = "L2"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "L2000"
  Public Const LeaseID As string = "L26L1"
  ''' <summary>
  ''' Unlike AC.Type or EA.Type, which are 8xx fields, this Type uses the 6xx reference form.
  ''' </summary>
  Public Const Type as string = "L26L3"
  Public Const Value As string = "L2800"
  Public Const Currency As String = "L2801"
  Public Const VAT As string = "L2802"
  Public Const Comment As string = "L2803"
  Public Const DurationStart As String = "L2804"
  Public Const DurationEnd As string = "L2805"
  Public Const PaymentPeriod As String = "L2806"
  Public Const DueDate As String = "L2807"
  Public Const PreviousAdjustment As String = "L2808"
  Public Const NextAdjustment As String = "L2809"
  Public Const Index As string = "L2810"
  Public Const IndexAdjustment As string = "L2811"
  Public Const IndexForwardingPercent As string = "L2812"
  Public Const AdjustmentType as string = "L2813"
  ''' <summary>
  ''' ValueType and ValueSqm match fields of the same name in CO (K1806, K1807), but the codes
  ''' differ.
  ''' </summary>
  Public Const ValueType as string = "L2814"
  Public Const ValueSqm as String = "L2815"
  Public Const Changed As String = "L2900"
  Public Const ReplicationDate As String = "L2901"
  Public Const Created As String = "L2903"
  Public Const CreatedBy As String = "L2904"
  Public Const Modified As String = "L2907"
  Public Const ModifiedBy As String = "L2908"
  Public Const ExtID As String = "L2912"
  Public Const Owner As string = "L2999"
End Class
End Namespace

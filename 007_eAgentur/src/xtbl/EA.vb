' Field-code constants for table K2 with a Table accessor that reads mdGlobals.TableMap each time.
' Currency, Provider and MandatorID use the 6xx form, and the remaining fields run from K2800 to
' K2820.
Namespace xtbl
Public Class EA
  Public Const TableID As String = "K2"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "K2000"
  ''' <summary>
  ''' Uses the suffix 664, the same as IC.CurrencyName (L4664).
  ''' </summary>
  Public Const Currency As String = "K2664"

  ''' <summary>
  ''' Provider and MandatorID follow the pattern TableID, then 6, then a two-character table ID, as
  ''' the other reference codes here do.
  ''' </summary>
  Public Const Provider As String = "K26B0"
  Public Const MandatorID As String = "K26H0"

  Public Const Type As string = "K2800"
  Public Const Status As string = "K2801"
  Public Const OfferDate As string = "K2802"
  Public Const OfferPrice As string = "K2803"
  Public Const Country As string = "K2804"
  Public Const ZIP As string = "K2805"
  Public Const City As string = "K2806"
  Public Const Street As string = "K2807"
  Public Const Longitude As string = "K2808"
  Public Const Latitude As String = "K2809"
  Public Const Area As String = "K2810"
  Public Const CountResidentialUnits As String = "K2811"
  Public Const CountCommercialUnits As String = "K2812"
  Public Const CountParkingSpaces As String = "K2813"
  ''' <summary>
  ''' ProviderExternal is a separate 8xx field, apart from the 6xx Provider code above.
  ''' </summary>
  Public Const ProviderExternal As String = "K2814"
  Public Const TenantData As String = "K2815"
  Public Const Comment as string = "K2816"
  Public Const RentValue As string = "K2817"
  Public Const RentValueType As string = "K2818"
  Public Const RentValueSqm As string = "K2819"
  Public Const Designation As String = "K2820"

  Public Const Changed As string = "K2900"
  Public Const Replicationdate As string = "K2901"
  Public Const Created As string = "K2903"
  Public Const CreatedBy As string = "K2904"
  Public Const Modified As string = "K2907"
  Public Const ModifiedBy As string = "K2908"
  Public Const ExtID As String = "K2912"
  Public Const Owner As string = "K2999"
End Class
End Namespace

' Field-code constants for table P7 with a Table accessor that reads mdGlobals.TableMap each time;
' AR.AssetID and PP.AssetID both end in P7, this table's ID.
Namespace xtbl
Public Class AZ
  Public Const TableID As String = "P7"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P7000"
  Public Const AddressID as string = "P76B0"
  Public Const Name As string = "P7800"
  ''' <summary>
  ''' SollKto and IstKto use the suffixes 801 and 802, the same as the fields of the same name in
  ''' PP.
  ''' </summary>
  Public Const SollKto As string = "P7801"
  Public Const IstKto As string = "P7802"
  Public Const NavKto as string = "P7803"
  Public Const Bemerkung As string = "P7804"
  Public Const ImmoNutzungsArt As string = "P7805"
  Public Const AIFMDAssetType As string = "P7806"
  Public Const AIFMDSubAssetType As string = "P7807"
  Public Const Currency as string = "P7808"
  Public Const BBkAssetType as string = "P7809"
  Public Const Changed As String = "P7900"
  Public Const Replicationdate As String = "P7901"
  Public Const Created As String = "P7903"
  Public Const CreatedBy As String = "P7904"
  Public Const Modified As String = "P7907"
  Public Const ModifiedBy As string = "P7908"
  Public Const Owner As string = "P7999"
End Class
End Namespace

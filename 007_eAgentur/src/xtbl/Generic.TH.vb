' Field codes of table S3 as constants without an As clause, each typed String by its literal,
' plus Table for the map entry.
Namespace xtbl
Public Class TH
    Public Const TableID = "S3"
    Public Const ID = "S3000"
    Public Const Responsible = "S3698"
    ''' <summary>
    ''' The two time series codes share the I2 ending and differ in the middle digit, 6 against 3,
    ''' in the same way as RV's two currency codes.
    ''' </summary>
    Public Const TimeseriesItemID = "S36I2"
    Public Const LimitTimeseriesItemID = "S33I2"
    Public Const Group = "S36S5"
    Public Const Name = "S3800"
    Public Const Description = "S3801"
    Public Const Type = "S3802"
    Public Const Value = "S3803"
    Public Const Method = "S3804"
    Public Const Tolerance = "S3805"
    Public Const LimitTimeseriesItemReason = "S3806"
    Public Const Interval = "S3807"

    Public Const Changed = "S3900"
    Public Const Replicationdate = "S3901"
    Public Const Created = "S3903"
    Public Const CreatedBy = "S3904"
    Public Const Modified = "S3907"
    Public Const ModifiedBy = "S3908"
    Public Const Owner = "S3999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace

' Accounting helpers for two tasks. One returns an accounting mandator per owner, kept in the data
' engine's cache and rebound to the caller's DataBlock. The other reads a balance through a scalar
' SQL function, choosing the plain or currency variant and passing NULL for each filter left out.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Public Module mdAccounting

    Public Function GetAccountingMandator(ByVal DataBlock As clDataBlock, ByVal strOwner As String) As clAccountingMandator
        ' The cache key depends only on the owner, so every DataBlock shares one mandator per
        ' owner.
        Dim strCacheID As String = "GetAccountingTarget:" & strOwner
        Dim Target As clAccountingMandator
        Target = TryCast(DataBlock.GetDataEngine().Cache.GetCacheEntry(strCacheID, 0), clAccountingMandator)

        If Target IsNot Nothing Then
            ' A cached instance may have been built with another DataBlock, so it is rebound to
            ' the current one before being returned.
            Target.SetDataBlock(DataBlock)
        Else
            ' cache the expense
            Target = DataBlock.GetDataEngine().Cache.GetCacheEntryOrCreate(Of clAccountingMandator)(strCacheID, New String() {"24"},
                                                                        Function()
                                                                            Return New clAccountingMandator(DataBlock, strOwner)
                                                                        End Function)
        End If

        Return Target
    End Function

    Function GetSaldoWithTarget(ByVal oDataBlock As clDataBlock, ByVal strOwner As String, ByVal nType As Integer, Optional ByVal UntilDate As Date = Nothing, Optional ByVal FromDate As Date = Nothing, Optional ByVal strAccountingTargetID As String = "", Optional ByVal strAccountingTargetOwner As String = "", Optional ByVal strCurrency As String = "PRC") As Decimal
        Dim oParameters As List(Of DbParameter) = New List(Of DbParameter)
        Dim strSQL As String = ""

        ' The default currency "PRC" uses SaldoWithTarget; any other value calls SaldoFWWithTarget
        ' and adds @Currency.
        If strCurrency = "PRC" Then
            strSQL = "SELECT dbo.SaldoWithTarget(@TargetID, @TargetOwner, @Owner, @SaldoArt, @UntilDate, @FromDate)"
        Else
            strSQL = "SELECT dbo.SaldoFWWithTarget(@Currency, @TargetID, @TargetOwner, @Owner, @SaldoArt, @UntilDate, @FromDate)"
            oParameters.Add(DBLayer.NewParameter("@Currency", strCurrency))
        End If
        oParameters.Add(DBLayer.NewParameter("@SaldoArt", nType))
        oParameters.Add(DBLayer.NewParameter("@Owner", strOwner))
        ' The target filter applies only when both the ID and the owner are non-empty; if either
        ' is missing, both are sent as NULL.
        If IsNotEmpty(strAccountingTargetID) AndAlso IsNotEmpty(strAccountingTargetOwner) Then
            oParameters.Add(DBLayer.NewParameter("@TargetID", strAccountingTargetID))
            oParameters.Add(DBLayer.NewParameter("@TargetOwner", strAccountingTargetOwner))
        Else
            oParameters.Add(DBLayer.NewParameter("@TargetID", DBNull.Value))
            oParameters.Add(DBLayer.NewParameter("@TargetOwner", DBNull.Value))
        End If
        ' An omitted date is Nothing, which equals Date.MinValue, so it is sent as NULL; an
        ' explicit MinValue is treated the same way.
        If UntilDate <> Nothing Then
            oParameters.Add(DBLayer.NewParameter("@UntilDate", UntilDate))
        Else
            oParameters.Add(DBLayer.NewParameter("@UntilDate", DBNull.Value))
        End If
        If FromDate <> Nothing Then
            oParameters.Add(DBLayer.NewParameter("@FromDate", FromDate))
        Else
            oParameters.Add(DBLayer.NewParameter("@FromDate", DBNull.Value))
        End If

        Dim obj = oDataBlock.ExecLayer.ExecuteScalar(strSQL, oParameters, -1, True)
        GetSaldoWithTarget = MakeDecimal(obj, Nothing)
    End Function


End Module

' Holds contracts that Newtonsoft.Json writes under the name "contracts". The keyed constructor
' loads one row per key from the settings' data block, but only for keys of table "20"; keys of
' other tables are skipped.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Public Class clVellezoContractsList

    Public Sub New()
        Contracts = New List(Of clVellezoContract)()
    End Sub

    Public Sub New(oSettings As clOpenDataSettings, arrContractKeys As clRowIdentifier())
        Contracts = New List(Of clVellezoContract)()

        For Each rowKey In arrContractKeys
            If rowKey.TableID = "20" Then
                Contracts.Add(New clVellezoContract(oSettings, oSettings.DataBlock.GetRow(rowKey, True)))
            End If
        Next
    End Sub

    <JsonProperty("contracts")>
    Public Property Contracts As List(Of clVellezoContract)

End Class

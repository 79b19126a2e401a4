' Wraps customers for export under a single "customers" JSON key.
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class clVellezoCustomersList

    Private _Customers As List(Of clVellezoCustomer)

    Public Sub New()
        _Customers = New List(Of clVellezoCustomer)
    End Sub
    Public Sub New(oSettings As clOpenDataSettings, arrCustomerKeys() As clRowIdentifier)
        _Customers = New List(Of clVellezoCustomer)
        ' Only identifiers of table "10" become customers, and others are skipped silently, so
        ' contract keys alone yield an empty list.
        For Each ri In arrCustomerKeys
            If (ri.TableID = "10") Then
                Customers.Add(New clVellezoCustomer(oSettings, oSettings.DataBlock.GetRow(ri, True, False)))
            End If
        Next
    End Sub


    <JsonProperty("customers")>
    Public Property Customers As List(Of clVellezoCustomer)
        Get
            Return _Customers
        End Get
        Set
            _Customers = Value
        End Set
    End Property
End Class

' Adds an exchange rate for the given foreign currency, source and date against the row key the
' task was built with, keeps the created rate in ExchangeRate, and reports success only when a
' rate came back; it is compiled only for targets other than Android and iOS.
#If TARGET_OS <> "ANDROID_MONO" AndAlso TARGET_OS <> "IOS" AndAlso TARGET_OS <> "ANDROID" Then
Imports eAgentur.Core

<TableID("64")>
Public Class clAddExchangeRateInteraction
  Inherits clInteractionTask


  Public ForeignCurrency As String
  Public ExchangeRateSource As String
  Public ExchangeRateDate As DateTime?
  Public ExchangeRate As clExchangeRate

  Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
    MyBase.New(oProgress, ri)
  End Sub

  ''' <summary>
  ''' The two-argument constructor leaves currency, source and date unset, so these fields must be
  ''' filled before the task runs.
  ''' </summary>
  Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier, strForeignCurrency As String, strExchangeRateSource As String, dExchangeRateDate As DateTime?)
    MyBase.New(oProgress, ri)
    Me.ForeignCurrency = strForeignCurrency
    Me.ExchangeRateSource = strExchangeRateSource
    Me.ExchangeRateDate = dExchangeRateDate
  End Sub

  Protected Overrides Function ProgressMax() As Integer
    Return 2
  End Function

  Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
    Me.ExchangeRate = Await clExchangeRate.AddRateAsync(DataBlock, Me.Progress, Me.ExchangeRateDate, Me.ExchangeRateSource, Me.RowIdentifer.Key, Me.ForeignCurrency)
    ' A Nothing result from AddRateAsync makes the task report failure and leaves ExchangeRate as
    ' Nothing.
    Return Me.ExchangeRate IsNot Nothing
  End Function
End Class
#End If

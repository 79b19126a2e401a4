' Builds single balance-sheet line items as XML for a Bundesbank report. A Decimal amount tagged
' with a position code is scaled to thousands, rounded to a whole number and wrapped in an element
' named after the code. The element sits in the Bundesbank direk namespace and carries attributes
' marking it as a currency amount in thousands. Zero amounts and codes outside the fixed set yield
' Nothing instead of an element, so callers get elements only for recognised codes with non-zero
' input.
Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk

    Partial Public Class clBBkAWS_Details
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Takes the position code and the full amount in currency units, and returns either one
        ''' element or Nothing.
        ''' </summary>
        Private Function GetBilanzEintrag(strID As String, nPreValue As Decimal) As XElement
            ' The check runs on the unscaled amount, so only an exact zero is skipped. A small
            ' amount such as 400 passes, becomes 0.4 after scaling, rounds to 0 and is still
            ' emitted as an element holding 0.
            If nPreValue = 0 OrElse nPreValue = 0 Then
                Return Nothing
            End If

            ' Scaling happens in Double: 12345678 becomes 12345.678, which is rounded to zero
            ' decimal places and then turned into an Integer. Negative amounts keep their sign
            ' through the division.
            Dim nValue As Integer = mdTypes.MakeInt(mdTools.RoundKfm(CDbl(nPreValue / 1000), 0))

            ' Each accepted code maps to an element of exactly that name. The codes are not
            ' contiguous: P14, P18, P26 to P28, P34 and P41 to P47 have no case and fall through
            ' to Nothing.
            Select Case strID
                Case "P08"
                    ' The xmlns attribute in the literal places the element in that namespace
                    ' rather than declaring a prefix, and the embedded expression writes the
                    ' integer as the element's text. The attributes mark the value as currency in
                    ' thousands, matching the division above. Supporting another code means adding
                    ' a case that follows this same pattern.
                    Return <P08 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P08>
                Case "P09"
                    Return <P09 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P09>
                Case "P10"
                    Return <P10 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P10>
                Case "P11"
                    Return <P11 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P11>
                Case "P12"
                    Return <P12 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P12>
                Case "P13"
                    Return <P13 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P13>
                Case "P15"
                    Return <P15 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P15>
                Case "P16"
                    Return <P16 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P16>
                Case "P17"
                    Return <P17 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P17>
                Case "P19"
                    Return <P19 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P19>
                Case "P20"
                    Return <P20 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P20>
                Case "P21"
                    Return <P21 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P21>
                Case "P22"
                    Return <P22 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P22>
                Case "P23"
                    Return <P23 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P23>
                Case "P24"
                    Return <P24 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P24>
                Case "P25"
                    Return <P25 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P25>
                Case "P29"
                    Return <P29 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P29>
                Case "P30"
                    Return <P30 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P30>
                Case "P31"
                    Return <P31 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P31>
                Case "P32"
                    Return <P32 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P32>
                Case "P33"
                    Return <P33 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P33>
                Case "P35"
                    Return <P35 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P35>
                Case "P36"
                    Return <P36 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P36>
                Case "P37"
                    Return <P37 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P37>
                Case "P38"
                    Return <P38 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P38>
                Case "P39"
                    Return <P39 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P39>
                Case "P40"
                    Return <P40 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P40>
                Case "P48"
                    Return <P48 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P48>
                Case "P49"
                    Return <P49 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P49>
                Case "P50"
                    Return <P50 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P50>
                Case "P51"
                    Return <P51 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P51>
                Case "P52"
                    Return <P52 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P52>
                Case "P53"
                    Return <P53 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P53>
                Case "P54"
                    Return <P54 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P54>
                Case "P55"
                    Return <P55 einheit="Waehrung" dimension="Tsd" xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"><%= nValue %></P55>
                ' An unrecognised code returns Nothing just like a zero amount, so the two cases
                ' look the same to the caller. LINQ to XML ignores Nothing when it is added as
                ' content, so the result can be passed straight into a parent element.
                Case Else
                    Return Nothing
            End Select
        End Function

    End Class

End Class

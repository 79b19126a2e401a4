' Builds the UNMITTELBARE-FIRMA XML element of a details row from its direct-company fields, or
' returns Nothing when no company name is set.
Partial Public Class clReportingBBkAWS
  Inherits clReportingBBk

  Partial Public Class clBBkAWS_Details
    Inherits clRowObjectsBase

    Private Function GetUmbFirma() As XElement
      ' A null or empty name yields Nothing, so the other company fields are ignored.
      If String.IsNullOrEmpty(UmbFirmaName) Then
        Return Nothing
      End If
      ' The default namespace declared here also applies to every child element.
      Dim retVal = <UNMITTELBARE-FIRMA xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01">
                     <NAME><%= clReporting.FixString(UmbFirmaName) %></NAME>
                     <%= ElementOrNothing("SITZ", clReporting.FixString(UmbFirmaSitz)) %>
                     <%= ElementOrNothing("WIRTSCHAFTSZWEIG", clReporting.FixString(UmbFirmaWirtschaftszweig)) %>
                     <%= ElementOrNothing("INTERNEFNR", UmbFirmaInterneFNr) %>
                   </UNMITTELBARE-FIRMA>
      Return retVal
    End Function

  End Class

End Class

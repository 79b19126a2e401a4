''' <summary>
''' Reads posting texts from stored records. GetPostingsText returns field 61001 of the first record
''' whose field 61000 equals the booking key. FillTransactionImportData loads the transaction row
''' and reads the stored text of its Soll posting. It splits that text into a customer part and a
''' purpose part, which it returns through the ByRef parameters.
''' </summary>
Public Class clLedgerTransactionTools

    Public Shared Function GetPostingsText(oDataBlock As clDataBlock, strBookingKey As String) As String
        Return mdTypes.MakeText(clDataEngine.GetDom_int(oDataBlock, "61001", enDOMFunction.DOMFirst, Nothing, "61000," & strBookingKey, Nothing, True))
    End Function

    ''' <param name="strCustomer">Ich bin mir bei strCustomer nicht sicher, da zumindest in den Fonds-Banken-Streamfiles das komplette Konto meistens vor dem Namen steht.</param>
    Public Shared Sub FillTransactionImportData(oDataBlock As clDataBlock, oFondsTransactionID As clRowIdentifier, ByRef strCustomer As String, ByRef strPurpose As String)
        Dim strBuffer As String = String.Empty
        Dim strCustomerPart As String = String.Empty
        Dim strTextPart As String = String.Empty
        Dim oSollBuchung As clFondsTransaction
        Dim vntPosting As String()

        oSollBuchung = New clFondsTransaction(oDataBlock, oDataBlock.GetRow(oFondsTransactionID, False, False))

        ' Field 68810 comes from the first record whose field 68000 equals the Soll posting, and
        ' is split at "|".
        vntPosting = mdToolsPrivate.Split(CStr(clDataEngine.GetDom_int(oDataBlock, "68810", enDOMFunction.DOMFirst, Nothing, "68000," & oSollBuchung.TransactionSollBuchung, Nothing, True)), "|", -1, CompareMethod.Text)
        ' Uses at most twelve parts, and skips the indexes that the split did not produce.
        For ncount As Integer = 0 To 11
            If UBound(vntPosting) >= ncount Then
                strBuffer = mdToolsPrivate.Trim(vntPosting(ncount))

                ' Parts 0 and 1 form the customer, joined with two spaces. The rest form the
                ' purpose.
                If ncount <= 1 Then
                    strCustomerPart = strCustomerPart & "  " & strBuffer
                Else
                    ' The length is measured over the whole text built so far, line breaks
                    ' included. For example, 40 characters plus a 20-character part plus 2 gives
                    ' 62, which is over 55, so the part starts a new line. After that, every later
                    ' part also starts a new line.
                    If strTextPart.Length + strBuffer.Length + 2 > 55 Then
                        strTextPart = strTextPart & vbNewLine & strBuffer
                    Else
                        strTextPart = strTextPart & "  " & strBuffer
                    End If
                End If
            End If
        Next ncount
        ' The final trim removes the two leading spaces added before the first part.
        strCustomer = mdToolsPrivate.Trim(strCustomerPart)
        strPurpose = mdToolsPrivate.Trim(strTextPart)
    End Sub

End Class

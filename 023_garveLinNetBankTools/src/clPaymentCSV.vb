Imports System.Text

''' <summary>
''' CSV- Payment-Writer - temporäre Ausgabe bis Teranet
''' </summary>
''' <remarks></remarks>
Public Class clPaymentCSV
    Inherits clPaymentReaderWriter

    ''' <summary>
    ''' Gibt einen Hinweis aus, wenn in Abhängigkeit vom ausgewählten Fälligkeitsdatum ein Fehler aufgetreten ist
    ''' </summary>
    ''' <remarks></remarks>
    Private mError As Boolean = False

    Public Sub New()

    End Sub

    Public Sub New(oData As clPaymentFile)
        MyBase.New(oData)

    End Sub


    Public Overrides Function CreateContent(bIsTest As Boolean) As String

        ' new DataTable
        Dim rs As New DataTable()
        ' Apart from "No", each column name must match a property of clPaymentTransaction,
        ' ignoring case, because the values are read by name.
        rs.Columns.Add("No", GetType(Int32))
        rs.Columns.Add("ObjectId", GetType(String))
        rs.Columns.Add("Name", GetType(String))
        rs.Columns.Add("Value", GetType(Decimal))
        rs.Columns.Add("Currency", GetType(String))
        rs.Columns.Add("PurposeComplete", GetType(String))


        rs.Columns.Add("Bankcode", GetType(String))
        rs.Columns.Add("AccountNo", GetType(String))
        rs.Columns.Add("IBAN", GetType(String))
        rs.Columns.Add("BIC", GetType(String))
        rs.Columns.Add("BankCountry", GetType(String))
        rs.Columns.Add("Street", GetType(String))
        rs.Columns.Add("Town", GetType(String))
        rs.Columns.Add("Country", GetType(String))

        ' block 1
        Dim i As Integer = 1
        'Prüfungen
        If Data.CheckedTransactions.Count = 0 Then
            Errors.SetError(New mimevel.common.csharp.MimevelError("BT-10084", "Initialisierungsfehler: Es sind keine Transaktionen (modata.Transactions) vorhanden!", "Initializationerror: There are no transactions (modata.Transactions)!"))
        End If

        If Not Errors.IsError() Then

            ' i counts only exported rows. It starts at 1 and is passed as the transaction ID.
            For Each oTrans As clPaymentTransaction In Data.CheckedTransactions
                If oTrans.Checked Then
                    ' check transaction
                    If CheckTransaction(oTrans, i) Then

                        Dim row As DataRow = rs.NewRow()
                        For Each col As DataColumn In rs.Columns
                            If col.ColumnName = "No" Then
                                row(col) = i

                            Else
                                ' If no property matches the column name, GetProp returns Nothing
                                ' and this read throws.
                                row(col) = GetValue(oTrans, col.ColumnName)

                            End If

                        Next

                        ' add new row to DataTable
                        rs.Rows.Add(row)

                        i += 1
                    End If
                End If


            Next
        End If

        ' When Errors is set, the table has no rows and the result holds only the header line.
        Return GetCsvFromRecordset(rs)
    End Function

    Public Overrides Function LoadContent(strContent As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' prüft die Inhalte einer Upload-Datei (durch den Benutzer gewählt, eingestellt oder selbst und verlässt sich auf die importierten Classen)
    ''' </summary>
    ''' <param name="strContent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CheckContent(strContent As String) As Boolean
        Return True
    End Function


#Region "Helper-Functions"

    ''' <summary>
    ''' Returns the value of the property with a given name.
    ''' </summary>
    ''' <param name="o">Object.</param>
    ''' <param name="prop">Property name.</param>
    ''' <returns>Value of a propertey.</returns>
    Private Function GetValue(o As Object, prop As String) As Object
        Return GetProp(prop, o).GetValue(o)
    End Function

    ''' <summary>
    ''' Returns the property with a given name.
    ''' </summary>
    ''' <param name="strName">Property name.</param>
    ''' <param name="oItem">Object.</param>
    ''' <returns>Property descriptor.</returns>
    Private Function GetProp(strName As String, oItem As Object) As ComponentModel.PropertyDescriptor
        ' Static in an instance method keeps one cache per writer. The first object's type fixes
        ' the properties used for every later row.
        Static props As System.ComponentModel.PropertyDescriptorCollection = Nothing
        If props Is Nothing Then
            If TypeOf oItem Is ComponentModel.ICustomTypeDescriptor Then
                Dim ictd As ComponentModel.ICustomTypeDescriptor = DirectCast(oItem, ComponentModel.ICustomTypeDescriptor)
                props = ictd.GetProperties()
            Else
                props = ComponentModel.TypeDescriptor.GetProperties(oItem.GetType())
            End If
        End If
        ' this is a simplistic implementation - maybe you should cache the actual fields instead of just the property names
        Return props.Find(strName, True)
    End Function

    Private Function GetCsvFromRecordset(rs As DataTable) As String
        Dim csv As New StringBuilder()

        Try
            Dim content As Object() = New Object(rs.Columns.Count - 1) {}
            ' Column objects go through ElementsToString, which turns them into quoted column
            ' names for the header line.
            rs.Columns.CopyTo(content, 0)
            csv.Append(Join(Array.ConvertAll(content, AddressOf ElementsToString), ";"))
            csv.Append(Environment.NewLine)

            For Each record As DataRow In rs.Rows
                csv.Append(Join(Array.ConvertAll(record.ItemArray, AddressOf ElementsToString), ";"))
                csv.Append(Environment.NewLine)
            Next
            Return csv.ToString()
        Catch ex As Exception
            ' Any failure returns Nothing rather than partial text.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The String test comes before IsNumeric, so numeric-looking text such as account numbers
    ''' stays quoted and keeps its leading zeros.
    ''' </summary>
    Private Function ElementsToString(oOriginal As Object) As String
        If oOriginal Is Nothing Then
            Return ""
        ElseIf TypeOf oOriginal Is String Then
            'method to replace " with '
            Return """" & oOriginal.ToString.Replace("""", "'") & """"
        ElseIf TypeOf oOriginal Is Date Then
            ' Uses the current culture's short date format.
            Return CDate(oOriginal).ToShortDateString
        ElseIf IsNumeric(oOriginal) Then      'check for german read-in
            ' Formats numbers invariantly and then swaps the decimal point for a comma, with no
            ' thousands separator. For example, 1234.5 becomes "1234,5".
            Return Replace(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}", oOriginal), ".", ",")
        ElseIf TypeOf oOriginal Is DataColumn Then
            Return """" & DirectCast(oOriginal, DataColumn).ColumnName & """"
        Else
            'pass through
            Return oOriginal.ToString
        End If
    End Function

#End Region

    Public Overrides Function IsFileOfType(ByVal oStream As IO.Stream) As Boolean
        Return False
    End Function

End Class

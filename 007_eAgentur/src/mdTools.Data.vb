Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Hilfsfunktionen für Texte, Aufzählungen, XML und Tabellenexport (Teil von mdTools).
''' </summary>
Partial Public Module mdTools

    ''' <summary> Enthält strText den Teil strPart, ohne Beachtung der Groß-/Kleinschreibung?
    ''' </summary>
    Public Function ContainsCI(ByVal strText As String, ByVal strPart As String) As Boolean
        Return strText IsNot Nothing AndAlso strPart IsNot Nothing AndAlso strText.IndexOf(strPart, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary> Kaufmännisch auf eine ganze Zahl gerundet (0,5 von der Null weg), wie RoundToLong.
    ''' </summary>
    Public Function RoundToInt(ByVal nNumber As Double) As Integer
        Return CInt(Math.Round(nNumber, 0, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary> Schreibt oStream ab seiner aktuellen Position in die Datei strFileName (eine vorhandene wird überschrieben).
    ''' </summary>
    Public Sub WriteStreamToFile(ByVal oStream As IO.Stream, ByVal strFileName As String)
        Using oFile As New IO.FileStream(FixPath(strFileName), IO.FileMode.Create, IO.FileAccess.Write)
            oStream.CopyTo(oFile)
        End Using
    End Sub

    ''' <summary> Das erste Element oder Nothing.
    ''' </summary>
    Public Function First(ByVal colElements As IEnumerable(Of XElement)) As XElement
        Return colElements?.FirstOrDefault
    End Function

    ''' <summary>
    ''' Die Category eines Enum-Werts, ohne Category-Attribut dessen Zahlwert als Text (so wie
    ''' Auswahllisten ihn speichern).
    ''' </summary>
    Public Function GetCategory(ByVal oValue As [Enum]) As String
        Dim oAttr = oValue.GetType.GetField(oValue.ToString)?.GetCustomAttribute(Of CategoryAttribute)()
        If oAttr IsNot Nothing Then Return oAttr.Category
        Return Convert.ToInt64(oValue).ToString
    End Function

    ''' <summary>
    ''' Die Werte eines Enums (als Typ oder mit seinem Namen wie bei GetEnumDescription) als
    ''' Auswahlliste: Schlüssel ist der Zahlwert, Text die Description. strFilter (Zahlwerte durch
    ''' Komma getrennt, wie GetCategory sie liefert) begrenzt die Liste.
    ''' </summary>
    Public Function GetEnumAsListData(ByVal oEnum As Object, Optional ByVal strFilter As String = "") As clDataEngine.clGetListData
        Dim oType As Type = TryCast(oEnum, Type)
        If oType Is Nothing Then
            Dim strName As String = MakeText(oEnum)
            oType = GetType(mdTools).Assembly.GetTypes.FirstOrDefault(Function(t) t.IsEnum AndAlso
                (t.FullName.Replace("+"c, "."c).EndsWith("." & strName) OrElse t.FullName.Replace("+"c, "."c) = strName))
        End If
        Dim oResult As New clDataEngine.clGetListData
        If oType Is Nothing Then Return oResult
        Dim colFilter = MakeText(strFilter).Split(","c).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToList
        For Each oValue As [Enum] In [Enum].GetValues(oType)
            Dim strKey As String = Convert.ToInt64(oValue).ToString
            If colFilter.Count = 0 OrElse colFilter.Contains(strKey) Then
                oResult.Rows.Add(New clRowData(New clRowIdentifier(strKey, Nothing, DummyTable), GetDescription(oValue), GetDescription(oValue)))
            End If
        Next
        Return oResult
    End Function

    ''' <summary> Schreibt eine Tabelle als CSV in eine temporäre Datei und öffnet sie (z.B. in Excel).
    ''' </summary>
    Public Sub ExportDataTableToExcel(ByVal dt As DataTable)
        ExportDataTableToCSV(dt, GetTemporaryFileName("csv", False, Coalesce(dt.TableName, "Export")).BuildUp())
    End Sub

    ''' <summary> Schreibt eine Tabelle als Excel-Arbeitsmappe (xlsx) in eine temporäre Datei und öffnet sie.
    ''' </summary>
    Public Sub ExportDataTableToExcelXLSX(ByVal dt As DataTable)
        Dim strFileName As String = GetTemporaryFileName("xlsx", False, Coalesce(dt.TableName, "Export")).BuildUp()
        Using wb As New ClosedXML.Excel.XLWorkbook()
            wb.Worksheets.Add(dt, "Export")
            wb.SaveAs(strFileName)
        End Using
        ShowFile(strFileName)
    End Sub

    ''' <summary>
    ''' Basis für kleine Datenobjekte, die als XML gespeichert werden (z.B. in einem Textfeld):
    ''' ToXml schreibt jedes öffentliche Feld und jede beschreibbare Eigenschaft (ohne XmlIgnore)
    ''' als Element, LoadXml liest sie zurück. Werte ohne Element bleiben unverändert.
    ''' </summary>
    Public MustInherit Class XmlSerializableObject

        Public Sub New()
        End Sub

        Public Sub New(ByVal strXml As String)
            LoadXml(strXml)
        End Sub

        Private Iterator Function Members() As IEnumerable(Of MemberInfo)
            For Each oMember As MemberInfo In Me.GetType.GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                If oMember.GetCustomAttribute(Of Xml.Serialization.XmlIgnoreAttribute)() IsNot Nothing Then Continue For
                Dim oProp = TryCast(oMember, PropertyInfo)
                If TypeOf oMember Is FieldInfo AndAlso Not DirectCast(oMember, FieldInfo).IsInitOnly OrElse
                   oProp IsNot Nothing AndAlso oProp.CanRead AndAlso oProp.CanWrite AndAlso oProp.GetIndexParameters.Length = 0 Then
                    Yield oMember
                End If
            Next
        End Function

        Private Shared Function MemberType(ByVal oMember As MemberInfo) As Type
            Return If(TypeOf oMember Is FieldInfo, DirectCast(oMember, FieldInfo).FieldType, DirectCast(oMember, PropertyInfo).PropertyType)
        End Function

        Public Function ToXml() As String
            Dim oRoot As New XElement(Me.GetType.Name)
            For Each oMember In Members()
                Dim oValue = If(TypeOf oMember Is FieldInfo, DirectCast(oMember, FieldInfo).GetValue(Me), DirectCast(oMember, PropertyInfo).GetValue(Me))
                If oValue Is Nothing Then Continue For
                Dim oType = If(Nullable.GetUnderlyingType(MemberType(oMember)), MemberType(oMember))
                If TypeOf oValue Is Date Then
                    oRoot.Add(New XElement(oMember.Name, Xml.XmlConvert.ToString(CDate(oValue), Xml.XmlDateTimeSerializationMode.RoundtripKind)))
                ElseIf oType.IsEnum OrElse TypeOf oValue Is IConvertible Then
                    oRoot.Add(New XElement(oMember.Name, Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)))
                Else
                    Dim oDoc As New XDocument
                    Using oWriter = oDoc.CreateWriter
                        Call New Xml.Serialization.XmlSerializer(oType).Serialize(oWriter, oValue)
                    End Using
                    oRoot.Add(New XElement(oMember.Name, oDoc.Root))
                End If
            Next
            Return oRoot.ToString
        End Function

        Public Sub LoadXml(ByVal strXml As String)
            If IsEmpty(strXml) Then Return
            Dim oRoot = XElement.Parse(strXml)
            For Each oMember In Members()
                Dim oElement = oRoot.Element(oMember.Name)
                If oElement Is Nothing Then Continue For
                Dim oType = If(Nullable.GetUnderlyingType(MemberType(oMember)), MemberType(oMember))
                Dim oValue As Object
                If oType Is GetType(Date) Then
                    oValue = Xml.XmlConvert.ToDateTime(oElement.Value, Xml.XmlDateTimeSerializationMode.RoundtripKind)
                ElseIf oType.IsEnum Then
                    oValue = [Enum].Parse(oType, oElement.Value)
                ElseIf GetType(IConvertible).IsAssignableFrom(oType) Then
                    oValue = Convert.ChangeType(oElement.Value, oType, Globalization.CultureInfo.InvariantCulture)
                ElseIf oElement.HasElements Then
                    oValue = New Xml.Serialization.XmlSerializer(oType).Deserialize(oElement.Elements.First.CreateReader)
                Else
                    Continue For
                End If
                If TypeOf oMember Is FieldInfo Then
                    DirectCast(oMember, FieldInfo).SetValue(Me, oValue)
                Else
                    DirectCast(oMember, PropertyInfo).SetValue(Me, oValue)
                End If
            Next
        End Sub

    End Class

End Module

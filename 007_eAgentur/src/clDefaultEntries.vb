' Loads predefined default data rows from XML resources embedded in the assembly, groups them into
' named clDefaultElement entries and writes them into a data block. LoadDefaults picks the
' resource by owner type and turns each top-level node into an element whose rows are marked as
' pending inserts or updates. Elements that share a Group are linked as mutually exclusive
' alternatives, and the parsed list is cached per resource. The save methods pass each row through
' PrepareRow to set its owner before saving. GetDefaultEntry searches the enOwnerVertrieb defaults
' for one row by table and key.
Option Strict On
Option Explicit On

Imports mimevel.common.Exceptions
Imports eAgentur.mdColumnStyle
Imports System.Xml

Public Class clDefaultEntries

   Public Shared Function LoadDefaults(nOwnerType As mdFieldmap.enOwnerType, Optional bOnlyForCurrentSoftware As Boolean = False) As clBindingListView(Of clDefaultElement)
      ' Static keeps this cache for the life of the process and shares it across all calls, keyed
      ' by resource name only. The first load returns the cached list object itself; later calls
      ' get clones.
      Static dicCache As New Dictionary(Of String, clBindingListView(Of clDefaultElement))
      Dim strResourceName As String
      ' Any owner type not listed here, such as enOwnerVertrieb, falls back to the general
      ' DefaultEntries.xml resource.
      Select Case nOwnerType
         Case mdFieldmap.enOwnerType.enOwnerProdukt
            strResourceName = "eAgentur.DefaultEntriesProduct.xml"
         Case mdFieldmap.enOwnerType.enOwnerMandator
            strResourceName = "eAgentur.DefaultEntriesMandator.xml"
         Case mdFieldmap.enOwnerType.enOwnerMandant
            strResourceName = "eAgentur.DefaultEntriesAccounting.xml"
         Case Else
            strResourceName = "eAgentur.DefaultEntries.xml"
      End Select

      ' On a cache hit, each element is cloned into a new list, so adding or removing elements in
      ' the result leaves the cached list intact.
      If dicCache.ContainsKey(strResourceName) Then
         Dim colCopy As New clBindingListView(Of clDefaultElement)
         For Each oElement In dicCache(strResourceName)
            colCopy.Add(oElement.Clone())
         Next
         Return colCopy
      Else
         Dim colElements As New clBindingListView(Of clDefaultElement)
         Dim dicGroups As New Dictionary(Of String, clDefaultElement)
         Dim xmlDoc As New XmlDocument
         ' The resource is decoded as Windows-1252 text and then assigned as InnerXml, so the
         ' stream is not decoded according to the XML declaration.
         Dim srResource As New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strResourceName), Text.Encoding.GetEncoding("Windows-1252"))
         xmlDoc.InnerXml = srResource.ReadToEnd()

         ' With filtering, enCommon entries are always accepted plus those of the running
         ' software. For an unknown software type an error is shown and only enCommon entries
         ' pass.
         Dim lstSoftware As New List(Of mdFieldmap.enSoftware)
         If bOnlyForCurrentSoftware Then
            lstSoftware.Add(mdFieldmap.enSoftware.enCommon)
            Select Case mdGlobals.Software
               Case mdFieldmap.enSoftware.enIxbeRen
                  lstSoftware.Add(mdFieldmap.enSoftware.enIxbeRen)
               Case mdFieldmap.enSoftware.enMimevelLive
                  ' Live accepts both Pro and DalmeRia entries.
                  lstSoftware.Add(mdFieldmap.enSoftware.enIxbeRen)
                  lstSoftware.Add(mdFieldmap.enSoftware.enDalmeRia)
               Case mdFieldmap.enSoftware.enDalmeRia
                  lstSoftware.Add(mdFieldmap.enSoftware.enDalmeRia)
               Case Else
                  mdTools.ShowError("unknown software type " & CStr(CInt(mdGlobals.Software)))
            End Select
         End If

         ' Top-level comments are skipped, and every other child node becomes one element, which
         ' needs a Name attribute.
         For Each xNode As XmlNode In xmlDoc.DocumentElement.ChildNodes
            If xNode.NodeType <> XmlNodeType.Comment Then
               If bOnlyForCurrentSoftware Then
                  Dim strSoftware As String = xNode.Attributes("Software")?.GetValueOrDefault(Nothing)
                  ' A node is skipped when its Software attribute, read as an integer, is not in
                  ' the accepted list.
                  If Not lstSoftware.Contains(CType(mdTypes.MakeInt(strSoftware), mdFieldmap.enSoftware)) Then
                     Continue For
                  End If
               End If

               Dim oElement As New clDefaultElement
               oElement.Description = xNode.Attributes("Name").Value
               If xNode.Attributes("Group") IsNot Nothing Then
                  oElement.Group = xNode.Attributes("Group").Value
               End If

               For Each xRow As XmlNode In xNode.ChildNodes
                  If Not TypeOf xRow Is XmlComment Then
                     Dim rdRow As New clRowData
                     rdRow.FromValidXML(xRow.OuterXml)
                     ' Rows without a table ID, or whose table is not in TableMap, are dropped
                     ' silently. Action="update" marks a row as enReady, which Save later writes
                     ' directly; any other row is prepared as a new insert.
                     If Not mdTools.IsEmpty(rdRow.TableID) AndAlso mdGlobals.TableMap.ContainsKey(rdRow.TableID) Then
                        If xRow.Attributes("Action") IsNot Nothing AndAlso xRow.Attributes("Action").Value = "update" Then
                           rdRow.Status = clRowData.enRowStatus.enReady
                        Else
                           rdRow.Status = clRowData.enRowStatus.enPreparedForAdding
                        End If
                        oElement.Rows.Add(rdRow)
                     End If
                  End If
               Next

               ' Elements left with no valid rows are omitted. In a Group, the first element stays
               ' checked and creates the shared Alternatives list; later ones are unchecked and
               ' join that same list. For example, three elements in group A share one list of
               ' three, and only the first starts checked.
               If oElement.Rowcount <> 0 Then
                  colElements.Add(oElement)
                  If mdTools.IsNotEmpty(oElement.Group) Then
                     If Not dicGroups.ContainsKey(oElement.Group) Then
                        dicGroups(oElement.Group) = oElement
                        oElement.Alternatives = New List(Of clDefaultElement)
                     Else
                        oElement.Checked = False
                        oElement.Alternatives = dicGroups(oElement.Group).Alternatives
                     End If
                     oElement.Alternatives.Add(oElement)
                  End If
               End If
            End If
         Next

         dicCache.Add(strResourceName, colElements)
         Return colElements
      End If
   End Function

   ''' <summary>
   ''' Builds one single-row element for each table ID in the comma-separated CommonTables setting
   ''' plus P6, all in the same group. IDs are trimmed, unknown IDs are skipped, and a repeated ID
   ''' yields a repeated element.
   ''' </summary>
   Public Shared Function GetPublicDataEntries() As List(Of clDefaultElement)
      Dim lstEntries As New List(Of clDefaultElement)
      Dim lstTables As New List(Of String)
      If mdGlobals.Settings.DBProps.CommonTables.Value IsNot Nothing Then
         lstTables.AddRange(mdGlobals.Settings.DBProps.CommonTables.Value.Split({","}, StringSplitOptions.RemoveEmptyEntries))
      End If
      lstTables.Add("P6")
      For Each strTable In lstTables
         Dim strTableID As String = strTable.Trim()
         If mdGlobals.TableMap.ContainsKey(strTableID) Then
            Dim oElement As New clDefaultElement
            oElement.Description = strTableID & "-" & mdGlobals.TableMap(strTableID).FriendlyName
            oElement.Group = "öffentliche Daten"
            oElement.Rows.Add(New clRowData(mdGlobals.TableMap(strTableID)))
            lstEntries.Add(oElement)
         End If
      Next
      Return lstEntries
   End Function

   ''' <summary>
   ''' Saves every row of each enOwnerVertrieb default element whose Description equals strName,
   ''' using each table's own DefaultOwner(). If several elements share that name, all of them are
   ''' saved.
   ''' </summary>
   Public Shared Sub SaveFullElement(Datablock As clDataBlock, strName As String)
      For Each oElement In LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb, False)
         If oElement.Description = strName Then
            For Each rdDefault In oElement.Rows
               Save(Datablock, rdDefault, rdDefault.Table.DefaultOwner())
            Next
         End If
      Next
   End Sub

   ''' <summary>
   ''' PrepareRow changes the passed row itself, so the caller's row keeps the new owner and Changed
   ''' flag. The row is saved only when the data engine's CheckUniqueID accepts it.
   ''' </summary>
   Public Shared Sub Save(DataBlock As clDataBlock, rdDefault As clRowData, strOwner As String)
      rdDefault = PrepareRow(rdDefault, strOwner)
      If DataBlock.GetDataEngine().CheckUniqueID(rdDefault) Then
         rdDefault.Save(DataBlock, Nothing, Nothing)
      End If
   End Sub

   ''' <summary>
   ''' Marks the row changed and sets its owner through the table's DefaultOwner for strOwner. For
   ''' tables 21 and 24 the row key is also replaced by strOwner.
   ''' </summary>
   Private Shared Function PrepareRow(rdDefault As clRowData, strOwner As String) As clRowData
      rdDefault.Changed = True
      rdDefault.Owner = rdDefault.Table.DefaultOwner(strOwner)
      If rdDefault.TableID = "21" Then
         rdDefault.Key = strOwner
      End If
      If rdDefault.TableID = "24" Then
         rdDefault.Key = strOwner
      End If
      Return rdDefault
   End Function

   ''' <summary>
   ''' Performs a linear search that returns the first row with a matching table ID and key, or
   ''' Nothing. Each call goes through LoadDefaults, so after the first call it works on clones of
   ''' the cached list.
   ''' </summary>
   Public Shared Function GetDefaultEntry(oRI As clRowIdentifier) As clRowData
      For Each oElement In LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb, False)
         For Each rdDefault In oElement.Rows
            If rdDefault.TableID = oRI.TableID AndAlso rdDefault.Key = oRI.Key Then
               Return rdDefault
            End If
         Next
      Next
      Return Nothing
   End Function

   Friend Shared Sub CreateDefaultEntry(dataEngine As clDataEngine, oTable As mdFieldmap.TableMap.Entry, strID As String)
      Dim rdDefault As clRowData = GetDefaultEntry(New clRowIdentifier(strID, oTable))
      ' Nothing is added when no default row exists for strID.
      If rdDefault IsNot Nothing Then
         dataEngine.AddNewData_NoLog({rdDefault}, True, mdTools.Coalesce({mdGlobals.User?.UserID, "System"}) & ";CreateDefaultEntry", Nothing)
      End If
   End Sub

   ''' <summary>Object als Container für Default-Einträge. Es gibt mehrer Container, aufgeteilt nach Mandat und Vertrieb</summary>
   Public Class clDefaultElement
      Implements ICheckableRow, ComponentModel.INotifyPropertyChanged
      ''' <summary>Die eigentlich Datenzeilen können unter verschiedenen Faellen gültig sein. Die Bedingungen werden nicht mit abgespeichert</summary>
      Public Rows As New List(Of clRowData)

      ''' <summary>Für Binding</summary>
      Private mbChecked As Boolean = True
      Public Property Checked As Boolean Implements ICheckableRow.Checked
         Get
            Return mbChecked
         End Get
         Set(value As Boolean)
            ' Checking an element unchecks every other checked member of its Alternatives, and
            ' each of those raises its own PropertyChanged. Unchecking affects only this element,
            ' and the event is raised even when the value did not change.
            mbChecked = value
            If mbChecked AndAlso Alternatives IsNot Nothing Then
               For Each alternative In Alternatives
                  If alternative IsNot Me AndAlso alternative.Checked = True Then
                     alternative.Checked = False
                  End If
               Next
            End If

            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Checked"))
         End Set
      End Property


      ''' <summary>Erzeugt eine Kopie dieses Objects. Alle Rows sind identisch.</summary>
      ''' <returns></returns>
      Public Function Clone() As clDefaultElement
         ' Rows are rebuilt with CloneForAddNew, keeping each row's key, while the clone reuses
         ' the same Alternatives list object. Because Checked is assigned after Alternatives, a
         ' checked clone runs the setter against that shared list and unchecks the other checked
         ' members in it.
         Return New clDefaultElement With {.Rows = Rows.ConvertAll(Of clRowData)(Function(oRow) oRow.CloneForAddNew(oRow.Key)),
                                           .Description = Description,
                                           .Group = Group,
                                           .Alternatives = Alternatives,
                                           .Checked = Checked
                                           }
      End Function

      <ColumnStyle("Bezeichung", "", 300, "")>
      Public Property Description As String
      <ColumnStyle("Gruppe", "", 100, "")>
      Public Property Group As String

      <ColumnStyle("Anzahl", "", 50, "")>
      Public ReadOnly Property Rowcount As Integer
         Get
            Return Rows.Count
         End Get
      End Property

      <NoColumn>
      Public Property Alternatives As List(Of clDefaultElement)



      ''' <summary>
      ''' Returns the distinct table IDs it touched, or an empty list after an error has been shown
      ''' and logged. Rows without a table are traced and skipped. When XmlEncodeDatabaseFields is
      ''' not True, string fields are HTML-decoded first. Update rows (enReady) are saved
      ''' immediately, while new rows that pass CheckUniqueID are collected for one bulk save at the
      ''' end, so updates are already stored when the bulk step runs.
      ''' </summary>
      Public Function Save(DataBlock As clDataBlock, strOwner As String) As List(Of String)
         Try
            Dim DefaultTableIDs As New List(Of String)
            Dim BulkSave As New clRowObjectsBulk
            For Each rdDefault In Rows
               If rdDefault.Table Is Nothing Then
                  ' error
                  mdTracer.Trace("Skipping Default Value for " & Description & " because rdDefault.Table is nothing. Probably table does not exist", "", "")
                  Continue For
               End If

               If Not XmlEncodeDatabaseFields = True Then
                  For i As Integer = 0 To rdDefault.Fields.Count - 1
                     If TypeOf rdDefault.RawData(i) Is String Then
                        rdDefault.RawData(i) = mdDeEncode.DecodeHtml(CStr(rdDefault.RawData(i)))
                     End If
                  Next
               End If


               Dim rdNew As clRowData = PrepareRow(rdDefault, strOwner)
               If rdDefault.Status = clRowData.enRowStatus.enReady Then
                  rdNew.Save(DataBlock, Nothing, Nothing)
               Else
                  If DataBlock.GetDataEngine().CheckUniqueID(rdNew) Then
                     BulkSave.AddSave(rdNew, Nothing)
                  End If
               End If
               If Not DefaultTableIDs.Contains(rdDefault.TableID) Then DefaultTableIDs.Add(rdDefault.TableID)
            Next
            ' The log text is the session user's ID followed by ;DefaultEntry, or Nothing when
            ' there is no session.
            BulkSave.Save(DataBlock, If(SessionInfo IsNot Nothing, SessionInfo.User.UserID & ";DefaultEntry", Nothing), Nothing, False, Nothing)
            Return DefaultTableIDs
         Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
            mdLogger.LogException("clDefaultEntries.Save", ex)
            Return New List(Of String)
         End Try
      End Function

      Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

      ''' <summary>
      ''' Collects the distinct values of field 73679 from table-73 rows and of field 79000 from
      ''' table-79 rows. Each table-73 value with no matching table-79 value adds one message line,
      ''' and if any line exists a MimevelException listing them all is thrown.
      ''' </summary>
      Friend Sub CheckDefaultLookupLists(strListName As String)
         Dim lcolStartwithQM As New List(Of String)
         Dim lcolStartwithLL As New List(Of String)
         For Each oRowData In Rows
            If oRowData.TableID = "73" Then
               If Not lcolStartwithLL.Contains(oRowData.FieldData("73679", Nothing).ValueString) Then
                  lcolStartwithLL.Add(oRowData.FieldData("73679", Nothing).ValueString)
               End If
            ElseIf oRowData.TableID = "79" Then
               If Not lcolStartwithQM.Contains(oRowData.FieldData("79000", Nothing).ValueString) Then
                  lcolStartwithQM.Add(oRowData.FieldData("79000", Nothing).ValueString)
               End If
            End If
         Next

         Dim sbUnkownLookupLists As New Text.StringBuilder
         For Each strStartwithLL In lcolStartwithLL.Except(lcolStartwithQM)
            ' Lookuplist, von der ein QM-Eintrag fehlt
            sbUnkownLookupLists.AppendFormat($"Die Default Lookup List {strListName} Kategorie {{0}} enthält nur LL Einträge zur Lookupliste {{1}}. Der LG-Eintrag in der gleichen Kategorie fehlt", Description, strStartwithLL)
            sbUnkownLookupLists.AppendLine()
         Next


         If sbUnkownLookupLists.Length > 0 Then Throw New MimevelException(sbUnkownLookupLists.ToString())
      End Sub

   End Class
End Class

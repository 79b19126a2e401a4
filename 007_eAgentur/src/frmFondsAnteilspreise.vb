' The form edits share prices in a grid where each row is one date and each column one share type.
' FillGrid reads the share type names for the current owner from table "8C", then reads that
' owner's price rows from "8B" within the optional date range into clListSharePrice. That list
' pivots the rows into one clSharePricePerDay per date through dynamic property descriptors. Grid
' edits go through SetValue, which records the key in Changes and raises Changed, and the form
' forwards that as RaiseChanged. Save walks Changes and inserts, updates or deletes database rows.
' Fill must run before Save or the buttons, since it sets moFillBasis and moPriceList.
Imports System.ComponentModel

Public Class frmFondsAnteilspreise
    Inherits frmDataPaneForm

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Initialized = True
    End Sub
    Public Sub New(ctrDataExplorer As ucDataExplorer)

        MyBase.New(ctrDataExplorer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Initialized = True
        ' The first fill covers only prices from one month back, unless the user changes the start
        ' date.
        dateBeginn.DateValue = Date.Today.AddMonths(-1)
    End Sub
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        Me.SetTitle(_T("Allgemein", Nothing))
    End Sub


    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        ' Kept as a clone because both queries and Save read its Owner to scope and create rows.
        moFillBasis = oIdentifier.Clone
        FillGrid()
    End Sub

    Private Sub FillGrid()
        Dim fmNewName As FieldMap.Entry
        Dim fmValue As FieldMap.Entry

        ' A new list on each fill drops earlier values and Changes. Change tracking is switched
        ' off while loading, so loaded values neither count as edits nor raise Changed.
        moPriceList = New clListSharePrice
        moPriceList.RaiseListChangedEvents = False

        fmNewName = DataBlock.FieldMap.Item("8C000")
        fmValue = DataBlock.FieldMap.Item("8C800")


        Using qi As New clSQLQueryNew(enSqlFlags.None)
            qi.From.Table = DataBlock.TableMap("8C")
            qi.Fields.Add(fmNewName)
            qi.Fields.Add(fmValue)

            qi.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
            ' Only share types of the identified owner are read.
            qi.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("8C999"), moFillBasis.Owner))
            ' Unless the checkbox is checked, a second AND condition requires field 8C801 to be
            ' False.
            If Not chkShowObsoleteShareTypes.Checked Then
                qi.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("8C801"), False))
            End If

            For Each oRow In DataBlock.GetDataEngine().GetListNew(qi, -1, 0, True, False).Rows
                ' The order of names here fixes the column order, because GetProperties maps
                ' column i to ShareTypes(i - 1).
                moPriceList.ShareTypes.Add(oRow.FieldData(fmNewName, Nothing).ValueStringNullable)
            Next
        End Using

        ' Without share types there are no price columns, so the grid is unbound and no prices are
        ' loaded.
        If moPriceList.ShareTypes.Count = 0 Then
            MsgBox(_T("Bitte legen Sie zuerst die Anteilsarten fest. Anschließend können Sie die Anteilspreise hier einpflegen.", Nothing), MsgBoxStyle.Information)
            DataGrid.DataSource = Nothing
            Return
        End If

        fmValue = DataBlock.FieldMap.Item("8B801")
        Dim fmDate = DataBlock.FieldMap.Item("8B800")
        Dim fmShareType = DataBlock.FieldMap.Item("8B68C")

        Using qi As New clSQLQueryNew(enSqlFlags.None)
            qi.From.Table = DataBlock.TableMap("8B")
            qi.Fields.AddRange(qi.From.Table.Fields)


            qi.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
            qi.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("8B999"), moFillBasis.Owner))

            ' Rows come back sorted by date, and SetValue adds a grid row the first time it sees a
            ' date, so grid rows follow this order.
            qi.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(fmDate, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            ' Dates in 1980 or earlier count as unset. For example, a start date in 1975 adds no
            ' lower bound, so all older prices load.
            If dateBeginn.DateValue.HasValue AndAlso dateBeginn.DateValue.Value.Year > 1980 Then
                qi.Where.AddSimplePart(New clRowData.clFieldData(fmDate, dateBeginn.DateValue), enClause_Operator.Clause_EqualorGreater)
            End If
            If dateEnd.DateValue.HasValue AndAlso dateEnd.DateValue.Value.Year > 1980 Then
                qi.Where.AddSimplePart(New clRowData.clFieldData(fmDate, dateEnd.DateValue), enClause_Operator.Clause_EqualorLess)
            End If
            For Each oRow In DataBlock.GetDataEngine().GetListNew(qi, -1, 0, True, False).Rows
                ' The database row is stored with each value so that Save can later update or
                ' delete it rather than insert a new one.
                moPriceList.SetValue(oRow.FieldData(fmDate, Nothing).ValueDate, oRow.FieldData(fmShareType, Nothing).ValueStringNullable, oRow.FieldData(fmValue, Nothing).ValueDoubleNullable, oRow)
            Next

            ' An empty range still gets one editable row for today with no price. Tracking is off
            ' here, so this placeholder is not in Changes.
            If moPriceList.Count = 0 Then
                moPriceList.SetValue(Date.Today, moPriceList.ShareTypes(0), Nothing, Nothing)
            End If
        End Using

        DataGrid.DataSource = moPriceList
        ' Tracking resumes only after binding, so from here on every SetValue from the grid or the
        ' buttons registers a change.
        moPriceList.RaiseListChangedEvents = True
    End Sub
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        If DataGrid.DataSource IsNot Nothing AndAlso DataGrid.CurrentCell IsNot Nothing AndAlso DataGrid.CurrentCell.IsInEditMode Then
            DataGrid.CurrentCell.ReadOnly = True
        End If

        Dim fmCounter As FieldMap.Entry
        Dim fmValue As FieldMap.Entry
        Dim fmDate As FieldMap.Entry
        Dim fmShareType As FieldMap.Entry
        Dim tmEntry As TableMap.Entry

        fmCounter = DataBlock.FieldMap.Item("8B000")
        fmValue = DataBlock.FieldMap.Item("8B801")
        fmDate = DataBlock.FieldMap.Item("8B800")
        fmShareType = DataBlock.FieldMap.Item("8B68C")
        tmEntry = DataBlock.TableMap("8B")

        ' Each changed key falls into one of four cases. No row and a price means insert, and no
        ' row and no price means nothing. A row and no price means delete, and a row and a price
        ' means update. For example, clearing a loaded cell leaves Price empty with Row set, which
        ' deletes that row.
        For Each oChange In moPriceList.Changes
            Dim value = moPriceList.GetValueObject(oChange)
            If value.Row Is Nothing Then
                If value.Price.HasValue Then
                    value.Row = New clRowData(tmEntry)
                    value.Row.Owner = moFillBasis.Owner
                    ' New rows take their key from the counter of field 8B000 and their owner from
                    ' the fill basis.
                    value.Row.Key = DataBlock.GetDataEngine.CounterValue(DataBlock, fmCounter)
                    value.Row.Status = clRowData.enRowStatus.enPreparedForAdding
                    value.Row.SetFieldData(fmValue, value.Price)
                    value.Row.SetFieldData(fmDate, value.Key.PriceDate)
                    value.Row.SetFieldData(fmShareType, value.Key.ShareType)

                    clDataEngine.AddNewData(DataBlock, value.Row, Nothing, Nothing)
                End If
            Else
                If value.Row IsNot Nothing AndAlso Not value.Price.HasValue Then
                    clDataEngine.DeleteDataRecursive(DataBlock, value.Row, True, Nothing)
                Else
                    value.Row.SetFieldData(fmValue, value.Price)

                    clDataEngine.UpdateData(DataBlock, value.Row, Nothing, Nothing)
                End If
            End If
        Next
    End Sub

    Private moFillBasis As clRowIdentifier
    Private WithEvents moPriceList As clListSharePrice
    ''' <summary>
    ''' A change without a database row, such as a new cell, is reported for table "8B" as a whole.
    ''' A change to a loaded row is reported with that row's price field.
    ''' </summary>
    Private Sub moPriceList_Changed(oRow As clRowData) Handles moPriceList.Changed
        If oRow Is Nothing Then
            RaiseChanged(Me, "8B")
        Else
            RaiseChanged(Me, oRow.FieldData(DataBlock.FieldMap.Item("8B801"), Nothing))
        End If
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        If mctrDataExplorer.Dirty Then
            ' Only the result 1000 saves and reloads. Any other answer returns without reloading,
            ' so unsaved edits stay in the grid.
            If ShowInfo(_T("Ungespeicherte Änderungen", Nothing), _T("Die Daten sind nicht gespeichert, soll jetzt gespeichert werden?", Nothing), Nothing, Nothing, {_T("Ja", Nothing), _T("Nein", Nothing)}) = 1000 Then
                DataPane.DataExplorer.Save(True, Nothing)
            Else
                Return
            End If
        End If

        FillGrid()
    End Sub

    Private Sub cmdNewRow_Click(sender As Object, e As EventArgs) Handles cmdNewRow.Click
        If moPriceList.ShareTypes.Count = 0 Then
            MsgBox(_T("Bitte legen Sie zuerst die Anteilsarten fest. Anschließend können Sie die Anteilspreise hier einpflegen.", Nothing), MsgBoxStyle.Information)
            Return
        End If

        Dim newDate As Date? = Date.Today
        ' A date is added only if the dialog returns OK with a value and no grid row has that date
        ' yet. The seeded empty price is tracked, but Save skips it because it has neither a row
        ' nor a price.
        If DateInputBox(Me, _TF("{0} Anteilspreisverwaltung", SoftwareName), _T("Bitte geben Sie das neue Datum ein:", Nothing), newDate, Nothing, Nothing) = DialogResult.OK AndAlso newDate.HasValue AndAlso moPriceList.FirstOrDefault(Function(f) f.SharePriceDate = newDate.Value) Is Nothing Then
            moPriceList.SetValue(newDate.Value, moPriceList.ShareTypes(0), Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The list keeps one grid row per date. The prices themselves sit in a dictionary keyed by
    ''' share type and date, and grid rows read and write them through it.
    ''' </summary>
    Public Class clListSharePrice
        Inherits BindingList(Of clSharePricePerDay)

        ''' <summary>
        ''' Used as a dictionary key. As a Structure it compares by its field values, so two keys
        ''' with the same share type and date find the same entry.
        ''' </summary>
        Structure clShareTypeDateKey
            Dim ShareType As String
            Dim PriceDate As Date
        End Structure
        ''' <summary>
        ''' A price is paired with its database row, which is Nothing while the price has never been
        ''' saved, and with its own key, so Save can rebuild the row fields from it.
        ''' </summary>
        Structure clShareTypePrice
            Dim Price As Double?
            Dim Row As clRowData
            Dim Key As clShareTypeDateKey
        End Structure

        ''' <summary>
        ''' One column per share type. The grid edits text, and SetValue turns that text into the
        ''' price for this share type on the row's date.
        ''' </summary>
        Public Class clSharePriceDescriptor
            Inherits PropertyDescriptor
            Dim ShareType As String

            Public Sub New(strShareType As String)
                MyBase.New(strShareType, Nothing)

                ShareType = strShareType
            End Sub

            Public Overrides ReadOnly Property IsReadOnly As Boolean
                Get
                    Return False
                End Get
            End Property

            Public Overrides Sub SetValue(component As Object, value As Object)
                Dim dValue As Double
                ' Text that Double.TryParse rejects under the current culture clears the price.
                ' For example, "abc" or an empty cell stores Nothing, and Save then deletes any
                ' existing row.
                If value IsNot Nothing AndAlso Double.TryParse(value.ToString, dValue) Then
                    Dim oRow = DirectCast(component, clSharePricePerDay)
                    oRow.SetValue(ShareType, dValue)
                Else
                    Dim oRow = DirectCast(component, clSharePricePerDay)
                    oRow.SetValue(ShareType, Nothing)
                End If
            End Sub

            Public Overrides Function CanResetValue(component As Object) As Boolean
                Return False
            End Function

            Public Overrides Sub ResetValue(component As Object)
            End Sub

            Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
                Return False
            End Function

            Public Overrides ReadOnly Property ComponentType As Type
                Get
                    Return GetType(clSharePricePerDay)
                End Get
            End Property

            Public Overrides ReadOnly Property PropertyType As Type
                Get
                    Return GetType(String)
                End Get
            End Property

            Public Overrides Function GetValue(component As Object) As Object
                Dim oRow = DirectCast(component, clSharePricePerDay)
                Return oRow.GetValue(ShareType)
            End Function
        End Class

        ''' <summary>
        ''' The read-only first column named "Datum" shows the row's date.
        ''' </summary>
        Public Class clSharePriceDatumDescriptor
            Inherits PropertyDescriptor

            Public Sub New()
                MyBase.New("Datum", Nothing)
            End Sub

            Public Overrides ReadOnly Property IsReadOnly As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides Sub SetValue(component As Object, value As Object)
            End Sub

            Public Overrides Function CanResetValue(component As Object) As Boolean
                Return False
            End Function

            Public Overrides Sub ResetValue(component As Object)
            End Sub

            Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
                Return False
            End Function

            Public Overrides ReadOnly Property ComponentType As Type
                Get
                    Return GetType(clSharePricePerDay)
                End Get
            End Property

            Public Overrides ReadOnly Property PropertyType As Type
                Get
                    Return GetType(Date)
                End Get
            End Property

            Public Overrides Function GetValue(component As Object) As Object
                Dim oRow = DirectCast(component, clSharePricePerDay)
                Return oRow.SharePriceDate
            End Function
        End Class

        ''' <summary>
        ''' One grid row. It holds only its date and reads and writes prices through the owning
        ''' list, so a price has a single copy in moInternalStore.
        ''' </summary>
        Public Class clSharePricePerDay
            Implements ICustomTypeDescriptor
            Public SharePriceDate As Date

            Private mPricelist As clListSharePrice
            Public Sub New(dDate As Date, oPricelist As clListSharePrice)
                SharePriceDate = dDate
                mPricelist = oPricelist
            End Sub
            Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
                Return AttributeCollection.Empty
            End Function

            Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
                Return Nothing
            End Function

            Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
                Return Nothing
            End Function

            Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
                Return Nothing
            End Function

            Public Function GetEditor(t As Type) As Object Implements ICustomTypeDescriptor.GetEditor
                Return Nothing
            End Function

            Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
                Return Nothing
            End Function

            Public Function GetEvents(a() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
                Return GetEvents()
            End Function

            Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
                Return EventDescriptorCollection.Empty
            End Function

            Public Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
                Return Nothing
            End Function

            Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
                Return Nothing
            End Function

            Public Function GetProperties(a() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
                Return GetProperties()
            End Function

            Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
                ' The array has one slot more than there are share types. With two share types,
                ' slot 0 is the date column and slots 1 and 2 map to ShareTypes(0) and
                ' ShareTypes(1).
                Dim pdsc(mPricelist.ShareTypes.Count) As PropertyDescriptor
                pdsc(0) = New clSharePriceDatumDescriptor()
                For i = 1 To mPricelist.ShareTypes.Count
                    pdsc(i) = New clSharePriceDescriptor(mPricelist.ShareTypes(i - 1))
                Next
                Return New PropertyDescriptorCollection(pdsc)
            End Function

            Public Function GetValue(strShareType As String) As Double?
                Return mPricelist.GetValue(SharePriceDate, strShareType)
            End Function

            Public Sub SetValue(strShareType As String, dValue As Double?)
                mPricelist.SetValue(SharePriceDate, strShareType, dValue, Nothing)
            End Sub
        End Class

        ''' <summary>
        ''' Keys edited since the list was filled, each listed once in the order of their first
        ''' change.
        ''' </summary>
        Public Changes As New List(Of clShareTypeDateKey)
        Private moInternalStore As New Dictionary(Of clShareTypeDateKey, clShareTypePrice)
        ''' <summary>
        ''' Dates that already have a grid row, so that SetValue adds each date only once.
        ''' </summary>
        Private moHandledDates As New List(Of Date)

        Public Event Changed(oRow As clRowData)

        Public ShareTypes As New List(Of String)

        ''' <summary>
        ''' A missing key yields the default structure with an empty ShareType, and this is reported
        ''' as no price.
        ''' </summary>
        Public Function GetValue(dPriceDate As Date, strShareType As String) As Double?
            Dim oKey As New clShareTypeDateKey With {.PriceDate = dPriceDate, .ShareType = strShareType}
            Dim oValue = GetValueObject(oKey)

            If String.IsNullOrEmpty(oValue.Key.ShareType) Then
                Return Nothing
            Else
                Return oValue.Price
            End If
        End Function
        Public Function GetValueObject(oKey As clShareTypeDateKey) As clShareTypePrice
            If moInternalStore.ContainsKey(oKey) AndAlso moInternalStore.ContainsKey(oKey) Then
                Return moInternalStore(oKey)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Stores or overwrites the price for one key and, on the first value for a date, appends
        ''' that date's grid row.
        ''' </summary>
        Public Sub SetValue(dPriceDate As Date, strShareType As String, dValue As Double?, Optional oRow As clRowData = Nothing)
            Dim oKey As New clShareTypeDateKey With {.PriceDate = dPriceDate, .ShareType = strShareType}
            Dim oStoredValue As New clShareTypePrice With {.Price = dValue, .Row = oRow, .Key = oKey}

            ' Grid edits pass no row. The stored row is carried over so an edited loaded price is
            ' still updated rather than inserted.
            If oRow Is Nothing AndAlso moInternalStore.ContainsKey(oKey) Then
                oStoredValue.Row = moInternalStore(oKey).Row
            End If

            moInternalStore(oKey) = oStoredValue

            If RaiseListChangedEvents Then
                RegisterChange(oStoredValue)
            End If

            If Not moHandledDates.Contains(dPriceDate) Then
                moHandledDates.Add(dPriceDate)
                Add(New clSharePricePerDay(dPriceDate, Me))
            End If
        End Sub

        ''' <summary>
        ''' A key edited several times is listed once, but Changed is raised on every edit.
        ''' </summary>
        Private Sub RegisterChange(oValue As clShareTypePrice)
            If Not Changes.Contains(oValue.Key) Then
                Changes.Add(oValue.Key)
            End If

            RaiseEvent Changed(oValue.Row)
        End Sub
        Public Sub ClearChanges()
            Changes.Clear()
        End Sub

        ''' <summary>
        ''' Clearing every share type of the date makes Save delete each saved price of that date.
        ''' </summary>
        Public Sub DeleteDate(dPriceDate As Date)
            For Each strShareType In ShareTypes
                SetValue(dPriceDate, strShareType, Nothing, Nothing)
            Next
        End Sub

        ''' <summary>
        ''' The prices are cleared before the base removal, while Items(index) still refers to the
        ''' row being removed.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            DeleteDate(Items(index).SharePriceDate)
            MyBase.RemoveItem(index)
        End Sub
    End Class
End Class

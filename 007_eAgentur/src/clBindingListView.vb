' Keeps a full item list (BaseList) behind the BindingList that a grid binds to, and rebuilds the
' visible rows from it whenever the filter or the sort changes. A DataView-like filter string is
' split on AND into parts. Each part becomes a clFilterComparer or a clComplexFilterComparer, and
' RefreshList keeps an item only if every part accepts the values of the properties it names; the
' OR terms inside a complex comparer need just one match. Sorting keeps up to three
' ListSortDescription keys, newest first, and applies them with clGenericSortComparer after
' filtering. Items removed through Remove stay in BaseList but are tracked in Deleted, and each
' refresh skips them.
Imports System
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports mimevel.common.Exceptions
''' <summary>
''' Controller für Datagrid
''' </summary>
''' <remarks></remarks>
Public Class clBindingListView(Of T)
    Inherits BindingList(Of T)
    Implements IBindingListView, ITypedList, IBindingListViewEx

    ''' <summary>
    ''' Items removed through Remove(oDel) and through the cloning constructor are collected here.
    ''' They stay in BaseList, but RefreshList skips them and UnfilteredCount still counts them.
    ''' Clear and LoadWithArray empty it.
    ''' </summary>
    Public Deleted As New List(Of T)

    ''' <summary>How many rows of the grid are checked (ucDataGridView.CheckedRows); None is no row.</summary>
    Public Enum enmChecked
        None = 0
    End Enum

    ''' <summary>
    ''' Empties the deleted items, the visible rows and BaseList, so a later RefreshList has nothing
    ''' to show.
    ''' </summary>
    Public Shadows Sub Clear()
        Deleted.Clear()
        SyncLock Me
            MyBase.Clear()
        End SyncLock
        BaseList.Clear()
    End Sub

    ''' <summary>
    ''' Hides the item from the view and records it in Deleted without touching BaseList, so later
    ''' refreshes keep it hidden whatever the filter is.
    ''' </summary>
    Public Shadows Sub Remove(oDel As T)
        Deleted.Add(oDel)
        MyBase.Remove(oDel)
    End Sub
    ''' <summary>
    ''' Runs the single-item Remove for each element, so each one lands in Deleted.
    ''' </summary>
    Public Shadows Sub Remove(arrDel As IEnumerable(Of T))
        For Each d In arrDel
            Remove(d)
        Next
    End Sub

    ''' <summary>
    ''' Löscht aus dieser Sicht und der Origianlliste
    ''' </summary>
    ''' <param name="Match"></param>
    ''' <remarks></remarks>
    Public Shadows Sub Remove(Match As Predicate(Of T))
        ' The index found in BaseList is reused for Items, so this relies on the view holding the
        ' same items in the same order as BaseList. Items is the wrapped list, so removing there
        ' raises no ListChanged event, and the item is not added to Deleted.
        Dim nIdx As Integer = BaseList.FindIndex(Match)
        If nIdx > -1 Then
            BaseList.RemoveAt(nIdx)
            Items.RemoveAt(nIdx)
        End If
    End Sub

    Public Sub Truncate(nStart As Integer, nCount As Integer)
        ' Each pass takes the item now at nStart, because removing it shifts the next one into
        ' that slot. For example, nStart 2 and nCount 3 remove what were view positions 2, 3 and
        ' 4. These items leave BaseList too and are not recorded in Deleted.
        For n As Integer = 1 To nCount
            Dim d = MyBase.Item(nStart)
            MyBase.Remove(d)
            BaseList.Remove(d)
        Next
    End Sub

    ''' <summary>
    ''' Appends to both lists without filtering or sorting, so the new row appears at the end even
    ''' if the filter would hide it.
    ''' </summary>
    Public Shadows Sub Add(item As T)
        BaseList.Add(item)
        SyncLock Me ' Lock is reentrant
            MyBase.Add(item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Uses the same index in BaseList and in the view, so the positions only match while both
    ''' lists hold the same order.
    ''' </summary>
    Public Shadows Sub Insert(index As Integer, item As T)
        BaseList.Insert(index, item)

        SyncLock Me ' Lock is reentrant
            MyBase.Insert(index, item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' RefreshList re-evaluates the filter and the sort over all of BaseList, so the new item is
    ''' hidden or moved to its sorted place.
    ''' </summary>
    Public Sub AddWithReSort(item As T)
        Add(item)
        RefreshList()
    End Sub

    ''' <summary>
    ''' Like Add, this appends to both lists and applies no filter and no sort.
    ''' </summary>
    Public Sub AddRange(items As IEnumerable(Of T))
        BaseList.AddRange(items)

        'Miese List(Of t) hat kein Addrange
        SyncLock Me ' Lock is reentrant
            For Each item As T In items
                MyBase.Add(item)
            Next
        End SyncLock

    End Sub


    ''' <summary>
    ''' Replaces the full list and forgets the deleted items, then RefreshList builds the visible
    ''' rows under the current filter and sort.
    ''' </summary>
    Public Sub LoadWithArray(ItemsToLoad As IEnumerable(Of T))
        Deleted.Clear()
        BaseList.Clear()
        BaseList.AddRange(ItemsToLoad)
        RefreshList()
    End Sub

    ''' <summary>
    ''' Override hook: a returned value decides the item's visibility directly and skips both the
    ''' filter comparers and OnAfterFilterItem. Nothing lets normal filtering run.
    ''' </summary>
    Protected Overridable Function OnBeforeFilterItem(oItem As T) As Boolean?
        Return Nothing
    End Function

    ''' <summary>
    ''' Override hook that receives the comparers' verdict and may change it. It is not called when
    ''' OnBeforeFilterItem has already decided.
    ''' </summary>
    Protected Overridable Function OnAfterFilterItem(oItem As T, bVisible As Boolean) As Boolean
        Return bVisible
    End Function

    ''' <summary>
    ''' Builds one comparer per AND part of Filter, tests each BaseList item that is not in Deleted,
    ''' sorts the survivors and swaps them into the BindingList in one step.
    ''' </summary>
    Protected Overridable Sub RefreshList()
        Dim filters As String() = SplitFilterOnAND(Filter)
        Dim comparers(filters.GetUpperBound(0)) As IFilterComparer
        For n As Integer = 0 To filters.GetUpperBound(0)
            Dim strOne As String = filters(n).Trim
            strOne.ToUpperInvariant()
            ' A part containing a space-padded AND or OR gets a complex comparer. A part wrapped
            ' in parentheses without them gets a simple comparer on its inner text. Otherwise the
            ' complex parser decides, and a single equality such as "[Name] = 'Meier'" falls back
            ' to clFilterComparer.
            If regexAndOrOrFilterSplitter.Matches(strOne).Count > 0 Then
                comparers(n) = New clComplexFilterComparer(strOne)
            ElseIf strOne.StartsWith("("c) AndAlso strOne.EndsWith(")"c) Then
                comparers(n) = New clFilterComparer(strOne.Substring(1, strOne.Length - 2))
            Else
                Dim complex As New clComplexFilterComparer(strOne)
                If complex.IsSimpleFilter Then
                    comparers(n) = New clFilterComparer(filters(n))
                Else
                    comparers(n) = complex
                End If
            End If
        Next

        Dim newList As New List(Of T)
        Dim errors As New Dictionary(Of String, String)
        ' An empty Filter yields no comparers, so every item not in Deleted stays visible unless
        ' an override hook says otherwise.
        For Each item As T In BaseList
            Dim bVisible As Boolean = True
            If Not Deleted.Contains(item) Then
                Dim bBefore As Boolean? = OnBeforeFilterItem(item)
                If bBefore.HasValue Then
                    bVisible = bBefore.Value
                Else
                    ' The comparers are combined with AND: the loop stops at the first one that
                    ' rejects the item.
                    For Each comparer In comparers
                        If TypeOf comparer Is clFilterComparer Then
                            Dim strName As String = DirectCast(comparer, clFilterComparer).PropertyName
                            ' The name comes from the [..] brackets of the condition. A name that
                            ' is not found hides the item and records one warning per name.
                            Dim prop As PropertyDescriptor = GetProp(strName, item)
                            If prop IsNot Nothing Then
                                Dim oValue As Object = prop.GetValue(item)
                                bVisible = comparer.IsTrue(oValue)
                            Else
                                If Not errors.ContainsKey(strName) Then
                                    errors.Add(strName, _TF("clFilterComparer: Feld {0} konnte nicht gefunden werden", strName))
                                End If
                                bVisible = False
                            End If
                        ElseIf TypeOf comparer Is clComplexFilterComparer Then
                            ' The operators of a complex comparer are combined with OR: each is
                            ' tested against its own property, and the first true one ends the
                            ' loop. A missing property records a warning but leaves bVisible at
                            ' its previous value.
                            For Each op In DirectCast(comparer, clComplexFilterComparer).operators
                                Dim prop As PropertyDescriptor = GetProp(op.PropertyName, item)
                                If prop IsNot Nothing Then
                                    Dim oValue As Object = prop.GetValue(item)
                                    bVisible = op.isTrue(oValue)
                                    If bVisible Then Exit For
                                Else
                                    If Not errors.ContainsKey(op.PropertyName) Then
                                        errors.Add(op.PropertyName, _TF("clComplexFilterComparer: Feld {0} konnte nicht gefunden werden", op.PropertyName))
                                    End If
                                End If
                            Next
                        End If
                        If Not bVisible Then Exit For
                    Next
                    bVisible = OnAfterFilterItem(item, bVisible)
                End If
                If bVisible Then
                    newList.Add(item)
                End If
            End If
        Next

        ' Warnings are keyed by property name, so each unknown field is reported once per refresh,
        ' all in one dialog.
        If errors.Count > 0 Then
            ShowInfo(Nothing, _T("Warnung in clBindingListView.RefreshList", Nothing), String.Join(vbCrLf, errors.Values), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
        End If

        ' Sorting runs on the filtered list and uses every sort key in priority order.
        If SortDescriptions.Count > 0 Then
            newList.Sort(New clGenericSortComparer(Of T)(SortDescriptions))
        End If

        ' Events are off while the view is refilled, so bound grids get no per-item notifications.
        ' The single ResetBindings afterwards, passed through InvokeInMainThread, tells them to
        ' reload.
        RaiseListChangedEvents = False
        SyncLock Me
            MyBase.Clear()
            For Each item As T In newList
                MyBase.Add(item)
            Next
        End SyncLock
        RaiseListChangedEvents = True
        InvokeInMainThread(New Action(Sub() MyBase.ResetBindings()), True)
    End Sub

    ''' <summary>
    ''' Finds a property descriptor by its exact, case-sensitive name. The collection is built once
    ''' per list instance from the first item passed: a DataRowView supplies its own column
    ''' descriptors, and any other item uses the properties of T. Later calls reuse that collection.
    ''' </summary>
    Public Function GetProp(strName As String, item As T) As PropertyDescriptor
        Static pdc As PropertyDescriptorCollection = Nothing
        If pdc Is Nothing Then
            If item.GetType() Is GetType(DataRowView) Then
                pdc = CType(item, ICustomTypeDescriptor).GetProperties()
            Else
                pdc = TypeDescriptor.GetProperties(GetType(T))
            End If
        End If
        Return pdc.Find(strName, False)
    End Function

    ''' <summary>
    ''' A shared base lets RefreshList hold both comparer kinds in one IFilterComparer array.
    ''' </summary>
    Public MustInherit Class clFilterComparerBase
        Implements IFilterComparer

        Public MustOverride Function IsTrue(oValue As Object) As Boolean Implements IFilterComparer.IsTrue
    End Class

    Public Class clFilterComparer
        Inherits clFilterComparerBase

        ''' <summary>
        ''' PropertyName is the text of the first [...] pair. A LEN(ISNULL(CONVERT( expression
        ''' becomes an emptiness test, "not empty" when it ends with &gt;0. Otherwise the condition
        ''' must end with = or like, at least one space and a quoted value: "[Name] like 'Mei%'"
        ''' gives Op "like" and Value "Mei%". If that pattern does not match, Op and Value are empty
        ''' and IsTrue returns False for every value.
        ''' </summary>
        Public Sub New(strFilter As String)
            _PropertyName = Regex.Match(strFilter, "\[(.+?)\]").Groups(1).Value
            If strFilter.StartsWith("LEN(ISNULL(CONVERT(") Then
                Value = IIf(strFilter.EndsWith(">0"), "(Nicht Leer)", "(Leer)")
            ElseIf Not strFilter.Contains("=") AndAlso Not strFilter.ContainsCI("like") Then
                Throw New MimevelException("clBindingListView:clFilterComparer der Filterstring " & strFilter & " kann nicht ausgewertet werden.")
            Else
                ' Das Leerzeichen am Schluss ist deshlab gefordert, weil der wert gequoted ist, also Leerzeichen gehören dazu
                Dim m As Match = Regex.Match(strFilter, "(=|like) +'(.+?)' *$", RegexOptions.IgnoreCase)
                Op = m.Groups(1).Value
                Value = m.Groups(2).Value
            End If
        End Sub

        ''' <summary>
        ''' Also holds the marker texts "(Leer)" and "(Nicht Leer)" for emptiness tests, so a
        ''' compared value with exactly that text is treated as such a test.
        ''' </summary>
        Public Value As String
        Public Op As String
        Protected _PropertyName As String
        Public ReadOnly Property PropertyName As String
            Get
                Return _PropertyName
            End Get
        End Property

        ''' <summary>
        ''' The like case lower-cases both sides, turns % into * and uses the VB Like operator, so
        ''' "Mei%" matches "Meier". Other Like wildcards in the value keep their Like meaning.
        ''' </summary>
        Public Overrides Function IsTrue(oValue As Object) As Boolean
            Select Case Value
                Case "(Nicht Leer)"
                    Return Not String.IsNullOrEmpty(MakeText(oValue))
                Case "(Leer)"
                    Return String.IsNullOrEmpty(MakeText(oValue))
                Case Else
                    If oValue Is Nothing Then
                        Return False
                    End If
                    If Op = "=" Then
                        Return oValue.ToString.EqualsCI(Value)
                    ElseIf Op = "like" Then
                        Return oValue.ToString.ToLower Like Value.ToLower.Replace("%", "*")
                    Else
                        Return False
                    End If
            End Select
        End Function
    End Class

    ''' <summary>
    ''' für das kleine Dialogfenster. Imitiert nur ein Bischen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clComplexFilterComparer
        Inherits clFilterComparerBase

        ''' <summary>
        ''' Removes one outer pair of parentheses, then splits the text case-insensitively on " OR
        ''' ". Each term becomes an OperatorItem whose property name lies between the first [ and
        ''' the last ].
        ''' </summary>
        Public Sub New(Filter As String)
            Filter = Filter.Trim
            If Filter.StartsWith("("c) AndAlso Filter.EndsWith(")"c) Then
                Filter = Filter.Substring(1, Filter.Length - 2)
            End If

            For Each strOne In Split(Filter, " OR ", -1, CompareMethod.Text)
                Dim o As New OperatorItem
                o.PropertyName = Regex.Match(strOne, "\[(.+)\]").Groups(1).Value
                If strOne.StartsWith("LEN(ISNULL(CONVERT(") Then
                    o.op = IIf(strOne.EndsWith(">0"), OperatorType.IsNotEmpty, OperatorType.IsEmpty)
                    operators.Add(o)
                Else
                    ' The first <, > or = marks a comparison, and a following = or > forms a
                    ' two-character operator such as >= or <>. A pair not listed in the Select,
                    ' such as ==, leaves op at its default, Equal.
                    Dim i As Integer = strOne.IndexOfAny(operatorBreakChars)

                    If i > -1 Then 'Wenn nicht = oder < oder > dann like
                        Dim opS As String = strOne(i)

                        If strOne.Substring(i + 1, 1) = "=" OrElse strOne.Substring(i + 1, 1) = ">" Then 'oder >=  <= <>
                            opS = opS & strOne.Substring(i + 1, 1)
                        End If

                        Select Case opS
                            Case "="
                                o.op = OperatorType.Equal
                            Case ">"
                                o.op = OperatorType.GreaterThan
                            Case ">="
                                o.op = OperatorType.GreaterOrEqualThan
                            Case "<="
                                o.op = OperatorType.LessOrEqualThan
                            Case "<"
                                o.op = OperatorType.LessThan
                            Case "<>"
                                o.op = OperatorType.NotEqual
                        End Select
                        ' The operand is the rest of the term after the operator, trimmed and
                        ' stripped of one pair of single quotes: "[Menge] >= '10'" gives Value
                        ' "10".
                        o.Value = strOne.Substring(i + opS.Length).Trim
                        If o.Value.StartsWith("'"c) AndAlso o.Value.EndsWith("'"c) Then
                            o.Value = o.Value.Substring(1, o.Value.Length - 2)
                        End If

                        ' Double.TryParse writes 0 and DateTime.TryParse writes DateTime.MinValue
                        ' when the text does not parse, so after these calls a non-numeric Value
                        ' leaves DoubleValue at 0, not NaN.
                        o.DoubleValue = Double.NaN
                        o.DateValue = DateTime.MinValue
                        If o.Value IsNot Nothing Then
                            Double.TryParse(o.Value.ToString, o.DoubleValue)
                            DateTime.TryParse(o.Value.ToString, o.DateValue)
                        End If
                    Else
                        ' Unterscheidung nur mit Case denken macht ohne Blockstruktur schlechte Lesbarkeit
                        If strOne.ContainsCI(" IS NULL") Then
                            o.op = OperatorType.IsNull
                        ElseIf strOne.ContainsCI(" IS NOT NULL") Then
                            o.op = OperatorType.IsNotEmpty
                        Else
                            i = strOne.IndexOfCI(" LIKE '")
                            Dim e As Integer = strOne.LastIndexOf("'"c)
                            If i = -1 OrElse e <= i Then
                                Throw New MimevelException("clBindingListView:clComplexFilterComparer der Filterstring " & strOne & " kann nicht ausgewertet werden.")
                            End If
                            ' i points at the seven characters " LIKE '", so the pattern starts at
                            ' i + 7, and e is the closing quote. A leading %, a trailing % or both
                            ' choose EndsWith, StartsWith or Contains, and those % signs are cut
                            ' from the lower-cased value. For "[N] LIKE '%ab%'", i is 3 and e is
                            ' 14, and Substring(11, 2) gives "ab".
                            If strOne(i + 7) = "%"c Then
                                If strOne(e - 1) = "%"c Then
                                    ' Wenn der 7. Buchstabe ein % ist, ist es entweder contains oder ends
                                    o.op = OperatorType.Contains
                                    o.Value = strOne.Substring(i + 8, e - i - 9).ToLower
                                Else
                                    o.op = OperatorType.EndsWith
                                    o.Value = strOne.Substring(i + 8, e - i - 8).ToLower
                                End If
                            Else
                                If strOne(e - 1) = "%"c Then
                                    o.op = OperatorType.StartsWith
                                    o.Value = strOne.Substring(i + 7, e - 8 - i).ToLower
                                Else
                                    o.op = OperatorType.SqlLike
                                    o.Value = strOne.Substring(i + 8, e - i - 8).ToLower
                                End If
                            End If
                        End If
                    End If
                    operators.Add(o)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The terms combined with OR. RefreshList reads this list directly so it can test each
        ''' term against its own property.
        ''' </summary>
        Friend operators As New List(Of OperatorItem)
        Private Shared operatorBreakChars() As Char = {"<"c, ">"c, "="c}

        ''' <summary>
        ''' Tests every term against one value and returns True at the first match; an empty list
        ''' yields False.
        ''' </summary>
        Public Overloads Overrides Function IsTrue(oValue As Object) As Boolean
            Dim bResult As Boolean
            For Each op In operators
                bResult = op.isTrue(oValue)
                If bResult Then Exit For
            Next
            Return bResult
        End Function

        ''' <summary>
        ''' Returns False for Nothing. A Date value is compared with DateValue, and an Integer,
        ''' Double, Single or Decimal value is compared numerically with DoubleValue. Anything else,
        ''' including Long and strings, is compared as text, case-insensitively, with
        ''' String.Compare. Example: Integer 5 against "&gt; 3" tests 5 &gt; 3. "Berlin" against
        ''' "&lt; 'M'" leaves dblNumber NaN, so the text comparison is negative and the result is
        ''' True.
        ''' </summary>
        Public Overloads Shared Function CompareNumber(oValue As Object, op As OperatorItem) As Boolean
            Dim bResult As Boolean
            If oValue Is Nothing Then
                Return False
            End If
            ' Vergleich auf Zahlen
            ' jedenfalls auf Compareable
            ' Versuche die Zahl zu casten
            Dim dblNumber As Double = Double.NaN
            Try
                If Not Double.IsNaN(op.DoubleValue) Then
                    If TypeOf (oValue) Is Integer OrElse TypeOf (oValue) Is Double OrElse TypeOf (oValue) Is Single OrElse TypeOf (oValue) Is Decimal Then
                        dblNumber = Convert.ToDouble(oValue)
                    End If
                End If
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

            ' For a Date value, operators other than these six comparisons leave the result False.
            If TypeOf oValue Is Date Then
                Dim dateValue = DirectCast(oValue, Date)
                Select Case op.op
                    Case OperatorType.Equal
                        If dateValue = op.DateValue Then
                            bResult = True
                        End If
                    Case OperatorType.NotEqual
                        If dateValue <> op.DateValue Then
                            bResult = True
                        End If
                    Case OperatorType.LessThan
                        If dateValue < op.DateValue Then
                            bResult = True
                        End If
                    Case OperatorType.LessOrEqualThan
                        If dateValue <= op.DateValue Then
                            bResult = True
                        End If
                    Case OperatorType.GreaterThan
                        If dateValue > op.DateValue Then
                            bResult = True
                        End If
                    Case OperatorType.GreaterOrEqualThan
                        If dateValue >= op.DateValue Then
                            bResult = True
                        End If
                End Select
            ElseIf Double.IsNaN(op.DoubleValue) OrElse Double.IsNaN(dblNumber) Then
                ' Strings oder ungewöhnliche Typen mit Compare vergleichen
                ' immer wenn der vergleichswert keine Zahl war oder
                ' der zu vergleichende Wert nicht parsbar war.
                Select Case op.op
                    Case OperatorType.Equal
                        If oValue.ToString.EqualsCI(op.Value) Then
                            bResult = True
                        End If
                    Case OperatorType.NotEqual
                        If Not oValue.ToString.EqualsCI(op.Value) Then
                            bResult = True
                        End If
                    Case OperatorType.LessThan
                        If String.Compare(oValue.ToString, op.Value, True) < 0 Then
                            bResult = True
                        End If
                    Case OperatorType.LessOrEqualThan
                        If String.Compare(oValue.ToString, op.Value, True) <= 0 Then
                            bResult = True
                        End If
                    Case OperatorType.GreaterThan
                        If String.Compare(oValue.ToString, op.Value, True) > 0 Then
                            bResult = True
                        End If
                    Case OperatorType.GreaterOrEqualThan
                        If String.Compare(oValue.ToString, op.Value, True) >= 0 Then
                            bResult = True
                        End If
                End Select
            Else
                ' Zahlenvergleich
                Select Case op.op
                    Case OperatorType.Equal
                        If dblNumber = op.DoubleValue Then
                            bResult = True
                        End If
                    Case OperatorType.NotEqual
                        If dblNumber <> op.DoubleValue Then
                            bResult = True
                        End If
                    Case OperatorType.LessThan
                        If dblNumber < op.DoubleValue Then
                            bResult = True
                        End If
                    Case OperatorType.LessOrEqualThan
                        If dblNumber <= op.DoubleValue Then
                            bResult = True
                        End If
                    Case OperatorType.GreaterThan
                        If dblNumber > op.DoubleValue Then
                            bResult = True
                        End If
                    Case OperatorType.GreaterOrEqualThan
                        If dblNumber >= op.DoubleValue Then
                            bResult = True
                        End If
                End Select
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' One parsed term: the property name, the operand text with its number and date parses,
        ''' and the operator.
        ''' </summary>
        Public Class OperatorItem
            Public PropertyName As String
            Public Value As String
            Public DoubleValue As Double
            Public DateValue As Date
            Public op As OperatorType

            ''' <summary>
            ''' Regexes are cached per OperatorItem and keyed by pattern text, so a refresh over
            ''' many rows builds each SqlLike regex only once.
            ''' </summary>
            Private patternCache As New clAutoObjectCache(Of Regex)(Function(ByVal pattern As String) New Regex(pattern))

            ''' <summary>
            ''' Comparison operators go through CompareNumber. The text operators match against the
            ''' lower-cased Value with the CI helpers and are False for Nothing. The emptiness tests
            ''' treat DBNull like Nothing, because its ToString is empty.
            ''' </summary>
            Public Function isTrue(oValue As Object) As Boolean
                Dim bResult As Boolean = False
                Select Case op
                    Case OperatorType.Equal
                        bResult = CompareNumber(oValue, Me)

                    Case OperatorType.NotEqual
                        bResult = CompareNumber(oValue, Me)

                    Case OperatorType.LessThan
                        bResult = CompareNumber(oValue, Me)

                    Case OperatorType.LessOrEqualThan
                        bResult = CompareNumber(oValue, Me)

                    Case OperatorType.GreaterThan
                        bResult = CompareNumber(oValue, Me)

                    Case OperatorType.GreaterOrEqualThan
                        bResult = CompareNumber(oValue, Me)

                    Case OperatorType.StartsWith
                        If oValue IsNot Nothing Then
                            If oValue.ToString.StartsWithCI(Value) Then
                                bResult = True
                            End If
                        End If

                    Case OperatorType.Contains
                        If oValue IsNot Nothing Then
                            If oValue.ToString.IndexOfCI(Value) > -1 Then
                                bResult = True
                            End If
                        End If

                    Case OperatorType.EndsWith
                        If oValue IsNot Nothing Then
                            If oValue.ToString.EndsWithCI(Value) Then
                                bResult = True
                            End If
                        End If

                    Case OperatorType.SqlLike
                        If oValue IsNot Nothing Then
                            ' The escaped value becomes the pattern, and IsMatch is not anchored,
                            ' so a match anywhere in the text counts.
                            Dim pattern As String = Regex.Escape(Value).Replace("_", "?")
                            bResult = patternCache.Item(pattern).IsMatch(oValue.ToString())
                        End If
                    Case OperatorType.IsNull
                        If oValue Is Nothing OrElse oValue.Equals(DBNull.Value) Then
                            bResult = True
                        End If

                    Case OperatorType.IsEmpty
                        If oValue Is Nothing OrElse oValue.Equals(DBNull.Value) OrElse String.IsNullOrEmpty(oValue.ToString()) Then
                            bResult = True
                        End If

                    Case OperatorType.IsNotEmpty
                        If oValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(oValue.ToString()) Then
                            bResult = True
                        End If

                End Select
                Return bResult
            End Function
        End Class

        Public Enum OperatorType
            Equal
            NotEqual
            LessThan
            LessOrEqualThan
            GreaterThan
            GreaterOrEqualThan
            StartsWith
            Contains
            EndsWith
            SqlLike
            IsNull
            IsEmpty
            IsNotEmpty
        End Enum

        ''' <summary>
        ''' RefreshList uses this to route a lone equality to clFilterComparer.
        ''' </summary>
        Public ReadOnly Property IsSimpleFilter As Boolean
            Get
                Return operators.Count = 1 AndAlso operators(0).op = OperatorType.Equal
            End Get
        End Property


    End Class

    Public Interface IFilterComparer
        Function IsTrue(val As Object) As Boolean
    End Interface

    Public Delegate Sub FilterChangedEventHandler(sender As clBindingListView(Of T))
    ''' <summary>
    ''' Raised by the Filter setter after the view has been rebuilt.
    ''' </summary>
    Public Event FilterChanged As FilterChangedEventHandler

    ''' <summary>
    ''' Wir brauchen private Variable, damit zum Filtern auf die originale Liste 
    ''' der Objekte, die in der Grid noch nicht angezeigt sind, zurückgegriffen 
    ''' werden kann  
    ''' </summary>   
    Public BaseList As New List(Of T)


    Private _Filter As String
    Public Property Filter As String Implements IBindingListView.Filter
        Get
            Return _Filter
        End Get
        Set(value As String)
            ' Runs only if the old or the new filter is non-empty, so clearing an already empty
            ' filter does not refresh. Setting the same non-empty text refreshes again.
            If Not String.IsNullOrEmpty(value) OrElse Not String.IsNullOrEmpty(Filter) Then
                _Filter = value
                RefreshList()
                RaiseEvent FilterChanged(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Filter setter, so the view is rebuilt and FilterChanged is raised.
    ''' </summary>
    Public Shadows Sub RemoveFilter() Implements IBindingListView.RemoveFilter
        Filter = Nothing
    End Sub

    Public ReadOnly Property SupportsFiltering As Boolean Implements IBindingListView.SupportsFiltering
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' The sort keys, primary first; ApplySortCore keeps at most three.
    ''' </summary>
    Private mvSortDescriptions() As ListSortDescription = {}

    ''' <summary>
    ''' BindingList consumers see only the primary key: its direction here, or Ascending when the
    ''' list is unsorted.
    ''' </summary>
    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        Get
            If SortDescriptions.Count = 0 Then
                Return ListSortDirection.Ascending
            Else
                Return SortDescriptions(0).SortDirection
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives the primary key's property, or Nothing when the list is unsorted.
    ''' </summary>
    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        Get
            If SortDescriptions.Count = 0 Then
                Return Nothing
            Else
                Return SortDescriptions(0).PropertyDescriptor
            End If
        End Get
    End Property


    ''' <summary>
    ''' Walks the IDs from last to first, because each ApplySortCore call puts its key in front;
    ''' strFieldIDs(0) therefore ends up primary, within the three-key limit. Each ID maps to the
    ''' property "FID" plus fid.Left(5) and sorts descending when it ends with "desc" in any case.
    ''' Each call refreshes the list.
    ''' </summary>
    Public Sub ApplySortFieldIDs(strFieldIDs As String(), oTypicalItem As T)

        ' siehe widgetsortdescription

        For n As Integer = strFieldIDs.GetUpperBound(0) To 0 Step -1
            Dim fid = strFieldIDs(n)
            'Ziemlich schmutzig, aber so leicht geht es halt nicht einfach zumachen.
            ApplySortCore(GetProp("FID" & fid.Left(5), oTypicalItem), IIf(fid.ToLower.EndsWith("desc"), ListSortDirection.Descending, ListSortDirection.Ascending))
        Next
    End Sub

    ''' <summary>
    ''' Same last-to-first order as ApplySortFieldIDs, asking for Ascending each time. A property
    ''' that is already the primary key has its direction toggled instead.
    ''' </summary>
    Public Sub ApplySort(props() As String, oTypicalItem As T)
        For n As Integer = props.GetUpperBound(0) To 0 Step -1
            Dim s = props(n)
            ApplySortCore(GetProp(s, oTypicalItem), ListSortDirection.Ascending)
        Next
    End Sub


    ''' <summary>
    ''' Replaces all sort keys with a copy of the collection's entries, without the three-key limit,
    ''' then refreshes. An empty collection gives an unsorted view.
    ''' </summary>
    Public Sub ApplySort(sorts As ListSortDescriptionCollection) Implements IBindingListView.ApplySort
        Dim oSorts(sorts.Count - 1) As ListSortDescription
        sorts.CopyTo(oSorts, 0)
        mvSortDescriptions = oSorts
        RefreshList()
    End Sub

    ''' <summary>
    ''' If prop is the same descriptor instance as the current primary key, its direction flips.
    ''' Otherwise prop goes first and the older keys shift back: keys A, B, C plus a new D give D,
    ''' A, B.
    ''' </summary>
    Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
        ' mehrfaches Drücken einer Spaltenübeschrift setzt die Reihenfolge intuitiv herum
        If mvSortDescriptions.Length > 0 AndAlso mvSortDescriptions(0).PropertyDescriptor Is prop Then
            mvSortDescriptions(0).SortDirection = IIf(mvSortDescriptions(0).SortDirection = ListSortDirection.Ascending, ListSortDirection.Descending, ListSortDirection.Ascending)
        Else
            'Neue Liste mit höchstens 3 Feldern (letzte weg)
            Dim newSorts(Math.Min(mvSortDescriptions.Length, 2)) As ListSortDescription
            For i = newSorts.GetUpperBound(0) To 1 Step -1
                newSorts(i) = mvSortDescriptions(i - 1)
            Next
            newSorts(0) = New ListSortDescription(prop, direction)
            mvSortDescriptions = newSorts
        End If

        RefreshList()
    End Sub

    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
        Get
            Return True
        End Get
    End Property


    Public ReadOnly Property SupportsAdvancedSorting As Boolean Implements IBindingListView.SupportsAdvancedSorting
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Wraps the current key array in a new collection on each read.
    ''' </summary>
    Public ReadOnly Property SortDescriptions As ListSortDescriptionCollection Implements IBindingListView.SortDescriptions
        Get
            Return New ListSortDescriptionCollection(mvSortDescriptions)
        End Get
    End Property

    ''' <summary>
    ''' Counts BaseList, which includes items hidden by the filter and items removed with Remove.
    ''' </summary>
    Public ReadOnly Property UnfilteredCount As Integer Implements IBindingListViewEx.UnfilteredCount
        Get
            If BaseList Is Nothing Then
                Return 0
            End If
            Return BaseList.Count
        End Get
    End Property

    ''' <summary>
    ''' Sortierung aufheben
    ''' </summary>
    ''' <remarks></remarks>
    Overloads Sub ClearSort()
        ' Does not refresh; the row order changes at the next RefreshList.
        mvSortDescriptions = {}
    End Sub

    Public Sub New()
        'Codeanalyse erschwert wieder alles, 2 virtuelle Calls im Konstruktor von Wegen Report wäre scheisse, schlimmer noch Fehler
    End Sub

    Public Sub New(oList As IEnumerable(Of T))
        ' LoadWithArray runs the overridable RefreshList during construction.
        LoadWithArray(oList)
    End Sub

    ''' <summary>
    ''' Adds the other list's full BaseList to both lists, then hides its deleted items through
    ''' Remove, so they land in Deleted here too. Filter and sort are not copied, so every other
    ''' item is visible and unsorted.
    ''' </summary>
    Public Sub New(oToClone As clBindingListView(Of T))
        Me.AddRange(oToClone.BaseList)
        oToClone.Deleted.ForEach(Sub(d) Remove(d))
    End Sub

    Private Shared Function SplitFilterOnAND(filter As String) As String()
        ' With bracketPreventSplit False, an AND inside parentheses also splits: "([A] = '1' AND
        ' [B] = '2')" becomes "([A] = '1'" and "[B] = '2')".
        Return SplitWithQuotesAndBrackets(filter, " AND ", False)
    End Function

    Public Shared regexAndFilterSplitter As New Regex("('.*?'|"".*?""|.*?)( +AND )", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' RefreshList uses this to detect a space-padded AND or OR in a part and choose the complex
    ''' comparer.
    ''' </summary>
    Public Shared regexAndOrOrFilterSplitter As New Regex("('.*?'|"".*?""|.*?)( +(AND|OR) +)", RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Splits at each case-insensitive splitWord outside single quotes; with bracketPreventSplit
    ''' True, only at parenthesis depth 0. For example, "[A] = 'x AND y' AND [B] = 'z'" gives "[A] =
    ''' 'x AND y'" and "[B] = 'z'". Null or empty input returns an empty array.
    ''' </summary>
    Private Shared Function SplitWithQuotesAndBrackets(filter As String, splitWord As String, bracketPreventSplit As Boolean) As String()
        If String.IsNullOrEmpty(filter) Then
            Return Array.Empty(Of String)()
        End If

        Dim InSpace As Boolean = False
        Dim parenthesesCount = 0
        Dim lastCutStart = 0
        Dim outputList As New List(Of String)
        For n As Integer = 0 To filter.Length - 1
            Dim c = filter(n)
            If CStr(c) = "'" Then
                InSpace = Not InSpace
            ElseIf Not InSpace Then
                If CStr(c) = "(" Then
                    parenthesesCount += 1
                ElseIf CStr(c) = ")" Then
                    parenthesesCount -= 1
                ElseIf Not bracketPreventSplit OrElse parenthesesCount = 0 Then
                    If String.Compare(filter, n, splitWord, 0, splitWord.Length, True) = 0 Then
                        outputList.Add(filter.Substring(lastCutStart, n - lastCutStart))
                        lastCutStart = n + splitWord.Length
                    End If
                End If
            End If
        Next

        ' A filter ending in the split word adds no empty last part.
        If filter.Length > lastCutStart Then
            outputList.Add(filter.Substring(lastCutStart))
        End If
        Return outputList.ToArray()
    End Function

    Public Function GetListName(listAccessors() As PropertyDescriptor) As String Implements ITypedList.GetListName
        Return GetType(T).Name
    End Function

    ''' <summary>
    ''' Offers only properties matching BrowsableAttribute(True). Types derived from
    ''' clRowObjectsBase supply their own collection through GetPropertyDescriptorCollection.
    ''' </summary>
    Public Function GetItemProperties(listAccessors() As PropertyDescriptor) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties
        Static attributesNotBrowsable As Attribute() = {New BrowsableAttribute(True)}
        If GetType(clRowObjectsBase).IsAssignableFrom(GetType(T)) Then
            Return clRowObjectsBase.GetPropertyDescriptorCollection(GetType(T), attributesNotBrowsable)
        Else
            Return TypeDescriptor.GetProperties(GetType(T), attributesNotBrowsable)
        End If
    End Function

End Class

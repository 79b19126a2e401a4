''' <summary>
''' Stores values in a Hashtable by string key, with a parallel ArrayList of keys that fixes
''' insertion order, so items can be read by key or by 1-based position. Each add and remove updates
''' both structures together. Items added without a key get a generated numeric key. The nested
''' enumerator walks positions 1 to Count and records each visited key for LastForEachKey.
''' </summary>
Public Class clSCollection
    Implements System.Collections.IEnumerable

    Dim m_cnt As Integer
    Dim m_col As Collections.Hashtable
    Dim m_keys As ArrayList
    Dim m_de As DictionaryEntry = Nothing
    Dim m_enum As clSEnumerator
    ''' <summary>
    ''' When False, assigning through the key indexer to a key not yet present throws instead of
    ''' appending.
    ''' </summary>
    Dim m_AllowItemAssignments As Boolean


    Sub New()
        Call Clear()
        m_AllowItemAssignments = True
    End Sub

    Property AllowItemAssignments() As Boolean
        Get
            AllowItemAssignments = m_AllowItemAssignments
        End Get
        Set(value As Boolean)
            m_AllowItemAssignments = value
        End Set
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Each call replaces the stored enumerator, so LastForEachKey reflects whichever loop
        ' started most recently.
        m_enum = New clSEnumerator(Me)
        GetEnumerator = m_enum
    End Function

    Default Property Item(ByVal index As Object) As Object
        Get
            ' Dispatches on runtime type: a String such as "3" is used as a key, a numeric
            ' non-string such as 3 becomes a 1-based position, and anything else reads Nothing and
            ' is ignored on assignment.
            If TypeOf index Is String Then
                Return Item(CStr(index))
            ElseIf IsNumeric(index) = True Then
                Return Item(CInt(index))
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If TypeOf index Is String Then
                Item(CStr(index)) = value
            ElseIf IsNumeric(index) Then
                Item(CInt(index)) = value
            End If
        End Set
    End Property

    Default Property Item(ByVal index As Integer) As Object
        Get

            ' Positions are 1-based: index 1 reads the key at m_keys(0), then looks that key up in
            ' the table.
            Return m_col.Item(m_keys.Item(index - 1))
        End Get
        Set(value As Object)
            ' Goes through the key setter, so the existing entry is overwritten in place and its
            ' position is kept.
            Item(CStr(m_keys.Item(index - 1))) = value
        End Set
    End Property

    Public ReadOnly Property StringItem(ByVal index As Integer) As String
        Get
            Return CStr(m_col.Item(m_keys.Item(index - 1)))
        End Get
    End Property


    Default Property Item(ByVal key As String) As Object
        Get
            Return m_col.Item(key)
        End Get
        Set(value As Object)
            If Me.Exists(key) = False Then
                If m_AllowItemAssignments Then
                    Add(value, key)
                Else
                    Throw New Exception("unkown Key")

                End If
            Else
                m_col.Item(key) = value
            End If

        End Set
    End Property


    ReadOnly Property Count() As Integer
        Get
            Return m_col.Count()
        End Get
    End Property

    ReadOnly Property Key(index As Integer) As String
        Get
            Dim strKey As String
            strKey = CStr(m_keys(index - 1))
            Return strKey
        End Get
    End Property

    ReadOnly Property LastForEachKey() As String
        Get
            Return m_enum.LastForEachKey
        End Get
    End Property
    Function Exists(ByVal strKey As String) As Boolean
        If (strKey Is Nothing) Then
            Exists = False
        Else
            Exists = m_col.ContainsKey(strKey)
        End If
    End Function

    Sub Add(value As Object, Optional key As String = Nothing)
        ' A Static local in an instance method is kept per instance: it is seeded from the clock
        ' tick count on the first Add, so two unkeyed adds get consecutive keys n and n+1.
        Static mintNextKeyID As Long = Date.Now.Ticks
        If (key Is Nothing) Then
            key = mintNextKeyID.ToString()
            mintNextKeyID += 1
        End If
        ' Hashtable.Add throws on a duplicate key before the key list is touched, so both
        ' structures stay in step.
        m_col.Add(key, value)
        m_keys.Add(key)
    End Sub

    Sub AddRange(oValues As IEnumerable)
        For Each value In oValues
            Add(value, Nothing)
        Next
    End Sub

    Sub Remove(key As String)
        m_col.Remove(key)
        ' ArrayList.Remove drops the first matching key; an absent key changes neither structure.
        m_keys.Remove(key)
    End Sub

    Sub Remove(index As Integer)
        ' The key is read before RemoveAt shifts the later positions.
        m_col.Remove(Me.Key(index))
        m_keys.RemoveAt(index - 1)
    End Sub

    Sub Clear()
        m_col = New Collections.Hashtable
        m_keys = New ArrayList
        m_cnt = 0
    End Sub

    ''' <summary>
    ''' Returns vDefault when the key is absent or Nothing, since Exists reports False for a Nothing
    ''' key.
    ''' </summary>
    Public Function ItemSecure(ByVal strKey As String, Optional ByVal vDefault As Object = Nothing) As Object
        If Exists(strKey) Then
            Return Item(strKey)
        Else
            Return vDefault
        End If
    End Function

    Public Class clSEnumerator
        Implements System.Collections.IEnumerator

        Dim m_Collection As clSCollection
        Dim m_Pos As Integer
        Dim m_LastForEachKey As String

        Sub New(col As clSCollection)
            m_Collection = col

            Reset()
        End Sub

        ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                m_LastForEachKey = m_Collection.Key(m_Pos)
                Return m_Collection.Item(m_Pos)
            End Get
        End Property

        Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            m_Pos = m_Pos + 1
            ' Returns True while the advanced position is within 1 to Count; otherwise the
            ' function ends without a Return and yields False.
            If m_Pos <= m_Collection.Count Then Return True
        End Function

        Sub Reset() Implements System.Collections.IEnumerator.Reset
            ' Position 0 lies before the first item; MoveNext advances before Current is read, so
            ' the first item read is position 1.
            m_Pos = 0
            m_LastForEachKey = Nothing
        End Sub

        ReadOnly Property LastForEachKey() As String
            Get
                Return m_LastForEachKey
            End Get
        End Property
    End Class

End Class

''' <summary>
''' Holds one value that is either a scalar, a one-dimensional array or a two-dimensional array,
''' depending on VariantType. Value reads or writes the element at index1 and index2, and grows the
''' array when needed. Setting VariantType discards the stored value, so it has to be set before
''' Value is written. Xml saves the stored data and type through clXMLPropBag and restores both.
''' </summary>
Public Class clVariant
    Private Const strTree As String = "clVariant"
    Private index1, index2 As Integer
    Private m_value As Object
    Private m_type As Long

    Enum enVariantType
        envariant = 0
        en1dim = 1
        en2dim = 2
    End Enum

    Public Property Value() As Object
        Get
            Select Case m_type
                Case enVariantType.envariant
                    Value = m_value
                Case enVariantType.en1dim
                    Value = m_value(index1)
                Case enVariantType.en2dim
                    Value = m_value(index1, index2)
                Case Else
                    ' A type code outside the enum reads back as Nothing, and writes to it are
                    ' ignored.
                    Value = Nothing
            End Select
        End Get
        Set(ByVal Value As Object)
            Select Case m_type
                Case enVariantType.envariant
                    m_value = Value
                Case enVariantType.en1dim
                    ' The array grows to one slot past the index while keeping its contents. For
                    ' example, with an upper bound of 0 and index1 of 3, it becomes 0 to 4.
                    If UBound(m_value) < index1 Then
                        ReDim Preserve m_value(index1 + 1)
                    End If
                    m_value(index1) = Value
                Case enVariantType.en2dim
                    ' ReDim Preserve can only resize the last dimension, so a larger array is
                    ' built and the old cells are copied in. For example, with bounds (0,0) and
                    ' indexes (2,1), the new array is 0 to 2 by 0 to 1.
                    If UBound(m_value, 1) < index1 Or UBound(m_value, 2) < index2 Then
                        Dim ar(0 To Max(index1, UBound(m_value, 1)), 0 To Max(index2, UBound(m_value, 2))) As Object
                        For i As Integer = LBound(m_value, 1) To UBound(m_value, 1)
                            For j As Integer = LBound(m_value, 2) To UBound(m_value, 2)
                                ar(i, j) = m_value(i, j)
                            Next
                        Next
                        m_value = ar
                    End If
                    m_value(index1, index2) = Value
                Case Else
            End Select
        End Set
    End Property
    Public Property Xml() As String
        Get
            Dim oXp As New clXMLPropBag()
            oXp.SetXMLValue(strTree, "Data", m_value, False)
            oXp.SetXMLValue(strTree, "Type", m_type, False)
            Xml = oXp.Xml
        End Get
        Set(ByVal Value As String)
            Dim oXp As New clXMLPropBag
            oXp.Xml = Value
            ' The restore assigns the data and type directly instead of going through VariantType,
            ' so the loaded contents are not reset.
            m_value = oXp.GetXMLValue(strTree, "Data", Nothing)
            m_type = CType(oXp.GetXMLValue(strTree, "Type", Nothing), Long)

        End Set
    End Property
    Public Property VariantType() As Integer
        Get
            VariantType = m_type
        End Get
        Set(ByVal vNewValue As Integer)
            m_type = vNewValue
            ' Each type starts with a fresh, empty container: Nothing, a one-slot array, or a
            ' one-by-one array.
            Select Case vNewValue
                Case enVariantType.envariant
                    m_value = Nothing
                Case enVariantType.en1dim
                    ReDim m_value(0)
                Case enVariantType.en2dim
                    ReDim m_value(0, 0)
                Case Else
            End Select
        End Set
    End Property
    Private Sub Initialize()
        VariantType = enVariantType.envariant
    End Sub

    Sub New()
        Initialize()
    End Sub

    Sub New(ByVal oValue As Object)
        Initialize()
        ' Initialize has just set the scalar type, so the argument is stored whole, not as an
        ' array element.
        Value = CType(CObj(oValue), Object)
    End Sub
End Class

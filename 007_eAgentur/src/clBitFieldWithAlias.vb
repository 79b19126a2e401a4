''' <summary>
''' Pairs a field, with its optional table alias, with a bit number, which Parse builds from text
''' such as "FLD,2". ToString writes the same shape back with BIT_FIELD_SEPARATOR.
''' </summary>
Public Class clBitFieldWithAlias
    Inherits clFieldWithAlias
    Public Const BIT_FIELD_SEPARATOR As Char = ","c

    Private mBit As Integer
    Public Property Bit As Integer
        Get
            Return mBit
        End Get
        Set
            mBit = Value
        End Set
    End Property
    Public Sub New(oField As mdFieldmap.FieldMap.Entry, bit As Integer, Optional strAliasValue As String = Nothing)
        MyBase.New(oField, strAliasValue)
        Me.mBit = bit
    End Sub
    ''' <summary>
    ''' With alias "x", field id "F" and bit 3 this gives "x~F,3"; without an alias it gives "F,3".
    ''' </summary>
    Public Overrides Function ToString() As String
        If mdTools.IsNotEmpty(TableAlias) Then
            Return TableAlias & clAlias.SEPARATOR & FieldId & BIT_FIELD_SEPARATOR & Bit.ToString
        Else
            Return FieldId & BIT_FIELD_SEPARATOR & Bit.ToString
        End If
    End Function
End Class

''' <summary>
''' Zusatzangaben zu Tabellen eines Datenblocks.
''' </summary>
Public Class clTableAttributes
    ''' <summary>Ereigniszuordnungen (ER) eines Vertrags.</summary>
    Public ReadOnly Property ERList As New clERList

    Public Class clERList
        ''' <summary>Feld des Vertrags, dessen Wert der Owner seiner Ereigniszuordnungen (7L999) ist.</summary>
        Public Property BEAField As String = xtbl.VT.Owner
    End Class
End Class

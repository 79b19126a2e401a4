Namespace fmCustomization
    ''' <summary>
    ''' Benutzerdefinierte Tabellen und Felder: ZZ ist die Tabelle der benutzerdefinierten Felder und
    ''' Basis der benutzerdefinierten Tabellen; ohne ZZ in der TableMap ist sie Nothing.
    ''' </summary>
    Public Module mdCustomTables
        Public ReadOnly Property ZZ As mdFieldmap.TableMap.Entry
            Get
                Return If(mdGlobals.TableMap IsNot Nothing AndAlso mdGlobals.TableMap.ContainsKey("ZZ"), mdGlobals.TableMap("ZZ"), Nothing)
            End Get
        End Property
    End Module
End Namespace

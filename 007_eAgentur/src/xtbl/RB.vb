' Declares the field codes of table "R0" and its map-entry lookup. The fields fall into reference
' codes, descriptive settings and administration codes. Because these are Const, Visual Basic
' copies each value into every compiled caller, so changing a code means rebuilding the code that
' uses it.
Namespace xtbl
Public Class RB

    Public Const TableID As String = "R0"
    Public Const ID As String = "R0000"

    ''' <summary>
    ''' Phasen
    ''' </summary>
    Public Const Phasen As String = "R06P3"

    Public Const KategorieID As String = "R06R2"
    ''' <summary>
    ''' Ebene is obsolete but still resolves to its code, so existing callers compile with a
    ''' warning.
    ''' </summary>
    <Obsolete> Public Const Ebene As String = "R06R5"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Const Name As String = "R0800"

    Public Const Description As String = "R0801"

    ''' <summary>
    ''' Einstellhinweise
    ''' </summary>
    Public Const Hinweise As String = "R0802"

    ''' <summary>
    ''' Analyse Intervall
    ''' </summary>
    Public Const Intervall As String = "R0803"

    ''' <summary>
    ''' inaktiv
    ''' </summary>
    Public Const Inaktiv As String = "R0804"

    ''' <summary>
    ''' wesentlich
    ''' </summary>
    Public Const Wesentlich As String = "R0805"

    ''' <summary>
    ''' passiv
    ''' </summary>
    Public Const Passiv As String = "R0806"

    ''' <summary>
    ''' Einstellhinweise Alarm Date
    ''' </summary>
    Public Const HinweiseAlarmDate As String = "R0807"
    ''' <summary>
    ''' Einstellhinweise Alarm Wert
    ''' </summary>
    Public Const HinweiseAlarmValue As String = "R0808"

    Public Const Sort As String = "R0809"

    ''' <summary>
    ''' Typ
    ''' </summary>
    Public Const [Type] As String = "R0810"

    ''' <summary>
    ''' Management Strategie
    ''' </summary>
    Public Const ManagementStrategy As String = "R0811"

#End Region

#Region "Administration"
    Public Const Changed As String = "R0900"
    Public Const Replicationdate As String = "R0901"
    Public Const Created As String = "R0903"
    Public Const CreatedBy As String = "R0904"
    Public Const Modified As String = "R0907"
    Public Const ModifiedBy As String = "R0908"
    ''' <summary>
    ''' Among the tables here, only RB, RK, RN and RW declare ConfigHash and ConfigPath, and each
    ''' uses the same "914" and "917" suffixes.
    ''' </summary>
    Public Const ConfigHash As String = "R0914"
    Public Const ConfigPath As String = "R0917"
    Public Const Owner As String = "R0999"
#End Region

    ''' <summary>
    ''' Each read indexes mdGlobals.TableMap with "R0" and caches nothing.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RB.TableID)
        End Get
    End Property

End Class
End Namespace

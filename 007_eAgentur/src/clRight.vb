Imports System.ComponentModel

''' <summary>
''' A right of the rights list: its definition (Base) and the entries (clRightElement) of default,
''' groups and user that were merged into it. The entries of the highest level decide; among them the
''' last added sets the value, and the elements of those with that value limit the right.
''' The public properties are the columns of the rights grid in the user administration; a click on
''' Value or ElementList goes to clRightsList, which toggles the value or edits the elements.
''' </summary>
Public Class clRight
    <mdColumnStyle.NoColumn> Public Property Base As clRightsManagement.clBaseRight
    ''' <summary>The element keys of the deciding entries (e.g. mandator or product keys).</summary>
    <mdColumnStyle.NoColumn> Public ReadOnly Property Elements As New List(Of String)
    <mdColumnStyle.NoColumn> Public ReadOnly Property RightElements As New List(Of clRightElement)
    <mdColumnStyle.NoColumn> Public Property Dirty As Boolean
    Private mlstDeleted As New List(Of clRightElement)
    Private mnValue As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enDefault
    Private mnMaxLevel As Integer = Integer.MinValue
    Private mstrLevelUser As String

    Public ReadOnly Property Name As String
        Get
            Return Base.Name
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return Base.Desc
        End Get
    End Property

    <mdColumnStyle.ColumnStyle(EnableCellOnClick:=True)> Public ReadOnly Property Value As clRightsManagement.enRightsState
        Get
            Return mnValue
        End Get
    End Property

    <mdColumnStyle.ColumnStyle(EnableCellOnClick:=True)> Public ReadOnly Property ElementList As String
        Get
            Return String.Join(", ", Elements)
        End Get
    End Property

    Public ReadOnly Property Level As Integer
        Get
            Return MaxLevel
        End Get
    End Property

    Public ReadOnly Property LevelUser As String
        Get
            Return mstrLevelUser
        End Get
    End Property

    <mdColumnStyle.NoColumn> Public ReadOnly Property MaxLevel As Integer
        Get
            Return If(mnMaxLevel = Integer.MinValue, 0, mnMaxLevel)
        End Get
    End Property

    Public Sub AddRightElement(ByVal oRE As clRightElement)
        If mdTools.IsEmpty(oRE.Name) Then oRE.Name = Name
        RightElements.Add(oRE)
        Recalculate()
    End Sub

    Public Sub AddRightElement(ByVal nValue As clRightsManagement.enRightsState, ByVal nLevel As Integer, ByVal strUser As String)
        AddRightElement(New clRightElement With {.Name = Name, .Value = nValue, .Level = nLevel, .Username = strUser})
    End Sub

    ''' <summary>
    ''' Sets the value for this session only; nothing is stored.
    ''' </summary>
    Public Sub SetValue(ByVal nValue As clRightsManagement.enRightsState)
        mnValue = nValue
    End Sub

    Private Sub Recalculate()
        Elements.Clear()
        If RightElements.Count = 0 Then
            mnMaxLevel = Integer.MinValue
            mnValue = clRightsManagement.enRightsState.enDefault
            mstrLevelUser = Nothing
            Exit Sub
        End If
        mnMaxLevel = RightElements.Max(Function(r) r.Level)
        Dim arrTop = RightElements.Where(Function(r) r.Level = mnMaxLevel).ToList
        mnValue = arrTop.Last.Value
        mstrLevelUser = arrTop.Last.Username
        For Each oRE In arrTop
            If oRE.Value = mnValue AndAlso mdTools.IsNotEmpty(oRE.Element) AndAlso Not Elements.Contains(oRE.Element) Then Elements.Add(oRE.Element)
        Next
    End Sub

    Private Function UserEntries(ByVal strUser As String) As List(Of clRightElement)
        Return RightElements.Where(Function(r) r.Username = strUser).ToList
    End Function

    ''' <summary>
    ''' Switches the value of the user's own entries: undefined, allow, deny, undefined...
    ''' </summary>
    Public Sub ToggleValue(ByVal strUser As String)
        Dim arrOwn = UserEntries(strUser)
        Dim nNext As clRightsManagement.enRightsState
        Select Case If(arrOwn.Count = 0, clRightsManagement.enRightsState.enDefault, arrOwn.Last.Value)
            Case clRightsManagement.enRightsState.enDefault
                nNext = clRightsManagement.enRightsState.enAllow
            Case clRightsManagement.enRightsState.enAllow
                nNext = clRightsManagement.enRightsState.enDeny
            Case Else
                nNext = clRightsManagement.enRightsState.enDefault
        End Select
        If arrOwn.Count = 0 Then
            ' The placeholder of a known right without entries is replaced by the user's entry.
            RightElements.RemoveAll(Function(r) r.Username Is Nothing AndAlso r.Row Is Nothing)
            RightElements.Add(New clRightElement With {.Name = Name, .Username = strUser, .Level = Math.Max(MaxLevel, 1), .Value = nNext})
        Else
            arrOwn.ForEach(Sub(r) r.Value = nNext)
        End If
        Dirty = True
        Recalculate()
    End Sub

    ''' <summary>
    ''' Lets the user edit the elements of his own entries, separated by ";". Returns True when
    ''' they changed.
    ''' </summary>
    Public Function EditElements(ByVal DataBlock As clDataBlock, ByVal oParent As Form, ByVal strUser As String) As Boolean
        Dim arrOwn = UserEntries(strUser)
        Dim strOld As String = String.Join(";", arrOwn.Where(Function(r) mdTools.IsNotEmpty(r.Element)).Select(Function(r) r.Element))
        Dim strValue As String = strOld
        Dim strPrompt As String = _TF("Elemente für {0} ({1}), getrennt durch ';'", Coalesce(Base.Desc, Name), Base.ElementType)
        If mdTools.TextInputBox(oParent, Name, strPrompt, strValue) <> DialogResult.OK OrElse strValue = strOld Then Return False

        Dim nValue As clRightsManagement.enRightsState = If(arrOwn.Count = 0, clRightsManagement.enRightsState.enDefault, arrOwn.Last.Value)
        Dim nLevel As Integer = If(arrOwn.Count = 0, Math.Max(MaxLevel, 1), arrOwn.Last.Level)
        Dim arrNew = strValue.Split(";"c).Select(Function(s) s.Trim).Where(Function(s) s <> "").Distinct.ToList
        ' Entries are reused for the new elements; surplus ones are deleted on save.
        For i As Integer = 0 To Math.Max(arrNew.Count, 1) - 1
            Dim strElement As String = If(i < arrNew.Count, arrNew(i), Nothing)
            If i < arrOwn.Count Then
                arrOwn(i).Element = strElement
            Else
                RightElements.Add(New clRightElement With {.Name = Name, .Username = strUser, .Level = nLevel, .Value = nValue, .Element = strElement})
            End If
        Next
        For i As Integer = Math.Max(arrNew.Count, 1) To arrOwn.Count - 1
            RightElements.Remove(arrOwn(i))
            mlstDeleted.Add(arrOwn(i))
        Next
        Dirty = True
        Recalculate()
        Return True
    End Function

    ''' <summary>
    ''' Adds the changed entries to the bulk: entries of a user are stored, removed ones deleted.
    ''' </summary>
    Public Sub Save(ByVal oBulk As clRowObjectsBulk)
        For Each oRE In RightElements.Where(Function(r) mdTools.IsNotEmpty(r.Username) AndAlso r.Username <> clRightsManagement.User_Base AndAlso r.Username <> "Auto")
            oRE.SaveBulk(oBulk)
        Next
        mlstDeleted.ForEach(Sub(r) r.DeleteBulk(oBulk))
        mlstDeleted.Clear()
        Dirty = False
    End Sub
End Class

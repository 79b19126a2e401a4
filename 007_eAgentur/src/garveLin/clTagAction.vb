' Maps tag lock actions to the table objects they apply to, and handles the result of an access
' check against a tag. The actions exist twice: as flag values in enTagAction and as bit positions
' in enTagActionBitNo. In each bit's Description, the shortcuts after the slash inside the
' parentheses name objects, and PossibleActionObjects turns them into table IDs through
' mdGlobals.TableMap. PossibleActionsForTagTypeObject combines these with the shared
' ObjectHierarchies to build a flag mask for a table, and TagActionToString turns a mask back into
' descriptions. clTagActionCheckAccessResult carries a failed check and shows it to the user,
' either through a progress callback's user-action handler or through a dialog on a parent form.
Imports eAgentur
Imports System.ComponentModel
Imports garveLin.Net.Tools

Namespace Global.garveLin
Public Class clTagAction

  'K[0-9]         Kosten-Klasse
  'S[0-9]         Sicherheits-Klasse
  'P[0-9]         Personen-Stammdaten-Sperre
  'F[0-9]         Firmen-Daten (Produkt-) Sperre
  'KU:Kunde, VT:Vertrag, PR: Produkt, BN: Bankkonto, AD: Adresse/Firma, BE: Benutzer(intern)
  Public Shared ReadOnly Property ObjectHierarchies() As String()()
    Get
      Return _ObjectHierarchies
    End Get
  End Property

  ''' <summary>
  ''' Each inner array is read from a table's position to its end, so an ID collects every entry
  ''' after it in that chain; an ID may sit in several chains, as "80", "20" and "B0" do.
  ''' </summary>
  Private Shared _ObjectHierarchies As String()() = {
    New String() {"21", "80", "20"}, New String() {"B0", "10", "80", "20"}, New String() {"B0", "50"}, New String() {"08"}}

  ''' <summary>
  ''' Reads the object shortcuts from the bit's Description and maps each to a table ID. For
  ''' "Zahlungen: Ausschüttung gesperrt (K1/BN,VT)" the last "(" and the following "/" give "BN,VT",
  ''' because the substring drops the final character, taken to be ")". Returns an empty array when
  ''' either marker is missing or "(" is the first character; shortcuts the table map resolves to an
  ''' empty ID are skipped.
  ''' </summary>
  Public Shared Function PossibleActionObjects(nActionBit As enTagActionBitNo) As String()
    Dim sResult As String = mdTools.GetDescription(nActionBit)
    Dim nPos As Integer = sResult.LastIndexOf("("c)
    If nPos < 1 Then Return Array.Empty(Of String)()
    Dim nObjPos As Integer = sResult.IndexOf("/"c, nPos)
    If nObjPos < 1 Then Return Array.Empty(Of String)()
    sResult = sResult.Substring(nObjPos + 1, sResult.Length - nObjPos - 2) ' Objekte

    Dim sObjects As New List(Of String)
    For Each item In sResult.Split({","c}, System.StringSplitOptions.RemoveEmptyEntries)
      Dim sShortcutTableID As String = mdGlobals.TableMap.TableIDbyShortCut(item)
      If mdTools.IsNotEmpty(sShortcutTableID) Then sObjects.Add(sShortcutTableID)
    Next

    Return sObjects.ToArray()
  End Function

  ''' <summary>
  ''' Builds the enTagAction mask of every action whose objects overlap the given table or any table
  ''' after it in a hierarchy containing it. For "80", both the first and second chains contribute
  ''' "80" and "20", so the list may hold duplicates; these only feed the overlap test. A table
  ''' found in no chain gives an empty list and a zero mask.
  ''' </summary>
  Public Shared Function PossibleActionsForTagTypeObject(strTableID As String) As enTagAction

    Dim lstParentTables As New List(Of String)()
    For Each oHierarchy In ObjectHierarchies
      Dim lIndex As Integer = Array.IndexOf(oHierarchy, strTableID)
      If lIndex < 0 Then Continue For
      ' Alle Elemente bis zum Unimport, der TagTyp haben kann, auslesen
      For i As Integer = lIndex To oHierarchy.GetUpperBound(0)
        lstParentTables.Add(oHierarchy(i))
      Next
    Next

    Dim nResult As enTagAction = 0
    For Each item As enTagActionBitNo In System.Enum.GetValues(GetType(enTagActionBitNo))
      Dim aActionObjects As String() = PossibleActionObjects(item)
      If mdTools.Intersect(lstParentTables, aActionObjects).Count > 0 Then
        ' Bit number n becomes flag 2^n, e.g. enAccessShowInfo = 9 gives 512, the value of the
        ' same action in enTagAction.
        nResult = nResult Or CInt(Math.Pow(2, item))
      End If
    Next

    Return nResult
  End Function

  ''' <summary>
  ''' Joins the descriptions of every bit set in the mask, comma separated and in bit order; a zero
  ''' mask yields an empty string.
  ''' </summary>
  Public Shared Function TagActionToString(nAction As clTagAction.enTagAction) As String
    Dim sResult As String = ""
    For Each nActionBitNo As enTagActionBitNo In System.Enum.GetValues(GetType(enTagActionBitNo))
      If mdTools.IsBitSet(CInt(nAction), nActionBitNo) Then
        If mdTools.IsNotEmpty(sResult) Then sResult &= ","
        sResult &= mdTools.GetDescription(nActionBitNo)
      End If
    Next
    Return sResult
  End Function

  Public Class clTagActionEventArgs
    Public Enum enAccessType
      enRead
      enWrite
      enAccess
    End Enum
    Public Property Target As clRowIdentifier
    Public Property Action As clTagAction.enTagActionBitNo
  End Class

  ''' <summary>
  ''' Outcome of an access check: CheckFailed marks an active lock, ActionFailed the blocked action
  ''' and Tag the tag that caused it. The parameterless constructor leaves CheckFailed False.
  ''' </summary>
  Public Class clTagActionCheckAccessResult
    Public Property CheckFailed As Boolean = False
    Public ActionFailed As enTagActionBitNo
    Public Tag As clTag
    Friend Sub New()
    End Sub

    Public Sub New(nFailedActionBit As enTagActionBitNo)
      CheckFailed = True
      ActionFailed = nFailedActionBit
    End Sub

    Public ReadOnly Property Message As String
      Get
        ' Requires Tag to be set. The placeholders put the tag type name first, then the action
        ' description, then the tag comment.
        Return _TF("Hinweis {1} {0} {2}", mdTools.GetDescription(ActionFailed), Tag.TypeName, Tag.Comment)
      End Get
    End Property

    Public Sub ShowCheckFailedMessage(oParent As clFormWrapper)
      ' Starts the async version without a progress callback and does not wait for it, so its
      ' Boolean result is not looked at.
      ShowCheckFailedMessageAsync(Nothing, oParent)
    End Sub

    Friend Function InteractiveCheckFailed(oParent As clFormWrapper) As Boolean
      ' Blocks on the task's Result with no progress callback, so the decision always comes from
      ' the dialog branch.
      Return InteractiveCheckFailedAsync(Nothing, oParent).Result
    End Function

    ''' <summary>
    ''' Shows the lock notice only when the check failed, and returns True both then and when
    ''' nothing failed; any exception during display yields False.
    ''' </summary>
    Public Async Function ShowCheckFailedMessageAsync(oProgress As clProgressCallback, oParent As clFormWrapper) As Threading.Tasks.Task(Of Boolean)
      Try
        If CheckFailed = False Then Return True

        Dim sTitle As String = _T("")
        Dim sMessage As String = _TF("Der Zugriff auf diese Aktion ist gesperrt." & vbCrLf & "{0}", Message)

        ' The progress callback's user-action handler takes precedence over the direct dialog on
        ' oParent.
        If oProgress IsNot Nothing AndAlso oProgress.HasUserActionHandler Then
          Dim oPart As New clUserInteraction.clPart("info")
          oPart.Title = sTitle
          oPart.Message = sMessage
          oPart.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
          Await oProgress.ShowUserActionAsync(New clUserInteraction With {
              .Parts = {oPart},
              .Style = New clUserInteraction.clStyle() With {.Icon = "info"}
          })
        Else
          mdTools.ShowInfo(oParent, sTitle, sMessage, Nothing, Nothing)
        End If

        Return True ' Zugriff erlaubt

      Catch ex As Exception
        Return False
      End Try

    End Function

    ''' <summary>
    ''' Asks the user whether to override a failed check. True means the lock stays in force and
    ''' False means access may go ahead. False is returned at once when the check did not fail, and
    ''' otherwise only when the user picks option "1000", which is offered only if the tag allows
    ''' elevation.
    ''' </summary>
    Friend Async Function InteractiveCheckFailedAsync(oProgress As clProgressCallback, oParent As clFormWrapper) As Threading.Tasks.Task(Of Boolean)
      If Me.CheckFailed = False Then Return Me.CheckFailed

      Dim lstOptions As New List(Of KeyValuePair(Of String, String))

      If Tag.ElevationAllowed Then
        lstOptions.Add(New KeyValuePair(Of String, String)("1000", _T("Dennoch Zugriff")))
      End If

      Dim sTitle As String = _T("")
      Dim sMessage As String = _TF("Der Zugriff auf dieses Objekt wird protokolliert." & vbCrLf & "{0}", Me.Message)

      If oProgress IsNot Nothing AndAlso oProgress.HasUserActionHandler Then
        ' Schnittstelle
        Dim oPart As New clUserInteraction.clPart("overridecheck")
        oPart.Title = sTitle
        oPart.Message = sMessage
        oPart.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
        oPart.Options = lstOptions
        Dim dlgRes As DialogResult = Await oProgress.ShowUserActionAsync(New clUserInteraction With {
            .Parts = {oPart},
            .Style = New clUserInteraction.clStyle() With {.Icon = "info"}
        })
        If dlgRes = DialogResult.Cancel Then
          Return True ' Cancel, true, denn check fehlgeschlagen = Sperre aktiv, CheckFailed = True
        End If

        ' Only the elevation option releases the lock; any other selection keeps it.
        If oPart.Result = "1000" Then
          Return False
        End If
        Return True ' Cancel, true, denn check fehlgeschlagen = Sperre aktiv, CheckFailed = True

      Else
        Dim nRes As Integer
        ' The dialog path always gets an extra "Ja" option keyed "2000", which, like any result
        ' other than 1000, keeps the lock.
        lstOptions.Add(New KeyValuePair(Of String, String)("2000", _T("Ja")))

        Dim lstStrings As New List(Of String)
        For Each item In lstOptions
          ' Options are passed to ShowInfo as "label|key", and its integer result is compared with
          ' the key 1000 below.
          lstStrings.Add(item.Value & "|" & item.Key)
        Next
        nRes = mdTools.ShowInfo(oParent, sTitle, sMessage, Nothing, Nothing, lstStrings.ToArray)


        If nRes = 1000 Then Return False ' "1000", zugriff erlauben

        Return True ' Cancel, true, denn check fehlgeschlagen = Sperre aktiv, CheckFailed = True
      End If

    End Function

  End Class

  ''' <summary>
  ''' Result for a check with no lock. The display methods return True and the override check
  ''' returns False for it without showing anything, so Message and Tag are never touched.
  ''' </summary>
  Public Class clTagActionCheckAccessResultNone
    Inherits clTagAction.clTagActionCheckAccessResult
    Public Sub New()
      MyBase.CheckFailed = False
    End Sub
  End Class

  ''' <summary>
  ''' Flag values of the actions; a tag's action set is an Or of these, and each value here is 2
  ''' raised to the position of an enTagActionBitNo member.
  ''' </summary>
  <System.Flags()> Public Enum enTagAction
    <Description("Zahlungen: Ausschüttung gesperrt (K1/BN,VT)")> enPaymentOutDividend = 1 ' Siehe Import-Modul
    <Description("Zahlungen: Rückzahlung gesperrt (K8/BN,VT)")> enPaymentOutReturn = 2
    <Description("Zahlungen: Verkehr gesperrt (K9/LD,AD,BE)")> enPaymentAll = 4 ' z. B. Sperre
    <Description("Daten: Schreibschutz Produkt (F1/PR)")> enDataROProduct = 8
    <Description("Daten: Schreibschutz Kontoverbindung (K5/BN,VT)")> enDataROBankAccount = 16
    <Description("Daten: Schreibschutz Kunde (P1/KU)")> enDataROCustomer = 32
    <Description("Daten: Sperre Neuvertrag (P3/KU,LD)")> enDataNoNewContract = 64

    <Description("Übertragung: kein Verkauf (K2/VT)")> enTransferNoBuy = 128
    <Description("Übertragung: keine Schenkung (K3/VT)")> enTransferNoDonation = 256
    <Description("Übertragung: keine Übertragung (K4/VT,PR)")> enNoTransfer = 32768

    <Description("Zugriff: Hinweis anzeigen (S2/KU,VT,PR,BN,AD,BE)")> enAccessShowInfo = 512
    <Description("Zugriff: gesperrt (S3/KU,VT,PR,BN,AD,BE)")> enAccessLogged = 1024

    <Description("Daten: Schreibschutz Vermittler (P6/BE)")> enDataROAgent = 4096
    <Description("Provision: Berechnung gesperrt (K10/BE)")> enProvCalc = 8192
    <Description("Zahl-Tableau: Fälligstellung gesperrt (K11/VT)")> enBookPaymentplanValue = 16384
  End Enum

  ''' <summary>
  ''' Bit positions of the same actions; these descriptions, not those of enTagAction, are the ones
  ''' PossibleActionObjects parses for object shortcuts.
  ''' </summary>
  Public Enum enTagActionBitNo
    <Description("Zahlungen: Ausschüttung gesperrt (K1/BN,VT)")> enPaymentOutDividend = 0 ' Siehe Import-Modul
    <Description("Zahlungen: Rückzahlung gesperrt (K8/BN,VT)")> enPaymentOutReturn = 1
    <Description("Zahlungen: Verkehr gesperrt (K9/LD,BE)")> enPaymentAll = 2 ' z. B. Sperre
    <Description("Daten: Schreibschutz Produkt (F1/PR)")> enDataROProduct = 3
    <Description("Daten: Schreibschutz Kontoverbindung (K5/BN,VT)")> enDataROBankAccount = 4
    <Description("Daten: Schreibschutz Kunde (P1/KU)")> enDataROCustomer = 5
    <Description("Daten: Sperre Neuvertrag (P3/KU,LD)")> enDataNoNewContract = 6

    <Description("Übertragung: kein Verkauf (K2/VT)")> enTransferNoBuy = 7
    <Description("Übertragung: keine Schenkung (K3/VT)")> enTransferNoDonation = 8
    <Description("Zugriff: Hinweis anzeigen (S2/KU,VT,PR,BN,AD,BE)")> enAccessShowInfo = 9
    <Description("Zugriff: gesperrt (S3/KU,VT,PR,BN,AD,BE)")> enAccessBlocked = 10

    <Description("Daten: Schreibschutz Person (P5/AD)")> enDataROPerson = 11
    <Description("Daten: Schreibschutz Vermittler (P6/BE)")> enDataROAgent = 12
    <Description("Provision: Berechnung gesperrt (K10/BE)")> enProvCalc = 13
    <Description("Zahl-Tableau: Fälligstellung gesperrt (K11/VT)")> enBookPaymentplanValue = 14
    <Description("Übertragung: keine Übertragung (K4/VT,PR)")> enNoTransfer = 15
  End Enum


End Class

End Namespace

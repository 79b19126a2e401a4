''' <summary>
''' A clUserInteraction defines and identfies a user interactation
''' </summary>
Public Class clUserInteraction

  Public Class clInteractionStep
    Public Property Title As String
    Public Property Description As String
    Public Property SubTitle As String
    Public Property Icon As String
  End Class

  Public Class clStyle
    Public Property Icon As String
    Public Property Timeout As Integer?
  End Class

  Public Class clPart
    Public Const OptionCancel = "cancel"

    ''' <summary>
    ''' Members number from 0 in declaration order as listed below; adding one anywhere but the end
    ''' shifts every later number.
    ''' </summary>
    Public Enum enInteractionPartType
      TextOnly
      Inputfield
      Password
      SelectOption
      SelectOptionWithOutCancel
      YesNoQuestion
      ListOption
      Qr
      TextCompare
      TextCompareMerge
      MultiValuesOption
      PreFilterListOption
      MultiValuesListOption
    End Enum
    ' 0=Nur Text
    ' 1=Eingabefeld
    ' 2=Password
    ' 3=Select OK Cancel
    ' 4=Select OK
    ' 5=Yes/No Question
    ' 6=Select From 
    ' 7=QR 
    ' 8=TextCompare
    ' 9=TextCompareMerge
    ' 10=MultiValuesOption
    ' 11=PreFilterListOption
    ' 12=MultiValuesListOption

    Public Property PartType As enInteractionPartType
    <ComponentModel.DataAnnotations.Required>
    Public Property Id As String ' bezug Ergebnis
    Public Property Title As String
    Public Property FieldType As mdFieldmap.enFieldType = mdFieldmap.enFieldType.enString
    Public Property Details As String ' List of enum enListFlags
    Public Property Message As String
    Public Property Options As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Defaults to True, so option parts offer Cancel unless it is switched off.
    ''' </summary>
    Public Property AllowCancel As Boolean = True 'Bei Optionen ermöglicht es Cancel (bitte Titel anpassen)

    Public Property List As String
    Public Property ListValueFields As String

    ''' <summary>
    ''' Points at another part in the same interaction whose result is used with FilterFieldID.
    ''' </summary>
    Public Property FilterPart As clUserInteraction.clPart
    Public Property FilterFieldID As String
    Public Property Result As String
    Public Property BooleanResult As TriState

    Public Sub New(strID As String)
      Me.Id = strID
    End Sub
    Public Sub New()

    End Sub
  End Class

  Public Property Steps As List(Of clInteractionStep)
  Public Property CurrentStep As Integer
  ''' <summary>
  ''' Each instance gets a fresh GUID unless Id is set.
  ''' </summary>
  Public Property Id As String = mdTypes.GetGUID


  Public Property Parts As IEnumerable(Of clPart)
  Public Property Style As clStyle
  Public Property Hideable As Boolean
  ' Returnwert
  Public Property DialogResult As DialogResult = 0

End Class

' Walks the user through a fixed sequence of dialogs and logs the outcome of each one. WorkAsync
' builds one or more clUserInteraction.clPart objects per step and wraps them in a
' clUserInteraction with a style icon. It then awaits Progress.ShowUserActionAsync and reads the
' answer back from each part's Result. Every step logs its close and calls Progress.Increment(1,
' ...), for twelve increments in total. Later steps reuse earlier answers: the name typed into the
' input dialog becomes an option and part of the option titles. Log sends each message to the
' optional TextBox and to the tracer.
Imports System.Threading.Tasks
Imports eAgentur.clOpos

<TableID("98")>
Public Class clTestInteraction
  Inherits clInteractionTask

  ''' <summary>
  ''' Backing field for TextBox; it can stay Nothing for the whole run, which Log allows for.
  ''' </summary>
  Private _TextBox As TextBox

  Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier)
    MyBase.New(oProgress, ri)

  End Sub

  ''' <summary>
  ''' The attribute marks this property as an input value of the task. When it is left unset, output
  ''' still reaches the tracer.
  ''' </summary>
  <clInteractionTask.InputValue("Specify Textbox for interactive outputs", False)>
  Public Property TextBox As TextBox
    Get
      Return _TextBox
    End Get
    Set(value As TextBox)
      _TextBox = value
    End Set
  End Property

  Private Sub Log(ByVal strMsg As String)
    ' Appending with vbNewLine makes the box collect a running transcript instead of showing only
    ' the latest message.
    If TextBox IsNot Nothing Then TextBox.Text &= strMsg & vbNewLine
    mdTracer.TraceWarn(strMsg)
  End Sub

  Protected Overrides Function ProgressMax() As Integer
    ' The progress range is the number of members in enInteractionPartType plus one. For example,
    ' an enum with 12 members would give a maximum of 13. This is not derived from the twelve
    ' Increment calls below.
    Return [Enum].GetValues(GetType(clUserInteraction.clPart.enInteractionPartType)).Length + 1 ' increment by one
  End Function

  ''' <summary>
  ''' No branch depends on any dialog result, so every dialog is shown in order even if an earlier
  ''' one is cancelled, and the function only ever returns True.
  ''' </summary>
  Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
    Log("msgbox opened")
    Dim msg = New clUserInteraction.clPart("msg")
    msg.Title = _T("Ein Infodialog")
    msg.Message = _TF("Bist du wirklich {0}?", User.UserID)
    msg.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly

    ' The continuation waits until the user closes the dialog. The awaited value is only logged,
    ' while text answers are read later from the part's Result.
    Dim msgDialogresulkt = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {msg}, .Style = New clUserInteraction.clStyle With {.Icon = "error"}})
    Log($"msgbox closed {msgDialogresulkt}")
    Progress.Increment(1, _T("sure?"))


    Log("inputbox opened")
    msg = New clUserInteraction.clPart("input")
    msg.Title = _TF("{0} jetzt ist es {1}", User.UserID, Now.ToString)
    msg.Message = _TF("What's your name?")
    msg.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield
    ' The alias keeps a reference to the input part after msg is reassigned below. This lets its
    ' Result be used for the option list and titles.
    Dim inputField = msg

    Dim inputDialogresulkt = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {inputField}, .Style = New clUserInteraction.clStyle With {.Icon = "warn"}})
    Log($"inputbox closed  {inputDialogresulkt}  {inputField.Result}")
    Progress.Increment(1, _T("sure?"))

    Log("password inputbox opened")
    msg = New clUserInteraction.clPart("inputpwd")
    msg.Title = _TF("{0} jetzt ist es {1}", User.UserID, Now.ToString)
    msg.Message = _TF("Enter a demo password?")
    msg.PartType = clUserInteraction.clPart.enInteractionPartType.Password
    Dim inputPWD = msg

    ' The password part's Result is written in plain text to the TextBox and the tracer, just like
    ' the other answers.
    Dim inputPWDDialogresulkt = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {inputPWD}, .Style = New clUserInteraction.clStyle With {.Icon = "warn"}})
    Log($"password inputbox closed  {inputPWDDialogresulkt}  {inputPWD.Result}")
    Progress.Increment(1, _T("sure?"))

    Log("showinfo opened")
    Dim data As New List(Of KeyValuePair(Of String, String)) From {
      New KeyValuePair(Of String, String)("Ernie", _T("Ernie")),
      New KeyValuePair(Of String, String)("Bert", _T("Bert")),
      New KeyValuePair(Of String, String)("Kermit", _T("Kermit")),
      New KeyValuePair(Of String, String)("Cookiemonster", _T("Cookiemonster"))
    }
    ' The current user is added as an option, with Coalesce(User.FullName, User.UserID) as the
    ' label and the UserID as the key.
    data.Add(New KeyValuePair(Of String, String)(User.UserID, Coalesce(User.FullName, User.UserID)))
    ' IsNullOrEmpty skips both Nothing and an empty answer, so a blank or cancelled input adds
    ' nothing. Entering "Anna" adds ("Anna", "Anna") and gives six options: four fixed, the user,
    ' and Anna.
    If Not String.IsNullOrEmpty(inputField.Result) Then data.Add(New KeyValuePair(Of String, String)(inputField.Result, inputField.Result))

    msg = New clUserInteraction.clPart("option")
    msg.Title = _TF("{0} richtig?", inputField.Result)
    msg.Message = _TF("What's your name?")
    msg.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
    ' Keys are the values returned in Result, and the translated values are the labels shown.
    msg.Options = data
    Dim option_ = msg

    Dim infoDialogresulkt = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {option_}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"showinfo closed  {infoDialogresulkt}  {option_.Result}")
    Progress.Increment(1, _T("sure?"))

    msg = New clUserInteraction.clPart("option")
    msg.Title = _TF("{0} richtig?", inputField.Result)
    msg.Message = _TF("What's your name without cancel option?")
    msg.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOptionWithOutCancel
    ' Both option steps share the same data list instance, so any change to it would show up in
    ' both dialogs.
    msg.Options = data
    Dim option_2 = msg

    Dim info2DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {option_2}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"showinfo closed  {info2DialogResult}  {option_2.Result}")
    Progress.Increment(1, _T("sure?"))

    Dim yesnoPart = New clUserInteraction.clPart("yesno")
    yesnoPart.Title = _T("Test Ja Nein")
    yesnoPart.Message = _T("Ja oder Nein?")
    yesnoPart.PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion
    Dim yesno = yesnoPart
    Dim yesnoDialogresult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {yesno}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"yesno closed  {yesnoDialogresult}  {yesno.Result}")
    Progress.Increment(1, _T("sure?"))

    ' clOpos.enCurrencySelector
    Dim listPart = New clUserInteraction.clPart("list")
    listPart.Title = _T("Bitte geben Sie die Zahlungswährung an")
    listPart.Message = _T("Zahlungswährung")
    listPart.PartType = clUserInteraction.clPart.enInteractionPartType.ListOption
    ' The List string has the form "source,name". Here the source is an enum type, while later
    ' parts use "list,..." and "lookup,...".
    listPart.List = "Enum,clOpos.enCurrencySelector"
    Dim list = listPart
    Dim listDialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {list}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"list closed  {listDialogResult}  {list.Result}")
    Progress.Increment(1, _T("sure?"))

    Dim qrPart = New clUserInteraction.clPart("qr")
    qrPart.Title = _T("Test QR")
    qrPart.Message = _T("QR Code Demo")
    qrPart.PartType = clUserInteraction.clPart.enInteractionPartType.Qr
    qrPart.Details = "Dummy QR Code Text"
    Dim Qr = qrPart
    Dim qrResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {Qr}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"qr closed  {qrResult}  {Qr.Result}")
    Progress.Increment(1, _T("sure?"))

    ' TextCompare takes its settings as key/value pairs in Options instead of Title or Message.
    ' The texts being compared are the values under "modified" and "original".
    Dim dataForCompare As New List(Of KeyValuePair(Of String, String)) From {
      New KeyValuePair(Of String, String)("modified", "original"),
      New KeyValuePair(Of String, String)("modifiedLabel", "modified"),
      New KeyValuePair(Of String, String)("original", "original"),
      New KeyValuePair(Of String, String)("originalLabel", "original"),
      New KeyValuePair(Of String, String)("extension", "txt"),
      New KeyValuePair(Of String, String)("forceDiffer", "true")
    }
    Dim comparePart = New clUserInteraction.clPart("compare")
    comparePart.PartType = clUserInteraction.clPart.enInteractionPartType.TextCompare
    comparePart.Options = dataForCompare
    Dim compare = comparePart
    Dim compareResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {compare}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"comapre closed  {compareResult}  {compare.Result}")
    Progress.Increment(1, _T("sure?"))
    ' This set matches the previous one except that forceDiffer is "false", which is the only
    ' input difference between the compare and merge dialogs.
    Dim dataForCompareMerge As New List(Of KeyValuePair(Of String, String)) From {
     New KeyValuePair(Of String, String)("modified", "original"),
     New KeyValuePair(Of String, String)("modifiedLabel", "modified"),
     New KeyValuePair(Of String, String)("original", "original"),
     New KeyValuePair(Of String, String)("originalLabel", "original"),
     New KeyValuePair(Of String, String)("extension", "txt"),
     New KeyValuePair(Of String, String)("forceDiffer", "false")
   }
    Dim comparemergePart = New clUserInteraction.clPart("compare")
    comparemergePart.PartType = clUserInteraction.clPart.enInteractionPartType.TextCompareMerge
    comparemergePart.Options = dataForCompareMerge
    Dim comparemerge = comparemergePart
    Dim comparemergeResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {comparemerge}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"comparemerge closed  {comparemergeResult}  {comparemerge.Result}")
    Progress.Increment(1, _T("sure?"))

    Dim OptionsData As New List(Of KeyValuePair(Of String, String)) From {
      New KeyValuePair(Of String, String)("Ernie", _T("Ernie")),
      New KeyValuePair(Of String, String)("Bert", _T("Bert")),
      New KeyValuePair(Of String, String)("Kermit", _T("Kermit")),
      New KeyValuePair(Of String, String)("Cookiemonster", _T("Cookiemonster"))
    }
    Dim optionsPart = New clUserInteraction.clPart("selectreport")
    optionsPart.Title = _T("Meldung auswählen")
    optionsPart.PartType = clUserInteraction.clPart.enInteractionPartType.MultiValuesOption
    optionsPart.Options = OptionsData
    ' FieldType is set only on this multi-value part; no other part in the sequence sets it.
    optionsPart.FieldType = enFieldType.enString
    Dim multivalues = optionsPart
    Dim optionsDialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {multivalues}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    Log($"multivalues closed  {optionsDialogResult}  {multivalues.Result}")
    Progress.Increment(1, _T("sure?"))

    Log("multiple searchboxes opened")
    ' All three search parts go into one interaction so they appear together and can filter each
    ' other through FilterPart.
    Dim parts As New List(Of clUserInteraction.clPart)
    Dim CitySearchTitle = "Ort auswählen"
    Dim country = New clUserInteraction.clPart("Country") With {.Title = CitySearchTitle, .Message = _T("Land auswählen"), .PartType = clUserInteraction.clPart.enInteractionPartType.ListOption, .List = "list,08000,08801"}
    parts.Add(country)
    ' The state list is filtered by the selection in the country part, with FilterFieldID naming
    ' the field used for matching. The country part is added first so the part it depends on comes
    ' before it.
    Dim federalState = New clUserInteraction.clPart("federalState") With {.Title = CitySearchTitle, .Message = _T("Bundesland auswählen"), .PartType = clUserInteraction.clPart.enInteractionPartType.PreFilterListOption, .List = "lookup,Bundesland", .FilterPart = country, .FilterFieldID = "73806"}
    parts.Add(federalState)
    Dim cityPart = New clUserInteraction.clPart("city")
    cityPart.Title = CitySearchTitle
    cityPart.Message = _T("Ort auswählen")
    cityPart.PartType = clUserInteraction.clPart.enInteractionPartType.PreFilterListOption
    cityPart.List = "list,07000,07800,07801,07803,07805"
    ' This completes the chain country → federal state → city, where each part's choices depend on
    ' the part before it.
    cityPart.FilterPart = federalState
    cityPart.FilterFieldID = "07801"
    Dim city = cityPart
    parts.Add(city)
    Dim multipeSearchDialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = parts, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
    ' Only the city's Result is logged; the country and state answers stay on their parts.
    Log($"multiple search boxes closed  {multipeSearchDialogResult}  {city.Result}")
    Progress.Increment(1, _T("sure?"))
    ' The result is fixed at True whatever the user answered in any dialog.
    Return True
  End Function

End Class

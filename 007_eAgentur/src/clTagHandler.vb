Imports System.Collections.Generic
Imports eAgentur.Classes

''' <summary>
''' clTagHandler
''' Diese Klasse vereinfacht die Arbeit mit Tags von einem Objekt. Tags werden in der Tag Eigenschaft vom Steuerelement gespeichert, wobei die Informationen eine Liste von Eigenschaft, durch Kommata
''' getrennten Werten und durch Trennzeichen getrennten Einträgen sind. Das Zeichen kann nicht benutzt werden, um getrennte Name - Wert Paare zu trennen, da in vielen Internationalen Systemen Kommata als
''' Dezimaltrennzeichen benutzt werden. Die Steuerelemente benutzen das Zeichen als Trennzeichen.
''' clTagHandler ersetzt die mfdCWCheckTagComplete und mfdCWCheckTagEntry Funktionen, die bis zu einer aktuellen Version des Efbi vorhanden waren.
''' Benutzung:
''' 
'''     Dim objTagHandler As clTagHandler
''' 
'''     Set objTagHandler = New clTagHandler
''' 
'''     objTagHandler.Tag = txtName.Tag
''' 
'''     objTagHandler.Item("Caption") = "Ort:"
''' 
'''     objTagHandler.Item("DBFieldname") = "Ort"
''' 
'''     txtName.Tag = objTagHandler.Tag
''' 
'''     Alternativ:
''' 
'''     Dim objTagHandler As clTagHandler
''' 
'''     Set objTagHandler = New clTagHandler
''' 
'''     objTagHandler.Tag = txtName.Tag
''' 
'''     txtName.Tag = objTagHandler.Tag
''' 
''' </summary>
''' <remarks>
''' This class simplifies working with the tag of an object. Tags are stored in the tag properties of the various controls
''' in a message which consists of a list of properties separated by colons with a list of values separated by commas.
''' PLEASE NOTE: Tags can be very confusing and have a nasty habit of getting mixed-up or messed-up. In extreme cases there
''' can be problems keeping track of Tags where one has a child of also has a parent with a Tag. This is because a tag can
''' be set explicitly in code,at design time or by binding code. The tag need not be stored in the tag property of a control, 
''' it can be stored in the register as is done in child forms when the SetProjectName code is called. It is also not necessary 
''' to store the value of the tag in a child, it can be done by the framework in the form of MDIDescendantParent and MDIDecendantChild.
''' In the case of the barcode control there is a sub property called datatype which determines how information from the scanner 
''' is interpreted.
''' </remarks>
<DebuggerDisplay("clTagHandler {BuildUp()}")>
Public Class clTagHandler
#Region "Class Definitions"

#Region "Declarations"

    'Modularisierte Variablen (Property LET / GET)
    Private mcolTags As New Dictionary(Of String, String)

#End Region

#Region "Class_Initialize / Terminate"
    ''' <summary>
    ''' Standard Konstruktur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Call Clear()
    End Sub

    ''' <summary>
    ''' Konstruktur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(strTag As String)
        Me.Tag = strTag
    End Sub

#End Region

#Region "Class Properties"

    Public Property Tag As String
        Get
            Return BuildUp()
        End Get
        Set(value As String)
            Call SplitUp(value)
        End Set
    End Property

    Default Property Item(strName As String) As String
        Get
            Try
                Dim retVal As String = Nothing
                ' Keys are stored in lower case, so lookups ignore case. A missing name
                ' returns Nothing, not "". A Nothing name throws in ToLower and also returns
                ' Nothing.
                mcolTags.TryGetValue(strName.ToLower(), retVal)
                Return retVal
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            ' This replaces any existing value. Without the removal, Add would throw on a
            ' duplicate key. There is no Try here, so a Nothing name throws.
            If Exists(strName) Then
                Call Delete(strName)
            End If
            Call mcolTags.Add(strName.ToLower(), value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the values of a <see cref="Item(String)"/>.
    ''' </summary>
    ''' <param name="strItemName">The name of the property, such as Size, Caption, Visible, etc.</param>
    ''' <returns>An array containing all values, for every non existing empty, that means Nothing is returned.</returns>
    Public ReadOnly Property ItemValues(strItemName As String) As String()
        Get
            ' The value is split at every comma, so a single value cannot contain a comma.
            ' Example: "10,20" gives {"10", "20"}.
            Return Split(Me.Item(strItemName), ",", -1, CompareMethod.Text)
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Sammlung zurück.
    ''' </summary>
    ''' <returns>Sammlung als collection</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Collection() As Dictionary(Of String, String)
        Get
            ' This returns the live dictionary, so changes made through it change this
            ' handler. Keys added this way must be lower case, or Item and Exists will not
            ' find them.
            Collection = mcolTags
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mcolTags.Count = 0
        End Get
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Die Funktion gibt an, ob eine bestimmte Eigenschaft in der Liste vorhanden ist.
    ''' 
    ''' Benutzung:
    ''' 
    ''' Dim objTagHandler As New clTagHandler
    ''' objTagHandler.Tag = Me.cmdBuchungsart.Tag
    ''' 
    ''' If objTagHandler.Exists("DBFieldname") Then
    '''     'Do something
    ''' End If
    ''' 		
    ''' </summary>
    ''' <param name="arrNames">Namen der Eigenschaften</param>
    ''' <returns>Boolean: Wahr, falls eine der Eigenschaften existiert, falsch, falls nicht.</returns>
    ''' <remarks></remarks>
    Public Function Exists(ParamArray arrNames As String()) As Boolean
        ' Returns True as soon as any one name is present. With no names it returns False.
        For Each strName In arrNames
            If mcolTags.ContainsKey(strName.ToLower()) Then Return True
        Next
        Return False
    End Function

    Public Sub Delete(strName As String)
        ' Removing a name that is not present does nothing.
        Call mcolTags.Remove(strName.ToLower())
    End Sub

    Public Sub Clear()
        Call mcolTags.Clear()
    End Sub

    Private Sub SplitUp(strTag As String)
        ' BuildUp wraps entries that contain "|" in double quotes. The same quote character
        ' must be passed here so those entries stay whole.
        Dim strProperties() As String = clStrUtil.SplitWithDelimAndQuote(strTag, "|", """", Nothing)

        ' Clearing happens after the split, so setting Tag replaces every earlier entry.
        Call Clear()

        If strProperties IsNot Nothing Then
            For Each Prop In strProperties
                ' Parsing stops at the first empty entry. Everything after it is ignored, e.g.
                ' "b,2" in "a,1||b,2".
                If Prop = "" Then Exit For
                Dim strBuf As String
                Dim strName As String
                Dim strValue As String

                strBuf = Prop

                Dim lngBuf As Integer
                ' Only the first comma separates name from value, so "Size,10,20" gives name
                ' "size" and value "10,20". An entry with no comma gets value "".
                lngBuf = InStr(1, strBuf, ",", CompareMethod.Text)

                If lngBuf > 0 Then
                    strName = Left(strBuf, lngBuf - 1)
                    strValue = Mid(strBuf, lngBuf + 1, Integer.MaxValue)
                Else
                    strName = strBuf
                    strValue = ""
                End If

                Select Case strName.ToLower()
                    ' These shorthands are expanded and not stored themselves. "getset,X"
                    ' stores get=X and set=X, and "gsd,X" also stores desc=X. BuildUp writes
                    ' the expanded keys back.
                    Case "getset"
                        Me("get") = strValue
                        Me("set") = strValue
                    Case "getsetdesc", "gsd"
                        Me("get") = strValue
                        Me("set") = strValue
                        Me("desc") = strValue
                    Case Else
                        ' If a name appears twice, the later value overwrites the earlier one.
                        Me.Item(strName.ToLower()) = strValue
                End Select
            Next
        End If
    End Sub

    Private Function BuildUp() As String
        Dim strReturn As String
        Dim key As String
        strReturn = ""

        For Each oItem In mcolTags
            key = oItem.Key
            If strReturn <> "" Then strReturn = strReturn & "|"
            ' Values containing "|" are quoted as a whole entry, e.g. "list,a|b", so SplitUp
            ' does not split them.
            If IsNotEmpty(oItem.Value) AndAlso oItem.Value.Contains("|") Then
                strReturn += """" & key & "," & oItem.Value & """"
            Else
                strReturn = strReturn & key & "," & oItem.Value
            End If
        Next

        Return strReturn
    End Function

    ''' <summary>
    ''' Liefert True, wenn die Liste gefüllt wird.
    ''' </summary>
    ''' <returns></returns>
    Public Function FillList() As Boolean
        ' Only the presence of a name is checked; its value, even "", is not.
        Return Exists("list", "lookup", "fieldmap")
    End Function

#End Region

#End Region
End Class

Imports eAgentur
Namespace Global.garveLin
Public Class clXMLPropBag
    '---------------------------------------------------------------------------------------
    '-- CLASS CONSTANTS
    '---------------------------------------------------------------------------------------
    Private Const vbclMap As Short = &H1001S
    Private Const vbCollection As Short = &H1000S
    Private Const strRootName As String = "XML"
    '---------------------------------------------------------------------------------------
    '-- CLASS DATA
    '---------------------------------------------------------------------------------------
    Private moXMLNode As System.Xml.XmlNode
    Public Property XML() As String
        Get
            Dim strRet As String
            strRet = moXMLNode.OuterXml
            Return strRet
        End Get
        Set(ByVal value As String)
            Try
                moXMLNode.OwnerDocument.LoadXml(value)
                ' The getter emits only the root element, so reloading its own output puts that
                ' root at ChildNodes(0).
                moXMLNode = moXMLNode.OwnerDocument.ChildNodes(0)
            Catch ex As Exception
                ' Text that does not parse resets the bag to the fresh default state instead of
                ' raising, and the previous content is lost.
                Me.Initialize()
            End Try
        End Set
    End Property
    Private Sub Initialize()
        Dim oDOC As System.Xml.XmlDocument
        oDOC = New System.Xml.XmlDocument
        moXMLNode = oDOC.ChildNodes(0)
        ' A new XmlDocument has no child nodes, so this branch is always taken. The bag therefore
        ' starts as root "XML" holding section "default" with property "default" = 0.
        If Me.IsBad2(moXMLNode) Then
            moXMLNode = Var2Node("default", "default", 0)
        End If
    End Sub
    Public Sub New()
        Me.Initialize()
    End Sub
    Public Sub New(ByVal strXML As String)
        Me.Initialize()
        If IsNotEmpty(strXML) Then
            Me.XML = strXML
        End If
    End Sub
    Public Sub deleteXMLValue(ByVal prefix As String, ByVal Name As String)
        ''Zweck: Löschen eines Node aus der Struction Map
        Var2Node(prefix, Name, Nothing, moXMLNode, False)
    End Sub
    Public Function GetXMLValue(ByVal strPrefix As String, ByVal strName As String, Optional oDefault As Object = Nothing) As Object
        ''Zweck: Lesen der moXMLNode Eigenschaft des Objektes des Typs XML_PropertyBag
        ''Parameterliste:
        ''    strPrefix                    [input]  Name des Prefixes, das vom XML Teil (XML) gelesen werden soll
        ''    strName                      [input]  logische Name der Property, die vom XML Teil (XML) gelesen werden soll
        ''    [oDefault]                   [input]  geben Sie einen Wert an, falls die Property nicht im XML Teil (XML) existiert
        ''Property-Hinweis: XML-Teil string mittels name und propertyName==""
        ''                  Property-Daten mittels Name = Prefix, propertyname=Name
        ''  beachte gross/kleinschreibung der Property-Namen wichtig !
        Dim oErg As Object = Nothing
        TreeNode2Var(moXMLNode, strPrefix, strName, oErg)
        ' A missing property, an unknown type code or a failed collection or map read all leave
        ' oErg as Nothing, so oDefault is returned. A stored empty string is returned as "" rather
        ' than the default.
        If oErg Is Nothing Then
            GetXMLValue = oDefault
        Else
            GetXMLValue = oErg
        End If
    End Function
    Private Function IsBad2(ByVal x) As Boolean
        ''Zweck: Testen, ob die Variable x leer ist --> True
        '' 
        ''Parameterliste: 
        ''    x                            [input]  eine beliebige Variable, einschließlich Objekt und Arrys
        IsBad2 = True
        If x Is Nothing Then Exit Function
        ' Value types, arrays and strings count as bad as well, so only non-string reference
        ' objects such as XML nodes pass.
        If Not IsReference(x) Then Exit Function
        If IsArray(x) Then Exit Function
        If TypeOf x Is String Then Exit Function
        IsBad2 = False
    End Function
    Private Function IXMLDOMElement(ByVal TreeNode As System.Xml.XmlNode) As System.Xml.XmlElement
        ''Zweck: Casting vom Typ System.Xml.XmlNode zum Typ System.Xml.XmlElement
        ''Parameterliste:
        ''    TreeNode                     [input]   Objekt des Typ System.Xml.XmlNode
        ''Rückgabe:
        ''    Objekt des Typs System.Xml.XmlElement
        IXMLDOMElement = TreeNode
    End Function

    Private Sub TreeNode2Var(ByVal oStartNode As System.Xml.XmlNode, ByVal strSectionName As String, ByVal strPropertyName As String, ByRef oErg As Object)
        ''Zweck: Lesen der moXMLNode Eigenschaft des Objektes des Typs XML_PropertyBag
        ''Parameterliste:
        ''    oStartNode                   [input]  Start-node des Baumes, von dem eine Property gelesen wird
        ''    strSectionName               [input]  Name des XMLTeiles
        ''    strPropertyName              [input]  logische Name der Property, die vom XML Teil (XML) gelesen werden soll
        ''    oErg                         [input]  Wert der Property, der vom XML Teil (XML) gelesen werden sollte
        ''Property-Hinweis: XML-Teil string mittels name und propertyName==""
        ''                  Property-Daten mittels Name = Prefix, propertyname=Name
        ''  beachte gross/kleinschreibung der Property-Namen wichtig !
        Dim intType As Integer, intDim As Integer
        Dim intUpdim As Integer, i As Integer, j As Integer
        Dim intLDim1 As Integer, intUDim1 As Integer
        Dim intLDim2 As Integer, intUDim2 As Integer
        Dim blnTF As Boolean, dtDate As Date, intRet As Integer
        Dim sDiff1 As Integer, sDiff2 As Integer
        Dim dValue As Double, sValue As String
        Dim sArrElementName As String
        Dim oArr1Var
        Dim oArr2Var
        Dim oTreeNode As System.Xml.XmlNode
        Dim oColVars As Collection
        Dim oColVarsVar As Object, oColVarsKey As Object

        Dim oArr2Res(,) As Object
        Dim oArr1Res() As Object

        '---- XML-Keys-Hashtellen adaptieren start ----
        If intLDim1 < 0 Then
            sDiff1 = intUDim1 + System.Math.Abs(intLDim1)
        Else
            sDiff1 = intUDim1 - intLDim1
        End If
        If intLDim2 < 0 Then
            sDiff2 = intUDim2 + System.Math.Abs(intLDim2)
        Else
            sDiff2 = intUDim2 - intLDim2
        End If
        '---- XML-Keys-Hashtellen adaptieren end ------

        If strSectionName = "" Then
            oTreeNode = oStartNode
        Else
            oTreeNode = oStartNode.SelectSingleNode(strSectionName)
        End If
        Try
            If Not oTreeNode Is Nothing Then
                ' Only this lookup is guarded. A property name that is not a valid XPath
                ' expression reads as missing, while an invalid section name at the lookup above
                ' is not caught.
                oTreeNode = oTreeNode.SelectSingleNode(strPropertyName)
            End If
        Catch
            oTreeNode = Nothing
        End Try
        oColVars = New Collection
        If Not IsBad2(oTreeNode) Then
            intType = MakeInt(IXMLDOMElement(oTreeNode).GetAttribute("type"))
            ' Short, Single and Byte are all stored with the Integer type code (see Var2Node), so
            ' all four read back as Integer.
            If intType = VariantType.Integer OrElse intType = VariantType.Short OrElse intType = VariantType.Single OrElse intType = VariantType.Byte Then
                intRet = MakeInt(oTreeNode.InnerText)
                oErg = intRet
            ElseIf intType = VariantType.Double Then
                sValue = oTreeNode.InnerText
                dValue = Val(sValue)
                oErg = dValue
            ElseIf intType = VariantType.String Then
                sValue = oTreeNode.InnerText
                oErg = sValue
            ElseIf intType = VariantType.Date Then
                sValue = oTreeNode.InnerText
                ' Fixed character positions match the "#yyyy/MM/dd#" text written by Var2Node:
                ' year at 2-5, month at 7-8, day at 10-11. This works whatever date separator the
                ' culture puts in place of "/". The time of day is not stored, so dates read back
                ' at midnight.
                dtDate = DateSerial(CInt(Mid(sValue, 2, 4)), CInt(Mid(sValue, 7, 2)), CInt(Mid(sValue, 10, 2)))
                oErg = dtDate
            ElseIf intType = VariantType.Boolean Then
                sValue = oTreeNode.InnerText
                ' Only the exact text "TRUE" gives True. Any other text, including "true", reads
                ' as False.
                If sValue = "TRUE" Then
                    blnTF = True
                Else
                    blnTF = False
                End If
                oErg = blnTF
            ElseIf intType = vbCollection Then
                intUpdim = CInt(IXMLDOMElement(oTreeNode).GetAttribute("count"))
                Try
                    For i = 1 To intUpdim
                        sArrElementName = "CL" + Trim(Str(i))
                        TreeNode2Var(oTreeNode, "", sArrElementName, oColVarsVar)
                        TreeNode2Var(oTreeNode, "", sArrElementName & "_key", oColVarsKey)
                        ' Rebuilds a Collection from elements CL1..CLn and their keys
                        ' CL1_key..CLn_key. A failing Add leaves oErg unset, so the caller gets
                        ' its default.
                        oColVars.Add(oColVarsVar, oColVarsKey)
                    Next i
                    oErg = oColVars
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            ElseIf intType = vbclMap Then
                Try
                    Dim oMapConverter As New clXMLPropBag
                    ' Loads the nested bag written by Var2Node for a map. If that inner text does
                    ' not parse, the setter resets the inner bag and an empty dictionary is
                    ' returned.
                    oMapConverter.XML = oTreeNode.InnerXml

                    Dim oArr2 = oMapConverter.GetXMLValue("clMap", "D", Nothing)
                    Dim mapEntries As New Dictionary(Of String, String)
                    If oArr2 IsNot Nothing AndAlso IsArray(oArr2) Then
                        Dim oArr2Res2() As Object = oArr2
                        ' Index 0 is never written by Var2Node, so reading starts at 1.
                        For i = 1 To UBound(oArr2Res2)
                            Dim oArr1Res2() As Object = oArr2Res2(i)
                            mapEntries.AddOrSet(CStr(oArr1Res2(0)), CStr(oArr1Res2(1)))
                        Next
                    End If
                    oErg = mapEntries
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            ElseIf intType >= vbArray Then
                intDim = CInt(IXMLDOMElement(oTreeNode).GetAttribute("Dimension"))
                intLDim1 = CInt(IXMLDOMElement(oTreeNode).GetAttribute("LIndex1"))
                intUDim1 = CInt(IXMLDOMElement(oTreeNode).GetAttribute("UIndex1"))
                If intDim = 2 Then
                    intLDim2 = CInt(IXMLDOMElement(oTreeNode).GetAttribute("LIndex2"))
                    intUDim2 = CInt(IXMLDOMElement(oTreeNode).GetAttribute("UIndex2"))
                    ' Arrays are allocated from index 0 up to the stored upper bound. Slots below
                    ' the stored lower bound stay Nothing, and elements always come back typed as
                    ' Object.
                    ReDim oArr2Res(intUDim1, intUDim2)
                Else
                    ReDim oArr1Res(intUDim1)
                End If
                For i = intLDim1 To intUDim1
                    If intDim = 2 Then
                        For j = intLDim2 To intUDim2
                            ' Str puts a leading space before positive numbers, so Trim is needed.
                            ' Element (1, 2) is named AR1_2 and element 3 is named AR3.
                            sArrElementName = "AR" + Trim(Str(i)) + "_" + Trim(Str(j))
                            oArr1Var = Nothing
                            TreeNode2Var(oTreeNode, "", sArrElementName, oArr1Var)
                            oArr2Res(i, j) = oArr1Var
                        Next j
                    Else
                        sArrElementName = "AR" + Trim(Str(i))
                        oArr2Var = Nothing
                        TreeNode2Var(oTreeNode, "", sArrElementName, oArr2Var)
                        oArr1Res(i) = oArr2Var
                    End If
                Next i
                If intDim = 1 Then oErg = oArr1Res Else oErg = oArr2Res
            End If
        End If
    End Sub

    Public Function SetXMLValue(ByVal strPrefix As String, ByVal strName As String, ByVal oRes As Object, Optional ByVal bNeedConfirmOverwrite As Boolean = False) As Boolean
        ''Zweck: Schreiben der moXMLNode Eigenschaft des Objektes des Typs XML_PropertyBag
        ''Parameterliste:
        ''    strPrefix                    [input]  Name des Prefixes, das vom XML Teil (XML) geschrieben werden soll
        ''    strName                      [input]  logische Name der Property, die vom XML Teil (XML) geschrieben werden soll
        ''    oRes                         [input]  Wert der Property, der vom XML Teil (XML) geschrieben werden sollten
        ''    [bNeedConfirmOverwrite]      [input]  Standardwert=False; geben Sie einen True-Wert an falls
        ''                                          die Property schon im XML Teil (XML) existiert und
        ''                                          sie überschreiben sollten
        ''Property-Hinweis: XML-Teil string mittels name und propertyName==""
        ''                  Property-Daten mittels Name = Prefix, propertyname=Name
        ''  beachte gross/kleinschreibung der Property-Namen wichtig !
        Var2Node(strPrefix, strName, oRes, moXMLNode, bNeedConfirmOverwrite, SetXMLValue)
    End Function
    Private Function Var2Node(ByVal strSectionName As String _
                            , ByVal strPropertyName As String _
                            , ByVal oPropertyValue As Object _
                            , Optional ByVal oStartNode As System.Xml.XmlNode = Nothing _
                            , Optional ByVal bNeedConfirmOverwrite As Boolean = False _
                            , Optional ByRef bDone As Boolean = False) As System.Xml.XmlNode
        '' Speichert ein Objekt vom Typ Variablen (Integer, Boolean, Single, Double, Date, String, variavant-Arrays an beliebiges Element im XML-Objekt vom Typ XML_PropertyBag.
        '' Parameterliste:
        ''    [strSectionName]      (String) Name des XML-Teiles
        ''    strPropertyName      (String) Name des Elementes im XML-Objekt, welches das zu schreibende Element enthalten soll
        ''    oPropertyValue       (alle Variablen, einschl. Variant-Array) Die zu schreibende Variable oder Array.
        ''    [oStartNode]         (xmlNode)  das Start-xml-Element (vom Typ XmlNode), darunter soll die neue Eigenschaft gespeichert werden
        ''    [bNeedConfirmOverwrite] (Boolean) entscheidet über Namensüberschreiben
        Dim bWrite As Boolean
        Dim i As Integer, j As Integer, intType As Integer, intDim As Integer
        Dim sArrElementName As String, sValue As String
        Dim hArrHash As System.Xml.XmlNode
        Dim oTreeNode As System.Xml.XmlNode
        Dim hMap As Dictionary(Of String, String)
        Try

            intType = VarType2(oPropertyValue)
            ' With no start node, a new document with root strRootName is created and returned.
            ' Initialize gets its node this way.
            If IsBad2(oStartNode) Then
                Dim doc As New System.Xml.XmlDocument
                oStartNode = doc.AppendChild(doc.CreateElement(strRootName))
            End If
            oTreeNode = oStartNode
            If strSectionName <> "" Then
                hArrHash = oTreeNode.SelectNodes(strSectionName).Item(0)
                If IsBad2(hArrHash) Then
                    ' A missing section is created. An existing one is reused, taking the first
                    ' match.
                    oTreeNode = oTreeNode.AppendChild(oStartNode.OwnerDocument.CreateElement(strSectionName))
                Else
                    oTreeNode = oTreeNode.SelectNodes(strSectionName).Item(0)
                End If
            End If
            hArrHash = oTreeNode.SelectNodes(strPropertyName).Item(0)
            '------- Abfrage ob das gelesene hasharrelement oder treenode Element
            '-------    vorhanden war und auf keinen Fall überschrieben werden soll
            If Not IsBad2(hArrHash) Then
                If bNeedConfirmOverwrite Then
                    ' Shows a modal dialog, so a confirmed overwrite needs an interactive UI. If
                    ' the user answers No, nothing is written and bDone is False.
                    bWrite = (MsgBox(_T("Do you want to overwrite existing Setting ?", Nothing), MsgBoxStyle.YesNo, _T("Save Setting", Nothing)) = MsgBoxResult.Yes)
                Else
                    bWrite = True
                End If
                If bWrite Then
                    ' The old element is removed and the new one appended, so a replaced property
                    ' moves to the end of its section.
                    oTreeNode.RemoveChild(hArrHash)
                End If
            Else
                bWrite = True
            End If

            If bWrite Then
                ' eine eventuelle vorhandene Variable überschreiben *******
                If intType = VariantType.Integer OrElse intType = VariantType.Short OrElse intType = VariantType.Single OrElse intType = VariantType.Byte Then
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    sValue = CStr(oPropertyValue)
                    hArrHash.InnerText = sValue
                    ' Short, Single and Byte are tagged as Integer, so they never come back as
                    ' their own type.
                    IXMLDOMElement(hArrHash).SetAttribute("type", VariantType.Integer)
                ElseIf intType = VariantType.Double Then
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    sValue = CStr(oPropertyValue)
                    ' Left(Format(0, "#.00"), 1) yields the current culture's decimal separator,
                    ' because "#" prints nothing for zero. Replacing it with a point makes 3,5
                    ' under a German culture stored as 3.5. Val on read only accepts a point.
                    sValue = Replace(sValue, Left(Format(0, "#.00", Nothing), 1), ".", StringComparison.InvariantCulture)
                    hArrHash.InnerText = sValue
                    IXMLDOMElement(hArrHash).SetAttribute("type", VariantType.Double)
                ElseIf intType = VariantType.String Then
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    sValue = oPropertyValue
                    hArrHash.InnerText = sValue
                    IXMLDOMElement(hArrHash).SetAttribute("type", VariantType.String)
                ElseIf intType = VariantType.Date Then
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    sValue = Format(oPropertyValue, "#yyyy/MM/dd#", Nothing)
                    hArrHash.InnerText = sValue
                    IXMLDOMElement(hArrHash).SetAttribute("type", VariantType.Date)
                ElseIf intType = VariantType.Boolean Then
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    If CBool(oPropertyValue) Then
                        hArrHash.InnerText = "TRUE"
                    Else
                        hArrHash.InnerText = "FALSE"
                    End If
                    IXMLDOMElement(hArrHash).SetAttribute("type", VariantType.Boolean)
                ElseIf intType = vbclMap Then
                    hMap = oPropertyValue
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    IXMLDOMElement(hArrHash).SetAttribute("type", vbclMap)
                    Dim oDeepConv As New clXMLPropBag
                    Dim data() As Object = Nothing

                    If hMap.Count > 0 Then
                        ' Slot 0 is left empty and entries fill 1..Count, so a map of two entries
                        ' gives data(1) = {key1, value1} and data(2) = {key2, value2}. The reader
                        ' starts at 1 to match.
                        ReDim data(hMap.Count)
                        Dim idx As Integer = 1
                        For Each kvp In hMap
                            data(idx) = {kvp.Key, kvp.Value}
                            idx += 1
                        Next
                    End If
                    ' An empty map leaves data as Nothing. No "D" element is written for it, so it
                    ' reads back as an empty dictionary.
                    oDeepConv.SetXMLValue("clMap", "D", data, False)
                    ' The map is stored as a complete nested bag, root element included, inside
                    ' this property's element.
                    hArrHash.InnerXml = oDeepConv.XML
                ElseIf intType >= vbArray Then
                    hArrHash = oTreeNode.AppendChild(oTreeNode.OwnerDocument.CreateElement(strPropertyName))
                    IXMLDOMElement(hArrHash).SetAttribute("type", intType)
                    IXMLDOMElement(hArrHash).SetAttribute("LIndex1", LBound(oPropertyValue))
                    IXMLDOMElement(hArrHash).SetAttribute("UIndex1", UBound(oPropertyValue))
                    intDim = CType(oPropertyValue, System.Array).Rank
                    If intDim = 2 Then
                        IXMLDOMElement(hArrHash).SetAttribute("LIndex2", LBound(oPropertyValue, 2))
                        IXMLDOMElement(hArrHash).SetAttribute("UIndex2", UBound(oPropertyValue, 2))
                    End If
                    IXMLDOMElement(hArrHash).SetAttribute("Dimension", intDim)
                    For i = LBound(oPropertyValue) To UBound(oPropertyValue)
                        If intDim = 2 Then
                            For j = LBound(oPropertyValue, 2) To UBound(oPropertyValue, 2)
                                sArrElementName = "AR" + Trim(Str(i)) + "_" + Trim(Str(j))
                                ' Elements are written with an empty section directly under the
                                ' array's element, which is where TreeNode2Var reads them back.
                                Var2Node("", sArrElementName, CType(oPropertyValue, Object(,))(i, j), hArrHash)
                            Next j
                        Else
                            sArrElementName = "AR" + Trim(Str(i))
                            Var2Node("", sArrElementName, CType(oPropertyValue, Object())(i), hArrHash)
                        End If
                    Next i
                End If
            End If
            ' bDone is True when nothing existed or the old value was replaced, even if the
            ' value's type has no branch above. It stays False if the user declined or an
            ' exception came first.
            bDone = bWrite

        Catch ex As Exception
            ' Errors are handed to ShowError rather than raised to the caller.
            ShowError(ex, Nothing, True)
        End Try
        Return oStartNode
    End Function
    Private Function VarType2(ByVal o) As Integer
        ''Zweck: Ersetzt die VarType Funktion
        Dim value As Integer = VarType(o)
        If value = vbObject AndAlso o IsNot Nothing Then
            If TypeOf o Is Collection Then Return vbCollection
            ' Only the exact type Dictionary(Of String, String) is stored as a map. Other
            ' dictionaries match no write branch.
            If TypeOf o Is Dictionary(Of String, String) Then Return vbclMap
        End If
        ' Object arrays are recorded under the Variant array code. The reader accepts any code
        ' from vbArray upward, so only the stored "type" attribute changes.
        If value = (VariantType.Array Or VariantType.Object) Then
            value = VariantType.Array Or VariantType.Variant
        End If
        Return value
    End Function
End Class
End Namespace

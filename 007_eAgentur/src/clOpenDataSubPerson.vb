' Links a person to a target record as a sub person with a numeric role, importing the person
' itself through clOpenDataPerson. Import checks the role first: a fixed set of role numbers is
' accepted as is, and any other role must exist in the TA table with a B9805 value of 1 or 9. Role
' value 9 makes the imported person an address detail row attached directly to the target. All
' other accepted roles create a separate AD link row, unless one with the same target, person and
' role already exists. Import returns the identifier of the person row, not of the link row.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

<Serializable, XmlType(TypeName:="subperson")>
Public Class clOpenDataSubPerson
    Sub New()
    End Sub

    ''' <summary>
    ''' Builds the nested person from the sub person's main row for export.
    ''' </summary>
    Sub New(oSettings As clOpenDataSettings, nType As Integer, oSubPersonMainRow As clRowData)
        MyBase.New()
        Me.Role = nType
        Me.Person = New clOpenDataPerson(oSettings, oSubPersonMainRow)
    End Sub

    <XmlElement(ElementName:="role")>
    <JsonProperty("role")>
    Public Property Role As Integer

    <XmlElement(ElementName:="person")>
    <JsonProperty("person")>
    Public Property Person As clOpenDataPerson

    Public Function Import(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing) As clRowIdentifier

        Select Case Role
            ' These role numbers skip every check and go straight to the link row path below.
            Case 50, 51, 52, 60, 70, 71, 72, 73
            Case Else
                ' For example, role 49 fails here, while role 80 must still pass the TA lookup and
                ' the B9805 check.
                If Role < 50 Then
                    Throw New clOpenDataExternalException($"role {Role} is for a subperson not allowed")
                End If

                If Not oSettings.DataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(Role.ToString, xtbl.TA.Table)) Then
                    Throw New clOpenDataExternalException($"role {Role} is not valid (role does not exist)")
                End If

                Dim oRoleValue As clRowData = oSettings.DataBlock.QueryRow(New clRowIdentifier(Role.ToString, xtbl.TA.Table), False)
                If Not {1, 9}.Contains(oRoleValue.FieldData("B9805").ValueInteger) Then
                    Throw New clOpenDataExternalException($"role {Role} is not valid (role value is not configured as type address role or type address detail)")
                End If
                ' An address detail is stored on the person row itself, so it may carry none of
                ' the nested collections; an empty array counts as none.
                If oRoleValue.FieldData("B9805").ValueInteger = 9 Then
                    If Person.Bankaccounts IsNot Nothing AndAlso Person.Bankaccounts.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have bankaccounts")
                    End If
                    If Person.CustomObjects IsNot Nothing AndAlso Person.CustomObjects.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have customobjects")
                    End If
                    If Person.Identifications IsNot Nothing AndAlso Person.Identifications.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have identifications")
                    End If
                    If Person.Events IsNot Nothing AndAlso Person.Events.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have events")
                    End If
                    If Person.Properties IsNot Nothing AndAlso Person.Properties.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have properties")
                    End If
                    If Person.Wallets IsNot Nothing AndAlso Person.Wallets.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have wallets")
                    End If
                    If Person.SubPersons IsNot Nothing AndAlso Person.SubPersons.Length > 0 Then
                        Throw New clOpenDataExternalException($"addressdetails {Person.Key} cannot have subpersons")
                    End If


                    ' The person is imported first; its own row is then reloaded and given the
                    ' role and the target key.
                    Dim oRow As clRowData = oSettings.DataBlock.QueryRow(Person.Import(oSettings, strOpendataUser), False)
                    oRow.SetFieldData("B0891", Role, False)
                    oRow.SetFieldData("B06B0", riTarget.Key, False)
                    ' B0892 is only derived when it is absent or equal to 63; any other existing
                    ' value is kept.
                    If Not oRow.ContainsField("B0892") OrElse oRow.FieldData("B0892").ValueInteger = 63 Then
                        'Se markiert bei Neuanlage nur dann ungültig, wenn neue Adresse in andere als additional address überschreibt
                        If oSettings.AdditonalAddressUsage >= 0 Then
                            ' The target's partner row gets ClearBit at the same
                            ' AdditonalAddressUsage position and is saved before the detail row.
                            oRow.SetFieldData("B0892", mdTools.SetBit(0, oSettings.AdditonalAddressUsage), False)
                            Dim oPartnerRow As clRowData = oSettings.DataBlock.QueryRow(riTarget, False)
                            oPartnerRow.SetFieldData("B0892", mdTools.ClearBit(oPartnerRow.FieldData("B0892").ValueInteger, oSettings.AdditonalAddressUsage), False)
                            oPartnerRow.Save(oSettings.DataBlock)
                        Else
                            oRow.SetFieldData("B0892", 0, False)
                        End If
                    End If
                    oRow.Save(oSettings.DataBlock)
                    Return oRow.Identifier
                End If
        End Select

        ' Roles with value 1 and the fixed roles arrive here.
        Dim oPersonRow As clRowData = oSettings.DataBlock.QueryRow(Person.Import(oSettings, strOpendataUser), False)

        Dim sqlCheck As New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
        sqlCheck.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B0000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        sqlCheck.Where.AddSimplePart("B06B0", riTarget.Key)
        sqlCheck.Where.AddSimplePart("B0895", oPersonRow.Key)
        sqlCheck.Where.AddSimplePart("B0891", Role)

        ' A count of zero means no link row for this target, person and role exists yet, so
        ' repeated imports add no duplicate.
        If oSettings.DataBlock.DataEngine.GetIntFromQuery(sqlCheck) = 0 Then
            ' The link row is a copy of the person row with the link fields set.
            Dim oSubPersonAddRow As clRowData = oPersonRow.CloneRowForAddNew(oSettings.DataBlock)
            oSubPersonAddRow.SetFieldData("B0912", Nothing, False) 'In Zeile ist KeyID so aus dem Import von Leads gesetzt

            oSubPersonAddRow.SetFieldData("B06B0", riTarget.Key, False)
            oSubPersonAddRow.SetFieldData("B0895", oPersonRow.Key, False)
            oSubPersonAddRow.SetFieldData("B0891", Role, False)
            ' New rows with a known OpenData user go through AddNewData with that user; all others
            ' get a plain save.
            If oSubPersonAddRow.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso IsNotEmpty(strOpendataUser) Then
                clDataEngine.AddNewData(oSettings.DataBlock, oSubPersonAddRow, strOpendataUser)
            Else
                oSubPersonAddRow.Save(oSettings.DataBlock)
            End If

        End If
        Return oPersonRow.Identifier
    End Function
End Class

''' <summary>
''' Asks the user for the ID, description and negate flag of a new saldo and checks that no saldo
''' with that ID already exists under the current row key. If none exists, it builds and saves a
''' clSaldo and exposes it through NewSaldo. WorkAsync proposes a default ID, shows one dialog with
''' three input parts, and reads each part's Result once the dialog returns. Cancelling or choosing
''' a duplicate ID terminates the progress and returns False, and NewSaldo then stays Nothing.
''' </summary>
<TableID("24")>
Public Class clAddSaldoInteraction
		Inherits clInteractionTask

	Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
		MyBase.New(oProgress, ri)
	End Sub

	Protected Overrides Function ProgressMax() As Integer
		Return 1
	End Function

	Protected Overrides Async Function WorkAsync() As Task(Of Boolean)

		' The proposed ID is one above the highest 6C000 among saldos owned by this row key, but
		' never below 100: a maximum of 57 proposes 100, a maximum of 140 proposes 141.
		Dim strNewIDStandard As String = mdTypes.MakeText(Math.Max(100, mdTypes.MakeInt(DataBlock.GetDom("6C000", enDOMFunction.DOMMax, "6C999," & RowIdentifer.Key)) + 1))

		Dim prID = New clUserInteraction.clPart("newSaldoId") With {
			.Title = _T("neuen Saldo anlegen"),
			.Message = _T("ID"),
			.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
			.FieldType = enFieldType.enInt,
			.Result = strNewIDStandard
		}
		Dim prDESC = New clUserInteraction.clPart("newSaldoDesc") With {
			.Title = _T("neuen Saldo anlegen"),
			.Message = _T("Bezeichnung"),
			.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
			.FieldType = enFieldType.enString
		}
		Dim prNegate = New clUserInteraction.clPart("negateNewSald") With {
			.Title = _T("neuen Saldo anlegen"),
			.Message = _T("Negativ ausgeben"),
			.PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
			.FieldType = enFieldType.enBool
		}

		Dim result = Await Progress.ShowUserActionAsync(New clUserInteraction With {
			.Parts = {prID, prDESC, prNegate},
			.Style = New clUserInteraction.clStyle With {.Icon = "info"}
		})

		If result = DialogResult.Cancel Then
			ErrorTitle = _T("Saldo-Erstellung abgebrochen")
			SuccessTitle = ErrorTitle
			Progress.Terminate()
			Return False
		End If

		' if a row with selected ID exists, then let's abort here
		Dim sql = New clSQLQueryNew(xtbl.SA.Table, enSqlFlags.None)
		sql.Where.AddSimplePart("6C999", RowIdentifer.Key)
		' The entered text goes through the same MakeInt conversion used when the ID is assigned
		' below, so the duplicate check and the saved ID agree.
		sql.Where.AddSimplePart("6C000", mdTypes.MakeInt(prID.Result))
		Dim existingRow = sql.GetFirstRowData(DataBlock)

		If existingRow IsNot Nothing Then
			ErrorTitle = _T("Fehler beim erstellen des neuen Saldos")
			Progress.AddError(_TF("Der Saldo {0} ist bereits unter dem Namen ""{1}"" in der Datenbank vorhanden", existingRow.Key, existingRow.FieldData("6C800").ValueString))
			Progress.Terminate()
			Return False
		End If

		mNewSaldo = New clSaldo(DataBlock)

		mNewSaldo.ID = mdTypes.MakeInt(prID.Result)
		mNewSaldo.Name = prDESC.Result
		mNewSaldo.Negieren = mdTypes.MakeBool(prNegate.Result)
		mNewSaldo.ShowAt = -1
		' The owner is the same key that filtered the default ID and the duplicate check, so the
		' new saldo falls into the range those queries search.
		mNewSaldo.Owner = RowIdentifer.Key

		mNewSaldo.Save(DataBlock)

		SuccessTitle = _TF("Erstellung des Saldos {0} abgeschlossen", mNewSaldo.ID)

		Return True

	End Function

	Private mNewSaldo As clSaldo
	Public ReadOnly Property NewSaldo As clSaldo
		Get
			Return mNewSaldo
		End Get
	End Property
End Class

Option Strict On
Option Explicit On

''' <summary>
''' Represents a Fondstransaktion Plan (CFB-Plan)
''' </summary>
Public Class clFondsTransactionPlan_Derived
	Inherits clFondsTransaction_new

#Region "Constructors"

	Public Sub New()
	End Sub

	Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Sub New(oDatablock As clDataBlock)
		MyBase.New(oDatablock)
	End Sub

#End Region

	''' <summary>
	''' Method sets default values.
	''' </summary>
	Public Overrides Sub SetDefaults()
		' Precision is set first so that later value assignments round to six places.
		Precision = 6   ' Default-Precision 6

		' TFS 1002
		If String.IsNullOrEmpty(Reason) Then
			' Only an empty reason gets the standard booking reason; an existing one is kept.
			Reason = Settings.DBProps.StandardBookingReason 'Einzahlung
		End If
	End Sub

	Public Overrides Function CloneSpecial(lMode As enFondsTransactionCloneMode) As clFondsTransaction_new

		' The clone shares this DataBlock and is filled by SetProperties with the fund loaded from
		' FondsID.
		Dim oClone As clFondsTransactionPlan_Derived = New clFondsTransactionPlan_Derived(DataBlock)

		' Populate Clone with values of current instance
		oClone.SetProperties(Me, lMode, New clFonds(DataBlock, FondsID))

		Return oClone

	End Function


End Class

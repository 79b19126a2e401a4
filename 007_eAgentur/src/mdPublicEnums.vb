' Shared enumerations, plus helpers that turn some of them into SQL text. Clause operators become
' comparison keywords and LIKE wildcards, logic values become AND/OR joiners with an optional NOT
' prefix, and join types become padded JOIN keywords. For a LIKE-style clause the operator helper
' and the prefix and postfix helpers are combined around the parameter value. Most remaining enums
' attach German display texts through Description attributes.
Imports System.ComponentModel
Public Module mdPublicEnums


	''' <summary>
	''' The values are not contiguous. EndsWith, StartsWith and Contains are hex 12, 13 and 14
	''' (decimal 18, 19, 20), and the OrNull and BitSet values continue at 21. Modifier_NOT is the
	''' single bit &amp;H400 (1024), above every other value, so it can be Or-ed onto an operator;
	''' for example, Clause_Like Or Modifier_NOT gives &amp;H404.
	''' </summary>
	Public Enum enClause_Operator
		Clause_Equals = 0
		Clause_Like = &H4

		Clause_GreaterThan = &H2
		Clause_LessThan = &H3
		Clause_EqualorGreater = &H6
		Clause_EqualorLess = &H5
		Clause_NotEqual = &H1
		Clause_IS = &H7
		Clause_IN = &H8
		Clause_Between = &H9
		Clause_ILIKE = &HA
		Clause_EndsWith = &H12
		Clause_StartsWith = &H13
		Clause_Contains = &H14
		Clause_EqualorGreaterorNull = 21
		Clause_EqualorLessorNull = 22
		Clause_BitSet = 23
		Clause_EqualOrNull = 24

		Clause_NoOperator = 99
		Modifier_NOT = &H400
	End Enum
	Public Enum enRowAction
		enNone = 0
		enChanged = 1
		enDeleted = 2
		enAdded = 3
		enAddedDeleted = 4
		enFilled = 5
	End Enum

	''' <summary>
	''' Returns the leading % only for EndsWith and Contains. Wrapping a value with this and the
	''' postfix helper turns abc into %abc for EndsWith, abc% for StartsWith and %abc% for Contains.
	''' </summary>
	Public Function TransformSQLOpParamPrefix(oP As eAgentur.enClause_Operator) As String
		Return If(oP.IsAnyOf(enClause_Operator.Clause_EndsWith, enClause_Operator.Clause_Contains), "%", "")
	End Function
	Public Function TransformSQLOpParamPostfix(oP As eAgentur.enClause_Operator) As String
		Return If(oP.IsAnyOf(enClause_Operator.Clause_StartsWith, enClause_Operator.Clause_Contains), "%", "")
	End Function
	Public Function TransformSQLOp(ByVal oP As eAgentur.enClause_Operator) As String
		' The NOT bit is cleared before matching, so &H404 maps to LIKE just like plain
		' Clause_Like, and the negation never appears in the returned text.
		Select Case oP And Not (enClause_Operator.Modifier_NOT)
			' The OrNull variants return the same operator as their plain forms, and nothing here
			' adds a null test.
			Case enClause_Operator.Clause_Equals, enClause_Operator.Clause_EqualOrNull : Return "="
			Case enClause_Operator.Clause_Like, enClause_Operator.Clause_StartsWith, enClause_Operator.Clause_EndsWith, enClause_Operator.Clause_Contains : Return "LIKE"
			Case enClause_Operator.Clause_ILIKE : Return "ILIKE"
			Case enClause_Operator.Clause_GreaterThan : Return ">"
			Case enClause_Operator.Clause_LessThan : Return "<"
			Case enClause_Operator.Clause_EqualorGreater, enClause_Operator.Clause_EqualorGreaterorNull : Return ">="
			Case enClause_Operator.Clause_EqualorLess, enClause_Operator.Clause_EqualorLessorNull : Return "<="
			Case enClause_Operator.Clause_NotEqual : Return "<>"
			Case enClause_Operator.Clause_IS : Return "IS"
			Case enClause_Operator.Clause_IN : Return "IN"
			Case enClause_Operator.Clause_Between : Return "Between"
			' NoOperator yields a single space, not an empty string.
			Case enClause_Operator.Clause_NoOperator : Return " "
			Case enClause_Operator.Clause_BitSet : Return "&"
			' An unlisted value, such as 50, falls back to equality.
			Case Else : Return "="
		End Select
	End Function

	Public Enum WHERE_CLAUSE_LOGIC
		LOGIC_AND = 0
		LOGIC_OR = 1
		LOGIC_SUB_OR = 2
		LOGIC_SUB_AND = 3
		LOGIC_NOR = 4
	End Enum
	''' <summary>
	''' With bGetPrefix False this returns the joiner between conditions, and with True the text
	''' placed before them. Only LOGIC_NOR has a prefix: its joiner is OR and its prefix is NOT. The
	''' SUB_ values join like their plain forms, and an unlisted value returns an empty string
	''' either way.
	''' </summary>
	Public Function TransformLogic(ByVal logic As WHERE_CLAUSE_LOGIC, ByVal bGetPrefix As Boolean) As String
		Dim sReturn = "", sPreFix = ""
		Select Case logic
			Case WHERE_CLAUSE_LOGIC.LOGIC_AND, WHERE_CLAUSE_LOGIC.LOGIC_SUB_AND : sReturn = " AND "
			Case WHERE_CLAUSE_LOGIC.LOGIC_OR, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR : sReturn = " OR "
			Case WHERE_CLAUSE_LOGIC.LOGIC_NOR : sReturn = " OR " : sPreFix = " NOT "
		End Select
		Return If(Not bGetPrefix, sReturn, sPreFix)
	End Function

	Public Enum JOIN_TYPE
		INNER_JOIN = 1
		LEFT_JOIN = 2
		RIGHT_JOIN = 3
		FULL_JOIN = 4
	End Enum
	''' <summary>
	''' Keywords are padded on both sides so they can be concatenated directly. JOIN_TYPE starts at
	''' 1, so an unset value of 0 reaches Case Else and yields an empty string.
	''' </summary>
	Public Function TransformJoinString(ByVal JoinType As JOIN_TYPE) As String
		Select Case JoinType
			Case JOIN_TYPE.FULL_JOIN : Return " FULL JOIN "
			Case JOIN_TYPE.INNER_JOIN : Return " INNER JOIN "
			Case JOIN_TYPE.LEFT_JOIN : Return " LEFT JOIN "
			Case JOIN_TYPE.RIGHT_JOIN : Return " RIGHT JOIN "
			Case Else : Return ""
		End Select
	End Function

	Public Enum enIntegrityCheckRun
		custom
		import
		dataQuality
		system
		security
		performance
	End Enum

	'in clUebertragung enthalten!
	<Obsolete("Use clUebertragung.enAcquisitionType instead")>
	Public Enum enAcquisitionType
		<Description("Ersterwerb")> enFirstBuyer = 0
		<Description("Nacherwerb")> enSecondBuyer = 1
		<Description("wie Rechtsvorgänger")> enPredecessor = 9
	End Enum
	<Obsolete("Use clUebertragung.enTransferPayType instead")>
	Public Enum enTransferPayType
		<Description("Entgeltlich")> enPayed = 0
		<Description("Unentgeltlich")> enNonPayed = 1
		<Description("wie Rechtsvorgänger")> enPredecessor = 9
	End Enum

	Public Enum enLiveSystemPrimaryColorUsage
		<Description("keine Farbe")> NoColor = 0
		<Description("nur Header")> OnlyHeader = 1
		<Description("nur Menü")> OnlyMenu = 2
		<Description("Header und Menü")> HeaderAndMenu = 3
	End Enum

	Public Enum enEnvironmentType
		<Description("Production")> PRODUCTION = 0
		<Description("Staging")> STAGING = 1
		<Description("Development")> DEV = 2
	End Enum

	Public Enum enQueryDesignerPartType
		enField
		enOperator
		enParameter
		enLogic
		enBlock
	End Enum

	''' <summary>
	''' Values 11 to 13 repeat modes 1 to 3 plus 10, and their descriptions restrict them to
	''' Zeichnung.
	''' </summary>
	Public Enum enRoundingType
		<Description("nicht runden")> enDontRound = 0
		<Description("abrunden")> enRoundDown = 1
		<Description("aufrunden")> enRoundUp = 2
		<Description("kaufm. runden")> enRoundKfm = 3
		<Description("abrunden (nur bei Zeichnung)")> enRoundDownOnce = 11
		<Description("aufrunden (nur bei Zeichnung)")> enRoundUpOnce = 12
		<Description("kaufm. runden (nur bei Zeichnung)")> enRoundKfmOnce = 13
	End Enum

	Enum enArchiveStorageProvider
		<Description("Windows Dateisystem")> WindowsFileSystem = 0
		<Description("S3-Storage")> S3 = 1
		<Description("ELO-Archiv")> ELO = 2
		<Description("Easy-Archiv")> EASY = 3
		<Description("Datenbank")> Database = 4
	End Enum
	Friend Enum enArchiveStorageTarget
		<Description("Archiv")> Archive = 0
		<Description("Belege")> Receipt = 1
		<Description("Bank")> Payment = 2
		<Description("CMS")> CMS = 3
	End Enum
End Module

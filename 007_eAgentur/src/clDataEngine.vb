' Builds SQL for the database engine and exposes its connection, field/table maps and cache. The
' maps come from mdGlobals. The cache is shared by every instance. InitConn must run before any
' member that goes through ExecLayer, because it assigns that layer here and on mdGlobals.DBLayer.
' GenerateConvertTablesFromHtmlEncodedStatements fills the caller's list with one transaction of
' UPDATE statements that run dbo.UnHtml over text columns; the caller executes them.
Option Compare Text
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports mimevel
Imports mimevel.database
Imports mimevel.codegen
Imports System.ServiceModel.Configuration
Imports Microsoft.Identity.Client

Partial Public Class clDataEngine
	Implements IDisposable
#Region "Constants, Member, Const"
	Public Const cnSQLChunkSize As Integer = 500

	''' <summary>
	''' Shared, so every clDataEngine instance reads and clears the same cache.
	''' </summary>
	Private Shared moCache As New clCache

	Public EnableChangeObserver As Boolean = False
	Public DBInfo As stuctDBInfo = Nothing
	Public ExecLayer As clExecLayer

	Private Const constNoAnalyzeTag As String = "/*noanalyze*/"
	Public Const constSystemOwner As String = "System"
	Public Const constDefaultOwner As String = "Default"
	Public Const constMimevelOwner As String = "mimevel"
	Public Const constConfigurationOwner As String = "configuration"
	Private mProductOwner As String
	Friend Const Obsolete_BN_ExtBetNr As String = "80800"
	Private Const gmstrCommaNewLineTab As String = "," & vbCrLf & vbTab

	''' <summary>
	''' Generate convert tables from UnHtml statements (Datenqualität verbessern)
	''' </summary>
	''' <param name="strLimitToTables">Only use the tables given</param>
	Public Shared Sub GenerateConvertTablesFromHtmlEncodedStatements(oDataBlock As clDataBlock, oStatements As List(Of String), ParamArray strLimitToTables() As String)
		If GetVersionNumber(oDataBlock.DataEngine.GetSQLObjectCode("unhtml")) < "20220629" Then
			Throw New Exception("Die unhtml-Funktion ist veraltet. Bitte zuerst mit /testdb starten")
		End If
		' The statements are framed by BEGIN TRANSACTION and COMMIT, so executing the list in
		' order applies all table updates together.
		oStatements.Add("BEGIN TRANSACTION")

		For Each oEntry As mdFieldmap.TableMap.Entry In mdGlobals.TableMap.Values
			If oEntry.TableID.IsAnyOf("9C", "9F", mdFieldmap.DummyTable.TableID) Then Continue For
			' The nullable result of ?. decides the filter. With no strLimitToTables arguments the
			' array is empty, so this is False and every table is processed. With ("A1") it is
			' True and only A1 passes.
			Dim bIsTableWanted? As Boolean = (strLimitToTables?.Length > 0)
			If bIsTableWanted AndAlso Not strLimitToTables.Contains(oEntry.TableID) Then Continue For

			' Table "00" gets a fixed update of Config_FL_Fieldmap.FL_Parameters instead of a
			' generated one.
			If oEntry.TableID = "00" Then
				oStatements.Add(GetConvertFieldmapTableFromHtmlEncodedStatement())
				Continue For
			End If

			' Views are not updated directly; only a SQL comment is emitted for them.
			If MakeBool(oDataBlock.ExecLayer.ExecuteScalar($"select OBJECTPROPERTY (OBJECT_ID('dbo.{oEntry.SQLTableName}'), 'IsView')", Nothing, -1, True)) Then
				oStatements.Add(vbNewLine & $"-- skipping view {oEntry.SQLTableName}" & vbNewLine)
				Continue For
			End If

			' l records the SQL expressions already added, so a column mapped by several fields is
			' set only once. SQL Server rejects an UPDATE that names a column twice.
			Dim l As New List(Of String)
			Dim utts As New System.Text.StringBuilder
			Dim whereStatement As New System.Text.StringBuilder

			For Each e As mdFieldmap.FieldMap.Entry In oEntry.Fields
				If e.FieldType.IsAnyOf(mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enMemo) _
				  AndAlso Not e.IsCalculatedField _
				  AndAlso Not l.Exists(Function(p)
											 Return p = e.GetSQL()
										 End Function) Then
					If whereStatement.Length > 0 Then
						whereStatement.Append(vbNewLine).Append(" OR ")
						utts.Append(","c).Append(vbNewLine)
					End If
					' Rows are touched only if a text column contains '&' and dbo.UnHtml would
					' actually change its value; the conditions are joined with OR.
					whereStatement.Append($"({e.GetSQL()} Like '%&%' AND {e.GetSQL()} != dbo.UnHtml({e.GetSQL()}) )")
					l.Add(e.GetSQL())
					utts.Append($"{vbTab}{e.GetSQL()} = dbo.UnHtml({e.GetSQL.ToString.TrimEnd}) ")
				End If
			Next e
			oStatements.Add($"/*{oEntry.TableID}*/{vbNewLine}UPDATE {oEntry.SQLTableName} SET {utts.ToString} WHERE {whereStatement.ToString()}")
		Next oEntry
		oStatements.Add("COMMIT")
	End Sub

	Friend Shared Function GetConvertFieldmapTableFromHtmlEncodedStatement() As String
		Return "Update Config_FL_Fieldmap SET FL_Parameters = dbo.unhtml(FL_Parameters) WHERE FL_Parameters LIKE '%&%'"
	End Function
	Private mbCacheDisabled As Boolean
	Private mlTimeStampStart As Integer
	Private mstrRunningSQL As String


	Friend Sub ReconnectIfNeeded()
		' The reconnect check runs inside a BeginUseConnection scope, which is disposed when the
		' check finishes.
		Using ExecLayer.BeginUseConnection()
			ExecLayer.ReconnectIfNeeded()
		End Using
	End Sub

	''' <summary>
	''' The field/table map
	''' </summary>
	Public ReadOnly Property FieldMap() As mdFieldmap.FieldMap
		Get
			Return mdGlobals.FieldMap
		End Get
	End Property

	''' <summary>
	''' The field/table map
	''' </summary>
	Public ReadOnly Property TableMap() As mdFieldmap.TableMap
		Get
			Return mdGlobals.TableMap
		End Get
	End Property

	Public ReadOnly Property Cache() As clCache
		Get
			Return moCache
		End Get
	End Property

	''' <summary>
	''' Name of a table
	''' </summary>
	Public Function FriendlyTableName(ByVal strTableID As String) As String
		Return TableMap.Item(strTableID).FriendlyName
	End Function

	Public Function TransactionRunning() As Boolean
		Return ExecLayer.TransactionRunning
	End Function

	Public Property CacheDisabled() As Boolean
		Get
			Return mbCacheDisabled
		End Get
		Set(ByVal Value As Boolean)
			' Disabling the cache also clears it, so stale entries cannot be read after it is
			' re-enabled.
			mbCacheDisabled = Value
			If Value Then
				EmptyCache(Nothing)
			End If
		End Set
	End Property

#End Region

#Region "Initialization"

	Public Sub InitConn(ByVal oConn As clExecLayer)
		ExecLayer = oConn
		' The global DBLayer is given the same exec layer, so both run on one connection.
		mdGlobals.DBLayer.ExecLayer = oConn
		If mdGlobals.Settings.DBProps IsNot Nothing Then
			DBInfo.SystemChar = CByte(Asc(mdGlobals.Settings.DBProps.SystemChar.Value))
		End If

	End Sub

	Public Function FillDeprecatedList() As List(Of mdFieldmap.FieldMap.Entry)
		Dim l As New List(Of mdFieldmap.FieldMap.Entry)
		Dim itm As New List(Of String)
		' Field IDs come from the field-map XML. A Field node without a Deprecated attribute
		' counts as not deprecated.
		For Each n As Xml.XmlNode In mdFieldmap.GetFMEntries().GetElementsByTagName("Table")
			For Each n2 As Xml.XmlNode In n.SelectNodes("Field")
				If MakeBool(If(n2.Attributes("Deprecated") Is Nothing, "False", n2.Attributes("Deprecated").Value)) Then
					itm.Add(n2.Attributes("ID").Value)
				End If
			Next
		Next
		' Entries are returned in FieldMap.Values order, and only IDs that also exist in the
		' loaded FieldMap are included.
		For Each e As mdFieldmap.FieldMap.Entry In mdGlobals.FieldMap.Values
			If itm.Contains(e.FieldID) Then l.Add(e)
		Next
		Return l
	End Function

	Public Function Init(ByVal bCheckDB As Boolean, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
		' Delegates to the three-argument overload with its second flag set to False.
		Return Init(bCheckDB, False, oProgress)
	End Function

#Region "Alter Table Notifications"

	Private moAlterTableNotificationTransaction As clAlterTablesTransaction = Nothing

#End Region

#End Region

End Class

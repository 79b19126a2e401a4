' Models the XML app catalog from the update server and checks whether a catalog entry fits the
' running core version. GetAppsCatalogData downloads the XML and deserializes it through the
' nested clLicenses, clLicenseElement and clDescription types. It keeps only elements of type
' "app" and stores the list in the session cache under "apps_catalog_data". IsAppCompatible
' compares one element's versionFrom and versionTo bounds with SoftwareCoreVersion.
Imports System.IO
Imports System.Xml.Serialization
Imports mimevel.common.Exceptions

<Serializable>
<XmlRoot("Catalog")>
Public Class clAppCatalog

	<XmlElement("Licenses")>
	Public Property Licenses As clLicenses

	Public Class clLicenses

		<XmlElement("LicenseElement")>
		Public Property Elements As List(Of clLicenseElement)
	End Class

	<Serializable>
	Public Class clLicenseElement
		<XmlAttribute("type")>
		Public Property Type As String

		<XmlAttribute("key")>
		Public Property Key As String

		<XmlAttribute("name")>
		Public Property Name As String

		<XmlAttribute("versionFrom")>
		Public Property VersionFrom As String

		<XmlAttribute("versionTo")>
		Public Property VersionTo As String

		<XmlAttribute("public")>
		Public Property [Public] As Boolean

		<XmlElement("Description")>
		Public Property Descriptions As List(Of clDescription)
	End Class

	<Serializable>
	Public Class clDescription
		<XmlAttribute("language")>
		Public Property Language As String

		<XmlText()>
		Public Property Text As String
	End Class

	''' <summary>
	''' Only Major and Minor are compared, and an empty or "*" bound is open. With core 5.3, a from
	''' of 5.3.9 still passes because the minors are equal, while a to of 5.2 fails. A malformed
	''' version string makes the Version constructor throw.
	''' </summary>
	Public Shared Function IsAppCompatible(oLicenseElement As clAppCatalog.clLicenseElement) As Boolean
		Dim currentVersion As Version = New Version(SoftwareCoreVersion)
		Dim versionFrom As Version = If(mdTools.IsNotEmpty(oLicenseElement.VersionFrom) AndAlso Not oLicenseElement.VersionFrom.Equals("*"), New Version(oLicenseElement.VersionFrom), Nothing)
		Dim versionTo As Version = If(mdTools.IsNotEmpty(oLicenseElement.VersionTo) AndAlso Not oLicenseElement.VersionTo.Equals("*"), New Version(oLicenseElement.VersionTo), Nothing)

		If (versionFrom IsNot Nothing AndAlso (versionFrom.Major > currentVersion.Major OrElse (versionFrom.Major = currentVersion.Major AndAlso versionFrom.Minor > currentVersion.Minor))) OrElse
				(versionTo IsNot Nothing AndAlso (versionTo.Major < currentVersion.Major OrElse (versionTo.Major = currentVersion.Major AndAlso versionTo.Minor < currentVersion.Minor))) Then
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Forcing a refresh removes the cache entry, so the factory below downloads again. Download or
	''' parse failures are logged, and the factory returns an empty list instead of throwing.
	''' </summary>
	Public Shared Function GetAppsCatalogData(Optional bForceRefreshCache As Boolean = False) As List(Of clLicenseElement)
		If bForceRefreshCache Then
			DefaultSessionInfo.Cache.Remove("apps_catalog_data")
		End If

		Return DefaultSessionInfo.Cache.GetCacheEntryOrCreate(Of List(Of clAppCatalog.clLicenseElement))(
			"apps_catalog_data",
			New List(Of String),
			clCache.clCacheDurations.AppsCatalog,
			Function()
				Dim xmlData As Byte() = Nothing
				Try
					xmlData = mdEService.CreateWebClient().DownloadData("https://updates.example/update/catalog.xml")
				Catch ex As Exception
					mdLogger.LogException("Failed to load the apps catalog from update server.", ex)
					Return New List(Of clLicenseElement)()
				End Try

				Try
					Dim ser As XmlSerializer = GetCachedXmlSerializer(GetType(clAppCatalog))
					If ser Is Nothing Then
						Throw New MimevelException("Could not deserialize apps catalog.")
					End If

					' The downloaded bytes are decoded as UTF-8 before deserializing, so the XML
					' is read as text rather than as a byte stream.
					Using re = New StringReader(System.Text.Encoding.UTF8.GetString(xmlData))
						Dim catalogObject = ser.Deserialize(re)
						If catalogObject Is Nothing Then
							Throw New MimevelException("Could not deserialize apps catalog.")
						End If

						' A catalog without Licenses or Elements raises a NullReferenceException
						' here. The outer Catch handles it, so the caller gets an empty list.
						Return CType(catalogObject, clAppCatalog).Licenses.Elements.FindAll(
							Function(oElement)
								Return oElement.Type = "app"
							End Function)
					End Using
				Catch ex As Exception
					mdLogger.LogException("Failed to parse apps catalog xml data.", ex)
					Return New List(Of clLicenseElement)()
				End Try
			End Function)
	End Function
End Class

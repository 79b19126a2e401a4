' Models an access link whose stored key material lets the holder of one secret's private key
' recover the symmetric key of a target secret. clSecretAccess keeps a public key and two
' encrypted blobs as XML in the link's Comment: AfterFill parses them and Save writes them back.
' CalcDHSymmetricKey chains two X25519 exchanges with two PGP decryptions. clSecretStatic feeds a
' fixed private key into that chain.
Imports System.Xml

Public Class clSecretStatic
    Inherits clSecretUnlocked

    Private _staticData As String
    ''' <summary>
    ''' Passes Nothing to the base and sets Secret itself; GetData then returns the privKey string
    ''' given here.
    ''' </summary>
    Public Sub New(passkeyPubKey As clSecretItem, privKey As String)
        MyBase.New(passkeyPubKey, Nothing)
        Secret = passkeyPubKey
        _staticData = privKey
    End Sub

    Public Overrides Function GetData() As String
        Return _staticData
    End Function
End Class

Public Class clSecretAccess
    Inherits clLink
    Public Property PubKey As String
    Public Property AccessBlob As String
    Public Property RightBlob As String


#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)

    End Sub

    Public Overrides Sub SetDefaults()
        MyBase.SetDefaults()
        ' The link type set here is the value GetTargetingAccess filters on.
        Typ = enLinktype.enLink_enSecureAccess
    End Sub

    Public Overrides Sub AfterFill()
        MyBase.AfterFill()

        ' Comment is expected as <access><pubkey/><access/><right/></access>. A missing element
        ' leaves its property Nothing, and malformed XML is swallowed, leaving all three
        ' untouched.
        If Not String.IsNullOrEmpty(Comment) Then
            Try
                Dim xml As New XmlDocument
                xml.LoadXml(Comment)
                PubKey = xml.SelectSingleNode("access/pubkey")?.InnerText
                AccessBlob = xml.SelectSingleNode("access/access")?.InnerText
                RightBlob = xml.SelectSingleNode("access/right")?.InnerText
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub
#End Region
#Region "IDatablockItem Members"

    Public Overrides Function Save() As String
        ' Rebuilds Comment from the three properties before the base save, so any other Comment
        ' text is replaced; element names match the paths AfterFill reads.
        Dim x = New XElement("access")
        x.Add(New XElement("pubkey", PubKey))
        x.Add(New XElement("access", AccessBlob))
        x.Add(New XElement("right", RightBlob))

        Comment = x.ToString
        Return MyBase.Save()
    End Function

#End Region

    ''' <summary>
    ''' Step one combines the source private key with PubKey to decrypt RightBlob. The decrypted
    ''' value and target.PubKey give the key for AccessBlob, whose plaintext is returned.
    ''' </summary>
    Friend Function CalcDHSymmetricKey(sourcePrivKey As clSecretUnlocked, target As clSecretItem) As String
        Dim rightKey As String = mimevel.common.EncryptionX25519.CalcSharedSecret(sourcePrivKey.GetData(), PubKey, PubKey)
        Dim accessKey As String = mimevel.common.EncryptionX25519.CalcSharedSecret(mimevel.crypto.clPGP.DecryptString(RightBlob, rightKey), target.PubKey, PubKey)
        Return mimevel.crypto.clPGP.DecryptString(AccessBlob, accessKey)
    End Function

    ''' <summary>
    ''' Selects secure-access links whose target columns match target's key, table and owner. When
    ''' limitToSource is given, the source columns must also match it; rows are limited to the
    ''' table's default owner.
    ''' </summary>
    Friend Overloads Shared Function GetTargetingAccess(oDataBlock As clDataBlock, target As clSecretItem,
                                                        Optional limitToSource As clSecretItem = Nothing) As List(Of clSecretAccess)
        Dim q As New clSQLQueryNew(xtbl.LK.Table, enSqlFlags.None)
        q.Where.AddSimplePart("C4800", target.Identifier.Key)
        q.Where.AddSimplePart("C4801", target.Identifier.TableID)
        q.Where.AddSimplePart("C4802", target.Identifier.Owner)
        If limitToSource IsNot Nothing Then
            q.Where.AddSimplePart("C4805", limitToSource.Identifier.Key)
            q.Where.AddSimplePart("C4806", limitToSource.Identifier.TableID)
            q.Where.AddSimplePart("C4807", limitToSource.Identifier.Owner)
        End If
        q.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enSecureAccess)
        q.Where.AddSimplePart("C4999", xtbl.LK.Table.GetDefaultOwner())

        Return q.GetRows(Of clSecretAccess)(oDataBlock,
                                       Function(db, rd) New clSecretAccess(oDataBlock, rd))
    End Function

End Class

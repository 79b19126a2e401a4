' Imports a wiki space backup (a zip holding an entities.xml object dump plus attachment files)
' into a clWikiSpace. ImportConfluence calls ParseZipBackup, which reads every exported object
' through ConfluenceSpace.ReadXml into typed HibernateObject subclasses and indexes them into the
' class fields. It then turns each live page into a clWikiPage with history, draft, ACL,
' attachments, rewritten user mentions and decrypted secure macros. Every later helper reads those
' fields, so they only work once that step has run. Save must come after ImportConfluence, because
' it writes the Wiki and secrets built there, using the rescue secret fetched there.
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports eAgentur.Tools.ArchiveStorage
Imports mimevel.common.Exceptions

''' <summary>
''' Outer container only; all import logic and the XML object model sit in the nested classes below.
''' </summary>
Public Class clWikiImporter
    ''' <summary>
    ''' Holds per-import state, so use one instance per backup: the lookup lists, dictPages and
    ''' dictIDs fill up during ParseZipBackup and are never cleared, so a second import on the same
    ''' instance would see leftovers from the first.
    ''' </summary>
    Public Class clWikiImporterConfluence

        ''' <summary>
        ''' Whole deserialized object graph, keyed by each object's first id; lookups such as
        ''' description and body content go through Data.Objects directly.
        ''' </summary>
        Dim Data As ConfluenceSpace
        ''' <summary>
        ''' The first Space object found in the backup; its id decides which pages belong to the
        ''' import, and its properties give the new space's key, title, creator and ACL.
        ''' </summary>
        Dim root As Space
        ''' <summary>
        ''' Every Page object by id, whatever its status or space; ParseZipBackup sorts these into
        ''' live pages, history, drafts and deleted pages.
        ''' </summary>
        Dim dictPages As New Dictionary(Of String, Page)
        ''' <summary>
        ''' Pages with status "draft"; ToLocatedContent picks the one whose original version id
        ''' equals a live page's id as that page's draft.
        ''' </summary>
        Dim allDrafts As New List(Of Page)
        ''' <summary>
        ''' Current pages that carry an original version id, i.e. older versions; ToLocatedContent
        ''' attaches them as history to the page they point to.
        ''' </summary>
        Dim allHistory As New List(Of Page)
        Dim allDeleted As New List(Of Page)
        Dim allLabels As List(Of Label)
        Dim allLabeling As List(Of Labelling)
        Dim allSpacePermissions As List(Of SpacePermission)
        Dim allPermissions As List(Of ContentPermission)
        Dim allPermissionSets As List(Of ContentPermissionSet)
        Dim allUsers As List(Of ConfluenceUserImpl)
        Dim allAttachments As List(Of Attachment)
        Dim macroIDs As New Dictionary(Of String, String)
        Dim allUserRelations As List(Of User2ContentRelationEntity)

        Dim allContentProperties As List(Of ContentProperty)

        Dim Datablock As clDataBlock
        ''' <summary>
        ''' Private key used to decrypt PGP blocks inside secure macros; when it is empty,
        ''' PrepareSecure leaves every secure macro as it is in the content.
        ''' </summary>
        Public SecurePrivateKey As String
        ''' <summary>
        ''' Passphrase handed to the PGP decryption together with SecurePrivateKey.
        ''' </summary>
        Public SecurePass As String
        ''' <summary>
        ''' Lower-case user names (and group names as written) that must not receive rights on
        ''' imported secrets; a blacklisted owner is replaced by the logged-on user.
        ''' </summary>
        Public SecureACLBlacklist As New List(Of String)
        ''' <summary>
        ''' Collects every user that ends up in a secret's ACL during parsing; ImportConfluence then
        ''' reports each one that has no secret of its own yet.
        ''' </summary>
        Public SecureACLUsers As New List(Of String)

        ''' <summary>
        ''' Secret of the "rescue" user, fetched by ImportConfluence and passed to each secret when
        ''' Save stores it.
        ''' </summary>
        Dim RescueSecret As clSecretItem

        ''' <summary>
        ''' Only fills the macroIDs table with a fixed identifier string per macro name; no other
        ''' state is set up here.
        ''' </summary>
        Public Sub New()
            macroIDs("drawio") = "49b3d75c-d582-4117-a79a-8ba0d9a89a87"
            macroIDs("vbcp-macro") = "b9539558-3a1d-4fb9-bda6-4601a5ec0bb5"
            macroIDs("code") = "b9835f19-d751-4ac5-8cdb-533239d2d1aa"
            macroIDs("tip") = "8541e23f-4624-4748-8a58-4cede9dd3be7"
            macroIDs("recently-upated") = "f544339f-87fd-42a6-92a0-373d5fdfe1c9"
            macroIDs("contributors") = "d8199142-b73b-4908-9478-2cf4cb8e4590"
            macroIDs("secure") = "fac74e9e-1acf-4948-b1a2-0b1ed318b27e"
        End Sub

        ''' <summary>
        ''' Parses the backup into Wiki and returns human-readable warnings instead of failing on
        ''' them: an empty list means the space key is new and every user named in a secret ACL
        ''' already has a secret.
        ''' </summary>
        Public Function ImportConfluence(Datablock As clDataBlock, oZip As Stream) As List(Of String)
            ' Fetched here rather than in Save so the same rescue secret is used for every secret
            ' built by this import.
            RescueSecret = clSecretItem.GetSecretForUser(Datablock, "rescue")
            Wiki = ParseZipBackup(Datablock, oZip)
            Dim R As New List(Of String)
            ' Loads any existing space with the imported key; a row in ready status means the key
            ' is already taken, which is reported but not treated as an error.
            Dim w As New clWikiSpace(Datablock, Wiki.Key)
            If w.Row.Status = clRowData.enRowStatus.enReady Then
                R.Add("space exists")
            End If

            ' SecureACLUsers was filled by PrepareSecure during ParseZipBackup, so this check has
            ' to run after the parse.
            For Each u In SecureACLUsers
                Dim oSec = clSecretItem.GetSecretForUser(Datablock, u)
                If oSec Is Nothing Then
                    R.Add($"{u}; is not activated")
                End If
            Next

            Return R
        End Function

        ''' <summary>
        ''' Stores every imported secret first, then the space itself; it reports True on return and
        ''' relies on exceptions for failure. Calling it before ImportConfluence leaves Wiki as
        ''' Nothing.
        ''' </summary>
        Public Function Save(Datablock As clDataBlock) As Boolean
            For Each sec In Wiki.Secrets
                sec.SaveSecret(RescueSecret)
            Next

            Wiki.Save(Datablock)
            Return True
        End Function

        ''' <summary>
        ''' Result of the last ParseZipBackup; Save reads it.
        ''' </summary>
        Public Wiki As clWikiSpace
        ''' <summary>
        ''' Maps "sourceId.table" to the key generated for that table, so the same source id always
        ''' gets the same new key within one import; see ToMimevelID.
        ''' </summary>
        Dim dictIDs As New Dictionary(Of String, String)

        ''' <summary>
        ''' Builds the space in three phases: deserialize entities.xml and split the objects into
        ''' typed lists, classify every page of the root space by status, then convert each live
        ''' page and enrich it with history, attachments, mentions and secrets. The phases depend on
        ''' one another, because ToLocatedContent reads allHistory and allDrafts, which are only
        ''' complete once the classifying loop has seen every page.
        ''' </summary>
        Function ParseZipBackup(Datablock As clDataBlock, oZip As Stream) As clWikiSpace
            ' The helpers called below read this field, not the parameter, when they create pages,
            ' contents and ids.
            Me.Datablock = Datablock
            Dim serializer = New XmlSerializer(GetType(ConfluenceSpace))

            ' Returns entry name to bytes for every entry of the zip; attachments are later looked
            ' up in the same dictionary by their path.
            Dim dictZip = mdZipUnZip.GetZipContentStreamEntries(oZip, Nothing)
            ' The dictionary indexer throws when the archive has no entities.xml, which ends the
            ' import there.
            Dim filedata As Byte() = dictZip("entities.xml")

            ' The serializer drives ConfluenceSpace.ReadXml, which fills Data.Objects; the typed
            ' lists below are all cut from that single dictionary.
            Data = CType(serializer.Deserialize(New MemoryStream(filedata)), ConfluenceSpace)

            ' First throws when the backup holds no Space object, so a backup without a space
            ' fails here.
            root = CType(Data.Objects.Values.Where(Function(p) TypeOf (p) Is Space).First, Space)
            allLabels = Data.Objects.Values.Where(Function(p) TypeOf (p) Is Label).Select(Function(p) DirectCast(p, Label)).ToList
            allLabeling = Data.Objects.Values.Where(Function(p) TypeOf (p) Is Labelling).Select(Function(p) DirectCast(p, Labelling)).ToList
            allSpacePermissions = Data.Objects.Values.Where(Function(p) TypeOf (p) Is SpacePermission).Select(Function(p) DirectCast(p, SpacePermission)).ToList
            allPermissionSets = Data.Objects.Values.Where(Function(p) TypeOf (p) Is ContentPermissionSet).Select(Function(p) DirectCast(p, ContentPermissionSet)).ToList
            allPermissions = Data.Objects.Values.Where(Function(p) TypeOf (p) Is ContentPermission).Select(Function(p) DirectCast(p, ContentPermission)).ToList
            allUsers = Data.Objects.Values.Where(Function(p) TypeOf (p) Is ConfluenceUserImpl).Select(Function(p) DirectCast(p, ConfluenceUserImpl)).ToList
            allUserRelations = Data.Objects.Values.Where(Function(p) TypeOf (p) Is User2ContentRelationEntity).Select(Function(p) DirectCast(p, User2ContentRelationEntity)).ToList
            allAttachments = Data.Objects.Values.Where(Function(p) TypeOf (p) Is Attachment).Select(Function(p) DirectCast(p, Attachment)).ToList
            allContentProperties = Data.Objects.Values.Where(Function(p) TypeOf (p) Is ContentProperty).Select(Function(p) DirectCast(p, ContentProperty)).ToList

            ' Later pages with the same id would overwrite earlier ones, although ReadXml already
            ' rejects duplicate ids.
            For Each pCast In Data.Objects.Values.Where(Function(p) TypeOf (p) Is Page).Select(Function(p) DirectCast(p, Page)).ToList
                dictPages(pCast.Id) = pCast
            Next


            ' Key and title come from the root space's lowerKey and name properties, so the
            ' imported key is always the lower-case form.
            Dim newWiki As New clWikiSpace(Datablock)
            newWiki.Key = root.GetPropertyValue("lowerKey")
            newWiki.Title = root.GetPropertyValue("name")
            newWiki.Secrets = New List(Of clSecretUnlocked)

            ' A missing description link, a missing body or a body of another type raises here and
            ' is swallowed, leaving the description unset instead of stopping the import.
            Try
                Dim bodyID = CType(Data.Objects(root.GetPropertyId("description")), SpaceDescription).BodyId
                Dim content As BodyContent = CType(Data.Objects.GetValueOrDefault(bodyID), BodyContent)
                newWiki.Description = content.Body

            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

            ' Creator id is matched against user keys; an unknown creator gives Nothing rather
            ' than an error.
            newWiki.CreatedBy = allUsers.Where(Function(u) u.Key = root.CreatorId).FirstOrDefault?.Name



            ' Space-level rights as a "name:roles" string; see GetSpaceACL for the letter codes.
            newWiki.ACL = GetSpaceACL(root)

            Dim pages As New List(Of Page)

            ' Pages without a space id are treated as belonging to the root space. Each accepted
            ' page gets its body content attached, and its status decides the bucket; any status
            ' other than current, draft or deleted aborts the whole import.
            For Each page In dictPages.Values
                If Coalesce(page.SpaceId, root.Id) = root.Id Then
                    ' An empty body id makes the lookup return Nothing, so a page without a body
                    ' gets no content instead of an error.
                    page.Content = CType(Data.Objects.GetValueOrDefault(If(page.BodyId, "")), BodyContent)

                    If page.ContentStatus = "current" Then
                        ' A current page with no original version is the live page; a current page
                        ' that points to an original version is an older version of that page.
                        If String.IsNullOrEmpty(page.OriginalVersionId) Then
                            pages.Add(page)
                        Else
                            allHistory.Add(page)
                        End If

                    ElseIf page.ContentStatus = "draft" Then
                        allDrafts.Add(page)
                    ElseIf page.ContentStatus = "deleted" Then
                        allDeleted.Add(page)
                    Else
                        Throw New MimevelException($"unknown contentstatus {page.ContentStatus}")
                    End If
                End If
            Next

            Dim allSec As New List(Of clSecretItem)
            ' Only live pages become wiki pages; history and drafts are reached through them in
            ' ToLocatedContent.
            For Each page In pages
                ' Kept on the source Page object only; the clWikiPage draft is set separately
                ' inside ToLocatedContent.
                page.Draft = allDrafts.Where(Function(p) If(p.OriginalVersionId, "") = page.Id).FirstOrDefault

                Dim lp = ToLocatedContent(newWiki.Key, page)
                ' A page without a parent is the start page; a second parentless page aborts with
                ' "multiple roots", so exactly one top-level page is accepted.
                If String.IsNullOrEmpty(page.ParentId) Then
                    If newWiki.StartPage IsNot Nothing Then Throw New MimevelException("multiple roots")
                    newWiki.StartPage = lp
                End If
                newWiki.AddToIndex(lp)

                ' Thins out the history by age. Version 1 always forms its own group "first";
                ' versions older than three years group per year, those between one and three
                ' years per month, newer ones per day. Each group keeps only its latest version,
                ' which takes on all comments and contributors of the group; the survivors are
                ' then sorted by creation time. Example: versions 4 and 5 saved on the same day
                ' two years ago both get the key of that month, and only version 5 is kept.
                lp.History = lp.History.
                    GroupBy(Function(p)
                                ' Tested first, so the first version is never merged into a time
                                ' bucket, however old it is.
                                If p.VersionNo = 1 Then
                                    Return "first"
                                ElseIf p.Created < DateTime.Now.AddYears(-3) Then
                                    ' Created is dereferenced with .Value, so a history entry
                                    ' without a creation date cannot be grouped.
                                    Return p.Created.Value.Date.ToString("yyyy")
                                ElseIf p.Created < DateTime.Now.AddYears(-1) Then
                                    Return p.Created.Value.Date.ToString("yyyyMM")
                                Else
                                    Return p.Created.Value.Date.ToString("yyyyMMdd")
                                End If
                            End Function).
                    Select(Function(g)
                               ' The newest version of the group stands for it; its own comment
                               ' and contributor fields are overwritten below.
                               Dim act = g.OrderByDescending(Function(p) p.Created).First

                               ' Contributor lists are comma separated, so they are first joined
                               ' into one string and split again below to remove duplicates across
                               ' the group.
                               Dim allSum = String.Join(",", g.Where(Function(p) Not String.IsNullOrEmpty(p.VersionContributors)).Select(Function(p) p.VersionContributors))

                               ' Each non-empty comment keeps its version number in brackets, e.g.
                               ' "typo (4); new table (5)", so the merged entry still shows where
                               ' each comment came from.
                               act.VersionComment = String.Join("; ", g.Where(Function(p) Not String.IsNullOrEmpty(p.VersionComment)).
                                            Select(Function(p) $"{p.VersionComment} ({p.VersionNo})"))

                               ' Example: "anna,ben" and "ben,carl" give "anna,ben,carl"; empty
                               ' pieces from empty lists are dropped by RemoveEmptyEntries.
                               act.VersionContributors = String.Join(",", allSum.Split(","c, StringSplitOptions.RemoveEmptyEntries).Distinct)
                               Return act
                           End Function).
                    OrderBy(Function(p) p.Created).ToList

                ' Order matters: attachments run first and rewrite file and diagram references,
                ' then mentions, then secure macros, all on the same content strings of this page.
                PrepareAttachments(Datablock, dictZip, lp)
                PrepareMentions(Datablock, lp)
                newWiki.Secrets.AddRange(PrepareSecure(Datablock, lp))
            Next

            ' Called once every page has been added to the index, presumably so parent ids can be
            ' resolved against the complete set.
            newWiki.GetTree()
            Return newWiki
        End Function

        ''' <summary>
        ''' Rewrites user references in every content of the page, current, history and draft alike,
        ''' from the source user key to the user's name prefixed with a fixed domain. Users without
        ''' a name are left alone, so their references keep the source key.
        ''' </summary>
        Private Sub PrepareMentions(oDatablock As clDataBlock, cp As clWikiPage)
            'ri:userkey
            For Each user As ConfluenceUserImpl In allUsers
                Dim uname = user.Name
                If String.IsNullOrEmpty(uname) Then Continue For

                ' Exact text match including the attribute name and quotes, e.g.
                ' ri:userkey="abc123"; references written any other way are not rewritten.
                Dim confluenceSearch = $"ri:userkey=""{user.Key}"""
                Dim mimevelReplace = $"ri:userkey=""mimevel\{uname}"""

                For Each odcument In cp.GetAllContent
                    If Not odcument Is Nothing AndAlso
                        Not String.IsNullOrEmpty(odcument.Content) AndAlso
                        odcument.Content.Contains(confluenceSearch) Then
                        odcument.Content = odcument.Content.Replace(confluenceSearch, mimevelReplace)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Finds every secure macro in the page's contents, decrypts its PGP block once per macro
        ''' id, turns the payload into a clSecretUnlocked with its own ACL, and replaces the macro
        ''' in the content with a short stub that carries only the new secret's key and title.
        ''' Returns the distinct secrets, which ParseZipBackup adds to the space. Any failure while
        ''' handling one content is swallowed, so that content keeps its original text and the
        ''' remaining contents are still processed.
        ''' </summary>
        Private Function PrepareSecure(oDatablock As clDataBlock, cp As clWikiPage) As IEnumerable(Of clSecretUnlocked)
            Dim dictS As New Dictionary(Of String, clSecretUnlocked)

            For Each c In cp.GetAllContent
                If Not String.IsNullOrEmpty(c.Content) Then

                    Try

                        ' The content is parsed as XHTML only to locate the macros; the
                        ' replacement itself is a plain string replace on the stored text further
                        ' down.
                        Dim xmlDoc = clXHTMLReader.GetDocument(c.ContentAsXHTML)
                        For Each macro As XmlElement In xmlDoc.GetElementsByTagName("ac:structured-macro")
                            If macro.GetAttribute("ac:name") = "secure" Then
                                ' Rebuilds the macro's original text from the parsed element: the
                                ' namespace declaration added by the parser is removed, and
                                ' non-breaking spaces and German umlauts are turned back into
                                ' entities. The replace at the end only works if this string
                                ' equals the stored markup exactly; when it does not, the content
                                ' stays unchanged.
                                Dim macroText = macro.OuterXml.Replace(" xmlns:ac=""http://xhtml.com/ac""", ""). _
                                                                  Replace(ChrW(&HA0), "&nbsp;"). _
                                                                  Replace("ä", "&auml;"). _
                                                                  Replace("ö", "&ouml;"). _
                                                                  Replace("ü", "&uuml;"). _
                                                                  Replace("Ä", "&Auml;"). _
                                                                  Replace("Ö", "&Ouml;"). _
                                                                  Replace("Ü", "&Uuml;"). _
                                                                  Replace("ß", "&szlig;")


                                Dim macroId = macro.GetAttribute("ac:macro-id")
                                ' First throws when the macro has no title parameter; that error
                                ' lands in the outer catch, so the rest of that content is
                                ' skipped.
                                Dim macroTitle = macro.GetElementsByTagName("ac:parameter").Cast(Of XmlElement).Where(Function(e) e.GetAttribute("ac:name") = "title").First?.InnerText

                                Dim S As clSecretUnlocked = Nothing
                                ' The same macro id usually appears in the current text, the
                                ' history and the draft; reusing the secret keeps one secret per
                                ' macro and the same stub everywhere.
                                If dictS.ContainsKey(macroId) Then
                                    S = dictS(macroId)
                                Else

                                    ' Only the first rich-text body is searched for the encrypted
                                    ' block.
                                    Dim rich = macro.GetElementsByTagName("ac:rich-text-body")(0).OuterXml
                                    Dim startCrypto = rich.IndexOf("-----BEGIN PGP MESSAGE-----")
                                    Dim endCrypto = rich.IndexOf("-----END PGP MESSAGE-----")
                                    If startCrypto < 0 OrElse endCrypto < 0 Then Continue For
                                    ' 25 is the length of the end marker, so the cut keeps both
                                    ' markers, as the decryption expects an armored message.
                                    Dim crypto = rich.Substring(startCrypto, endCrypto - startCrypto + 25)
                                    ' Without a private key nothing can be decrypted, so the macro
                                    ' is skipped and keeps its original text.
                                    If String.IsNullOrEmpty(Me.SecurePrivateKey) Then Continue For
                                    Dim cryptoDecrypt = mimevel.crypto.clPGP.DecryptStringByPrivateKey(crypto, SecurePrivateKey, SecurePass)


                                    Try

                                        ' The decrypted text is expected to be JSON in the shape
                                        ' of ConfluenceSecret.
                                        Dim js = clSerializer.DeserializeJson(Of ConfluenceSecret)(cryptoDecrypt)

                                        ' A single-line payload wrapped in one paragraph is taken
                                        ' as a password and unwrapped: "<p>abc</p>" has length 10,
                                        ' so Substring(3, 3) yields "abc". Anything else,
                                        ' including multi-line text or a bare "<p></p>", is kept
                                        ' whole as a data secret.
                                        If js.Data.Length > 7 AndAlso
                                            js.Data.StartsWith("<p>") AndAlso
                                            js.Data.EndsWith("</p>") AndAlso
                                            Not js.Data.Contains(vbLf) Then
                                            S = clSecretUnlocked.FactorySecret(oDatablock, js.Data.Substring(3, js.Data.Length - 7))
                                            S.Secret.Type = clSecretItem.enType.Password
                                        Else
                                            S = clSecretUnlocked.FactorySecret(oDatablock, js.Data)
                                            S.Secret.Type = clSecretItem.enType.Data

                                        End If


                                        ' Every secret gets the rescue user as admin and reader,
                                        ' so it stays reachable independent of its owner.
                                        Dim acl As New clACL(Nothing)
                                        acl.AddRight("rescue", clACL.enAccess.admin)
                                        acl.AddRight("rescue", clACL.enAccess.read)
                                        ' ToLower runs on the result of ToUser, so an owner key
                                        ' with no matching user throws here and ends in the
                                        ' fallback below.
                                        Dim owner = ToUser(js.OwnerUserKey).ToLower

                                        ' Blacklist entries are compared with the lower-cased
                                        ' name, so they must be stored in lower case to match.
                                        If SecureACLBlacklist.Contains(owner) Then
                                            owner = mdGlobals.User.LogonUserID
                                        Else
                                            owner = MakeFullUserOrGroupNameWithDomain(owner)
                                        End If

                                        ' The owner receives all four rights; other users only
                                        ' receive read.
                                        acl.AddRight(owner, clACL.enAccess.admin)
                                        acl.AddRight(owner, clACL.enAccess.update)
                                        acl.AddRight(owner, clACL.enAccess.read)
                                        acl.AddRight(owner, clACL.enAccess.delete)

                                        For Each u In js.User
                                            ' Unknown user keys give Nothing and are skipped by
                                            ' the check below.
                                            u = ToUser(u)?.ToLower
                                            If Not String.IsNullOrEmpty(u) AndAlso
                                                Not SecureACLBlacklist.Contains(u) Then
                                                acl.AddRight(MakeFullUserOrGroupNameWithDomain(u), clACL.enAccess.read)
                                            End If

                                        Next

                                        ' Runs before the groups are added, so SecureACLUsers only
                                        ' gathers users (owner, rescue and readers), which
                                        ' ImportConfluence then checks for existing secrets.
                                        For Each user As String In acl.GetContainedUsers
                                            If Not SecureACLUsers.Contains(user) Then
                                                SecureACLUsers.Add(user)
                                            End If
                                        Next

                                        ' Group names are used as written, without lower-casing or
                                        ' user lookup, and get read access only.
                                        For Each Group In js.Group
                                            If Not String.IsNullOrEmpty(Group) AndAlso
                                                Not SecureACLBlacklist.Contains(Group) Then
                                                acl.AddRight(MakeFullUserOrGroupNameWithDomain(Group), clACL.enAccess.read)
                                            End If
                                        Next


                                        ' The ACL is stored in its serialized field form.
                                        S.Secret.Acl = acl.FieldValue
                                        S.Secret.CreatedBy = ToUser(js.OwnerUserKey)

                                    Catch ex As Exception
                                        ' Any failure after decryption (bad JSON, unknown owner,
                                        ' missing lists) still yields a secret: it keeps the
                                        ' decrypted text in Encrypted and is marked with a
                                        ' description so the failed import can be found later.
                                        S = clSecretUnlocked.FactorySecret(oDatablock, "")
                                        S.Secret.Encrypted = cryptoDecrypt
                                        S.Secret.Type = clSecretItem.enType.Data
                                        S.Secret.Description = "confluence import failed"

                                    End Try


                                    ' The source macro id is kept as ExtID, and the secret is
                                    ' cached under that id for later contents of the same page.
                                    S.Secret.ExtID = macroId
                                    S.Secret.Title = macroTitle
                                    dictS(macroId) = S
                                End If

                                ' Stub macro that keeps only the new secret key and the title; the
                                ' encrypted body is gone from the page text.
                                Dim pattern = $"<ac:structured-macro ac:name=""secure"" ac:macro-id=""{S.Secret.Key}""><ac:parameter ac:name=""title"">{S.Secret.Title}</ac:parameter></ac:structured-macro>"
                                Dim diff = c.Content.Length
                                c.Content = c.Content.Replace(macroText, pattern)
                            End If
                        Next

                    Catch ex As Exception
                        SilentlyIgnoreException(ex)
                    End Try
                End If
            Next
            ' One entry per distinct macro id found on this page.
            Return dictS.Values
        End Function

        ''' <summary>
        ''' Translates a source user key into the user's name property; gives Nothing when the key
        ''' is unknown or Nothing.
        ''' </summary>
        Private Function ToUser(ownerUserKey As String) As String
            Dim foundUser = allUsers.Where(Function(u) u.Key = ownerUserKey).FirstOrDefault
            Return foundUser?.GetPropertyValue("name")
        End Function

        ''' <summary>
        ''' Handles every attachment of the page whose bytes are in the zip. Diagram files
        ''' referenced by a diagram macro are embedded into the macro as Base64 and not archived.
        ''' All other files are written to archive storage, added to the page, and every ri:filename
        ''' reference in the page contents is given the new file key as ri:id. Attachments not found
        ''' in the zip are skipped without notice.
        ''' </summary>
        Private Sub PrepareAttachments(Datablock As clDataBlock, zipContents As Dictionary(Of String, Byte()), cp As clWikiPage)
            For Each attachment In allAttachments.Where(Function(a) a.ContainerContentId = cp.ExtID)
                Dim attachmentId = attachment.Id
                Dim version = attachment.Version

                ' Zip entries are looked up by the path attachments\container\id\version, so only
                ' the exact version named on the attachment object is imported.
                Dim zKey = $"attachments\{attachment.ContainerContentId}\{attachment.Id}\{attachment.Version}"
                If zipContents.ContainsKey(zKey) Then
                    Dim content = zipContents(zKey)

                    Dim oFile = New clFile(Datablock)
                    oFile.Designation = attachment.Title

                    Dim propIDs As String() = attachment.ContentPropertyIds.ToArray


                    ' The media type comes from the attachment's MEDIA_TYPE content property;
                    ' without one, DMSType stays unset and the file is treated as an ordinary
                    ' attachment.
                    Dim prop = allContentProperties.Where(Function(e) e.Id.IsAnyOf(propIDs)).Where(Function(e) e.Name = "MEDIA_TYPE").FirstOrDefault
                    If prop IsNot Nothing Then
                        oFile.DMSType = prop.StringValue
                    End If

                    Dim drawIOImport As Boolean = False

                    ' Diagram files are recognized by their media type, or as .bpmn files stored
                    ' as generic binary data.
                    If oFile.DMSType = "application/vnd.jgraph.mxfile" OrElse
                        (oFile.Designation.EndsWith(".bpmn") AndAlso
                         oFile.DMSType = "application/octet-stream") Then
                        Dim macroStart = $"<ac:parameter ac:name=""diagramName"">{oFile.Designation}</ac:parameter>"
                        ' For .bpmn files the macro names the diagram without the extension, so
                        ' the search text drops ".bpmn".
                        If oFile.DMSType = "application/octet-stream" Then macroStart = macroStart.Replace(".bpmn", "")

                        For Each oContent In cp.GetAllContent
                            If oContent IsNot Nothing AndAlso Not String.IsNullOrEmpty(oContent.Content) Then
                                Dim pos = oContent.Content.IndexOf(macroStart)
                                If pos > 0 Then
                                    ' The revision parameter only counts if it lies within 400
                                    ' characters of the diagram name, so it belongs to the same
                                    ' macro.
                                    Dim revStart = oContent.Content.IndexOf("<ac:parameter ac:name=""revision"">", pos)
                                    If revStart > 0 AndAlso revStart - pos < 400 Then
                                        ' 33 is the length of the revision parameter's opening
                                        ' tag; up to 5 characters are read and cut at the next
                                        ' "<", e.g. "12</a" gives "12". A different or empty
                                        ' revision means this macro refers to another version, so
                                        ' the content is skipped.
                                        Dim rev = oContent.Content.Substring(revStart + 33, 5).Split("<")(0)
                                        If String.IsNullOrEmpty(rev) OrElse
                                               version <> rev Then
                                            Continue For
                                        End If
                                    End If


                                    Dim valueB As String = System.Convert.ToBase64String(content)
                                    ' The whole file goes into the macro body as Base64, directly
                                    ' after the diagram name.
                                    Dim valure = $"<ac:parameter ac:name=""diagramName"">{oFile.Designation}</ac:parameter><ac:rich-text-body>{valueB}</ac:rich-text-body>"
                                    oContent.Content = oContent.Content.Replace(macroStart, valure)
                                    drawIOImport = True
                                End If
                            End If
                        Next
                        ' An embedded diagram is not stored as a file; a diagram that matched no
                        ' macro falls through and is archived like any other attachment.
                        If drawIOImport Then Continue For
                    End If


                    Dim ext = IO.Path.GetExtension(oFile.Designation)
                    oFile.FileSize = content.Length
                    ' ExtID combines attachment id and version, e.g. "123\2".
                    oFile.ExtID = $"{attachment.Id}\{attachment.Version}"

                    oFile.Target = cp.Identifier
                    oFile.Inbound = True
                    ' The bytes are written under a name built from the file and the extension of
                    ' its title, and the returned location becomes the archive path.
                    oFile.File = MakeArchivePath(clArchiveStorage.WriteAllBytes(oFile.GetFileName("", ext), content))
                    cp.Attachments.Add(oFile)

                    Dim fName = attachment.Title
                    ' Only references in exactly this form are extended; the file key is added so
                    ' later lookups can find the imported file.
                    Dim fPattern = $"ri:filename=""{fName}"""
                    Dim fReplace = $"ri:filename=""{fName}"" ri:id=""{oFile.Key}"""

                    For Each oContent In cp.GetAllContent
                        If oContent IsNot Nothing AndAlso Not String.IsNullOrEmpty(oContent.Content) Then
                            oContent.Content = oContent.Content.Replace(fPattern, fReplace)
                        End If
                    Next


                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the clWikiPage for a live page: ids via ToMimevelID, current content, ACL,
        ''' parent, history and draft. It must run after the page classification in ParseZipBackup,
        ''' because history and drafts are taken from allHistory and allDrafts.
        ''' </summary>
        Private Function ToLocatedContent(strSpace As String, page As Page) As clWikiPage
            Dim cp As New clWikiPage(Datablock)

            cp.Owner = xtbl.YP.Table.GetDefaultOwner()
            ' "Y1" and "Y2" keep page keys and content keys apart in dictIDs, so the same source
            ' id can map to both a page key and a content key.
            cp.Key = ToMimevelID(page.Id, "Y1")
            cp.ExtID = page.Id
            cp.SpaceID = strSpace
            cp.Current = ToContent(strSpace, page)

            If cp.Current Is Nothing Then ' empty page
                cp.Current = New clWikiContent(Datablock)
                cp.Current.Owner = xtbl.YC.Table.GetDefaultOwner()
                cp.Current.Key = xtbl.YC.Table.GetCounterValue(Datablock)
                cp.Current.PageID = cp.Key
                cp.Current.VersionNo = 1
                cp.Current.Title = "autogen " & cp.Key

            End If

            ' The page's version mirrors the version of its current content.
            cp.VersionNo = cp.Current.VersionNo
            cp.ACL = GetACL(page)
            ' Looks up the parent's source id in the same map, so parent and child agree on the
            ' parent's key whatever order they are processed in; no parent gives Nothing.
            cp.ParentID = ToMimevelID(page.ParentId, "Y1")

            ' History pages are linked by original version id; note this list is later thinned by
            ' the grouping in ParseZipBackup.
            cp.History = allHistory.Where(Function(p) p.OriginalVersionId = cp.ExtID).Select(Function(p) ToContent(strSpace, p)).ToList
            cp.Draft = allDrafts.Where(Function(p) p.OriginalVersionId = cp.ExtID).Select(Function(p) ToContent(strSpace, p)).FirstOrDefault
            ' Without a stored draft, the current page is converted again as draft. ToContent
            ' returns the same "Y2" key for the same page id, so the copy gets a fresh counter key
            ' here to avoid clashing with the current content, and version -1 marks it as a draft.
            If cp.Draft Is Nothing Then
                cp.Draft = ToContent(strSpace, page)
                cp.Draft.Key = xtbl.YC.Table.GetCounterValue(Datablock)
                cp.Draft.VersionComment = ""
                cp.Draft.VersionNo = -1
            End If

            ' Position from the export is converted to an optional integer for the sort order.
            cp.Sort = MakeIntNullable(page.Position)

            Return cp
        End Function

        ''' <summary>
        ''' Gives the generated key for a source id in the given table, creating it on first use
        ''' from that table's counter and returning the stored one afterwards. Example: "98304" with
        ''' "Y1" is stored under "98304.Y1". Empty ids give Nothing and use no counter value.
        ''' </summary>
        Private Function ToMimevelID(id As String, table As String) As String
            If String.IsNullOrEmpty(id) Then Return Nothing
            Dim key = id & "." & table
            If Not dictIDs.ContainsKey(key) Then
                dictIDs(key) = TableMap(table).GetCounterValue(Datablock)
            End If
            Return dictIDs(key)
        End Function

        ''' <summary>
        ''' Reverse lookup of ToMimevelID by a linear scan of dictIDs; returns the text before the
        ''' first dot of the stored key, or Nothing when no key of that table maps to the id.
        ''' </summary>
        Private Function FromMimevelID(id As String, table As String) As String
            If String.IsNullOrEmpty(id) Then Return Nothing

            For Each entry In dictIDs.Where(Function(kvp) kvp.Value = id)
                If entry.Key.EndsWith($".{table}") Then
                    Return entry.Key.Split(".")(0)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds a page ACL from its content permission sets, as "name:roles" pairs joined by
        ''' commas, with "r" for view and "u" for edit, e.g. "anna:ru,staff:r". A page without such
        ''' a collection gives Nothing; any other permission type aborts the import.
        ''' </summary>
        Private Function GetACL(page As Page) As String
            Dim ccs = page.GetCollection("contentPermissionSets")
            If ccs IsNot Nothing Then
                Dim dictRoles As New Dictionary(Of String, List(Of String))

                ' Each collection element points to a permission set by its first id.
                Dim setIDs = ccs.Elements.Select(Function(e) e.Ids.FirstOrDefault?.Value).ToArray
                For Each cps In allPermissionSets.Where(Function(p) p.Id.IsAnyOf(setIDs))
                    Dim permissionIds = cps.GetCollection("contentPermissions")?.Elements.Select(Function(e) e.Ids.FirstOrDefault?.Value).ToArray
                    For Each cp In allPermissions.Where(Function(p) p.Id.IsAnyOf(permissionIds))
                        Dim userId = cp.GetPropertyId("userSubject")
                        Dim userName As String
                        ' A permission either names a user (resolved to the user's name) or a
                        ' group by name.
                        If Not String.IsNullOrEmpty(userId) Then
                            Dim pageCreator = allUsers.Where(Function(u) u.Key = userId).FirstOrDefault
                            userName = pageCreator.GetPropertyValue("name")
                        Else
                            userName = cp.GetPropertyValue("groupName")
                        End If

                        If Not dictRoles.ContainsKey(userName) Then dictRoles(userName) = New List(Of String)

                        Dim role = cp.GetPropertyValue("type").ToLower
                        Select Case role
                            Case "view" : role = "r"
                            Case "edit" : role = "u"
                            Case Else
                                Throw New MimevelException($"unknown right {role}")
                        End Select
                        ' Duplicate roles from several permission sets for the same name are added
                        ' only once.
                        If Not dictRoles(userName).Contains(role) Then
                            dictRoles(userName).Add(role)
                        End If
                    Next
                Next
                Return String.Join(",", dictRoles.Select(Function(kvp) kvp.Key & ":" & String.Join("", kvp.Value)))
            End If
            Return Nothing

        End Function
        ''' <summary>
        ''' Same scheme for the space: view maps to r, edit to u, editspace to c, permission admin
        ''' to a, removepage to d, removing own content to the limited form "d(CREATED)". Rights
        ''' without a counterpart map to an empty string that adds no letter; unknown types abort
        ''' the import.
        ''' </summary>
        Private Function GetSpaceACL(page As Space) As String
            Dim ccs = page.GetCollection("permissions")
            If ccs IsNot Nothing Then
                Dim dictRoles As New Dictionary(Of String, List(Of String))

                Dim setIDs = ccs.Elements.Select(Function(e) e.Ids.FirstOrDefault?.Value).ToArray
                For Each cps In allSpacePermissions.Where(Function(p) p.Id.IsAnyOf(setIDs))
                    Dim userId = cps.GetPropertyId("userSubject")
                    Dim userName As String
                    If Not String.IsNullOrEmpty(userId) Then
                        Dim pageCreator = allUsers.Where(Function(u) u.Key = userId).FirstOrDefault
                        userName = pageCreator.GetPropertyValue("name")
                    Else
                        userName = cps.GetPropertyValue("group")
                    End If

                    If Not dictRoles.ContainsKey(userName) Then dictRoles(userName) = New List(Of String)

                    Dim role = cps.GetPropertyValue("type").ToLower
                    Select Case role
                        Case "view", "viewspace" : role = "r"
                        Case "edit" : role = "u"
                        Case "editspace" : role = "c"
                        Case "setspacepermissions", "setpagepermissions" : role = "a"
                        Case "removepage" : role = "d"
                        Case "removeowncontent" : role = "d(CREATED)"
                        Case "removecomment", "removeattachment", "removeblog", "removemail" : role = ""
                        Case "createattachment", "comment" : role = ""
                        Case "editblog", "exportspace" : role = ""

                        Case Else
                            Throw New MimevelException($"unknown right {role}")
                    End Select
                    ' Roles may repeat here; CleanACL removes duplicates when the string is built.
                    dictRoles(userName).Add(role)


                Next

                Return String.Join(",", dictRoles.Select(Function(kvp) kvp.Key & ":" & String.Join("", CleanACL(kvp.Value))))
            End If
            Return Nothing

        End Function

        ''' <summary>
        ''' When full delete "d" is present, the limited "d(CREATED)" is redundant and dropped; the
        ''' rest is made distinct and sorted. Example: r, u, "", d, d(CREATED), r gives "", d, r, u,
        ''' which joins to "dru".
        ''' </summary>
        Private Function CleanACL(value As List(Of String)) As String()
            If value.Contains("d(CREATED)") AndAlso value.Contains("d") Then value.Remove("d(CREATED)")
            Return value.Distinct.Order.ToArray
        End Function


        ''' <summary>
        ''' Converts one page version into a clWikiContent: title, content key, the page key it
        ''' belongs to, version, comment, body, author, contributors, date and tags.
        ''' </summary>
        Private Function ToContent(strSpace As String, page As Page) As clWikiContent
            Dim c As New clWikiContent(Datablock)
            c.Owner = xtbl.YC.Table.GetDefaultOwner()

            c.Title = page.Title
            c.Key = ToMimevelID(page.Id, "Y2")
            c.ExtID = page.Id
            ' History versions point to their original page, so they get that page's key; a live
            ' page uses its own id.
            c.PageID = ToMimevelID(Coalesce(page.OriginalVersionId, page.Id), "Y1")
            If page.ContentStatus = "draft" Then
                ' Drafts get the negative internal version, e.g. "4" gives -4, so draft numbers
                ' never mix with published ones.
                c.VersionNo = -MakeInt(page.HibernateVersion)
            Else
                c.VersionNo = MakeInt(page.Version)
            End If

            c.VersionComment = page.VersionComment
            c.Content = page.Content?.Body
            ' The last modifier is recorded as the author of this version.
            c.CreatedBy = allUsers.Where(Function(u) u.Key = page.LastModifierId).FirstOrDefault?.Name

            ' The author comes first, followed by every user who has a collaborator relation to
            ' this page; duplicates are removed before joining.
            Dim contributors As New List(Of String)
            contributors.Add(c.CreatedBy)
            For Each ContributorId In allUserRelations.Where(Function(r) r.RelationName = "collaborator" AndAlso r.TargetContentId = page.Id).Select(Function(r) r.CreatorId)
                contributors.Add(allUsers.Where(Function(u) u.Key = ContributorId).FirstOrDefault?.Name)
            Next
            c.VersionContributors = String.Join(",", contributors.Distinct)
            ' The creation date of this content is the page's last modification date.
            c.Created = MakeDate(page.LastModificationDate, Nothing)
            ' Labels are found through labelling records pointing to this page; label names are
            ' added as tags once each.
            Dim labelIds = allLabeling.Where(Function(l) l.LabelableId = page.Id).ToList.Select(Function(l) l.LabelID).ToArray
            If labelIds IsNot Nothing Then
                Dim labels = allLabels.Where(Function(l) l.Id.IsAnyOf(labelIds)).ToList.Select(Function(l) l.Name).Distinct
                c.Tags.AddRange(labels)
            End If

            Return c

        End Function


        ''' <summary>
        ''' Writes the page tree to the trace log, indenting four spaces per level. Children are
        ''' looked up by their first id and sorted by position (an empty position counts as 0) and
        ''' then by title.
        ''' </summary>
        Sub PrintPageTree(dictPages As Dictionary(Of String, Page), pages As List(Of Page), indent As Integer)
            Dim indentation As String = New String(" "c, indent * 4)
            For Each page In pages
                Dim content = page.Content?.Body
                Trace("ConfluenceImport", $"{indentation}- {page.Title} (ID: {page.Id}, Order: {page.Position})     {page.Draft?.Id}", "")
                If page.Children IsNot Nothing Then
                    Dim chlildren = page.Children.Select(Function(i) dictPages(i.Ids?.First.Value)).OrderBy(Function(a) Integer.Parse("0" & a?.Position)).ThenBy(Function(a) a.Title).ToList
                    PrintPageTree(dictPages, chlildren, indent + 1)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Keeps one serializer per type for the whole process. Serializers built with a custom
        ''' root attribute are not cached by the framework, so building one per object would
        ''' generate new serializer code for every object read.
        ''' </summary>
        Public Shared Function GetSerializer(type As Type) As XmlSerializer
            Static dictSerialisers As New Dictionary(Of Type, XmlSerializer)
            Dim Serializer As XmlSerializer = Nothing
            If Not dictSerialisers.TryGetValue(type, Serializer) Then
                ' Each object element in the export is named "object", so this root attribute lets
                ' the type-specific serializer read it directly.
                Serializer = New XmlSerializer(type, New XmlRootAttribute("object"))
                dictSerialisers(type) = Serializer
            End If
            Return Serializer
        End Function


        ''' <summary>
        ''' Root of the export; reading is done by hand because every child element is called
        ''' "object" and its class attribute decides the type.
        ''' </summary>
        <XmlRoot("hibernate-generic")>
        Public Class ConfluenceSpace
            Implements IXmlSerializable

            Public Property [DateTime] As String

            ''' <summary>
            ''' All objects by their first id; objects without one get a random GUID in ReadXml.
            ''' </summary>
            Public Property Objects As New Dictionary(Of String, HibernateObject)

            Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
                Return Nothing
            End Function

            ''' <summary>
            ''' Reads the optional datetime attribute, then each object child, deserializing it with
            ''' the serializer for the type named in its class attribute. Other child nodes are
            ''' skipped. An unknown class or a repeated id aborts the read.
            ''' </summary>
            Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
                ' Lies das datetime-Attribut aus
                If reader.MoveToAttribute("datetime") Then
                    Me.[DateTime] = reader.Value
                End If


                ' Moves back from the attribute to the element, which the empty check and
                ' ReadStartElement below require.
                reader.MoveToElement()


                ' Wenn das root-Element selbst leer ist, ist keine weitere Verarbeitung nötig
                If reader.IsEmptyElement Then
                    reader.ReadStartElement()
                    Return
                End If

                reader.ReadStartElement() ' root

                ' Durchlaufe die untergeordneten Knoten
                While reader.NodeType <> XmlNodeType.EndElement
                    ' Überprüfe, ob das aktuelle Element ein <object>-Element ist
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "object" Then
                        Dim objectClass As String = reader.GetAttribute("class")
                        Dim dataObject = CreateObjectByClass(objectClass)

                        If dataObject Is Nothing Then
                            Throw New MimevelException("Unknown object type: " & objectClass)
                        End If

                        ' Deserialize consumes the whole object element and leaves the reader on
                        ' the next node, which keeps the loop moving; the instance from
                        ' CreateObjectByClass only supplies the type.
                        dataObject = CType(GetSerializer(dataObject.GetType).Deserialize(reader), HibernateObject)

                        If String.IsNullOrEmpty(dataObject.Id) Then
                            ' Objects without an id still get a unique key, so they can be stored
                            ' without clashing.
                            dataObject.Ids.Add(New IdElement With {.Value = Guid.NewGuid.ToString()})
                        End If


                        If Objects.ContainsKey(dataObject.Id) Then
                            Throw New MimevelException("duplicate key")
                        End If

                        Objects.Add(dataObject.Id, dataObject)
                    Else
                        ' Überspringe andere Knoten, die keine <object>-Elemente sind
                        reader.Skip()
                    End If
                End While

                ' Abschließendes Lesen des root-Endelements
                reader.ReadEndElement()
            End Sub

            Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
                ' Not needed, because we only read from XML
                Throw New NotImplementedException("Serialization is not implemented.")
            End Sub

            ''' <summary>
            ''' Maps the class attribute to a model type; any class not listed gives Nothing, which
            ''' makes ReadXml fail on it.
            ''' </summary>
            Private Function CreateObjectByClass(className As String) As HibernateObject
                Select Case className
                    Case "User2ContentRelationEntity" : Return New User2ContentRelationEntity
                    Case "Page" : Return New Page
                    Case "ConfluenceUserImpl" : Return New ConfluenceUserImpl
                    Case "Space" : Return New Space
                    Case "SpacePermission" : Return New SpacePermission
                    Case "SpaceDescription" : Return New SpaceDescription
                    Case "BodyContent" : Return New BodyContent
                    Case "ContentProperty" : Return New ContentProperty
                    Case "LikeEntity" : Return New LikeEntity
                    Case "BlogPost" : Return New BlogPost
                    Case "PageTemplate" : Return New PageTemplate
                    Case "ConfluenceBandanaRecord" : Return New ConfluenceBandanaRecord
                    Case "Attachment" : Return New Attachment
                    Case "Label" : Return New Label
                    Case "Labelling" : Return New Labelling
                    Case "Notification" : Return New Notification
                    Case "Comment" : Return New Comment
                    Case "BucketPropertySetItem" : Return New BucketPropertySetItem
                    Case "OutgoingLink" : Return New OutgoingLink
                    Case "ContentPermissionSet" : Return New ContentPermissionSet
                    Case "ContentPermission" : Return New ContentPermission
                    Case "ContentPermissionsRecord" : Return New ContentPermissionsRecord

                    Case Else : Return Nothing
                End Select
            End Function

        End Class

        ''' <summary>
        ''' An id element: its name attribute and the id as element text.
        ''' </summary>
        Public Class IdElement
            <XmlAttribute("name")>
            Public Property Name As String

            <XmlText>
            Public Property Value As String
        End Class
        ''' <summary>
        ''' A property element: either a plain text value or, for references, one or more id
        ''' elements that point to another object.
        ''' </summary>
        Public Class PropertyElement
            <XmlAttribute("name")>
            Public Property Name As String

            <XmlAttribute("class")>
            Public Property [Class] As String

            <XmlAttribute("package")>
            Public Property [Package] As String

            <XmlAttribute("enum-class")>
            Public Property [EnumClass] As String

            <XmlElement("id")>
            Public Property Ids As List(Of IdElement)

            <XmlText>
            Public Property Value As String
        End Class
        ''' <summary>
        ''' A collection element that points to another object; Id gives the first id or Nothing.
        ''' </summary>
        Public Class ElementElement
            <XmlAttribute("class")>
            Public Property [Class] As String

            <XmlAttribute("package")>
            Public Property [Package] As String

            <XmlElement("id")>
            Public Property Ids As List(Of IdElement)


            Public ReadOnly Property Id As String
                Get
                    If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                        Return Ids(0).Value
                    End If
                    Return Nothing
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A named collection, such as children or bodyContents, holding references to other
        ''' objects.
        ''' </summary>
        Public Class CollectionElement
            <XmlAttribute("name")>
            Public Property Name As String

            <XmlAttribute("class")>
            Public Property [Class] As String

            <XmlElement("element")>
            Public Property Elements As List(Of ElementElement)
        End Class

        ''' <summary>
        ''' Holds the properties of a composite id; used by BucketPropertySetItem.
        ''' </summary>
        Public Class CompositeId
            <XmlElement("property")>
            Public Property Properties As List(Of PropertyElement)
        End Class



        ''' <summary>
        ''' Base of every exported object. The include list registers each subtype for XML
        ''' serialization; a new subtype also needs a Case in CreateObjectByClass.
        ''' </summary>
        <XmlInclude(GetType(User2ContentRelationEntity))>
        <XmlInclude(GetType(Page))>
        <XmlInclude(GetType(ConfluenceUserImpl))>
        <XmlInclude(GetType(Space))>
        <XmlInclude(GetType(SpacePermission))>
        <XmlInclude(GetType(SpaceDescription))>
        <XmlInclude(GetType(BodyContent))>
        <XmlInclude(GetType(ContentProperty))>
        <XmlInclude(GetType(Attachment))>
        <XmlInclude(GetType(Label))>
        <XmlInclude(GetType(Labelling))>
        <XmlInclude(GetType(Notification))>
        <XmlInclude(GetType(Comment))>
        <XmlInclude(GetType(PageTemplate))>
        <XmlInclude(GetType(BucketPropertySetItem))>
        <XmlInclude(GetType(BlogPost))>
        <XmlInclude(GetType(LikeEntity))>
        <XmlInclude(GetType(ConfluenceBandanaRecord))>
        <XmlInclude(GetType(OutgoingLink))>
        <XmlInclude(GetType(ContentPermissionSet))>
        <XmlInclude(GetType(ContentPermission))>
        <XmlInclude(GetType(ContentPermissionsRecord))>
        Public MustInherit Class HibernateObject

            <XmlAttribute("class")>
            Public Property [Class] As String

            <XmlAttribute("package")>
            Public Property [Package] As String

            ''' <summary>
            ''' All id elements of the object; only the first one is used as its key.
            ''' </summary>
            <XmlElement("id")>
            Public Property Ids As List(Of IdElement)

            <XmlIgnore>
            Public ReadOnly Property Id As String
                Get
                    If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                        Return Ids(0).Value
                    End If
                    Return Nothing
                End Get
            End Property

            <XmlElement("property")>
            Public Property Properties As List(Of PropertyElement)

            <XmlElement("collection")>
            Public Property Collections As List(Of CollectionElement)

            ''' <summary>
            ''' Text value of the first property with this name; Nothing when there is no such
            ''' property or no properties at all.
            ''' </summary>
            Public Function GetPropertyValue(propertyName As String) As String
                If Me.Properties Is Nothing Then Return Nothing
                For Each prop In Me.Properties
                    If prop.Name = propertyName Then
                        Return prop.Value
                    End If
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' For reference properties: the first id of the first property with this name, e.g.
            ''' the id of the parent page. Nothing when the property or its ids are missing.
            ''' </summary>
            Public Function GetPropertyId(propertyName As String) As String
                If Me.Properties Is Nothing Then Return Nothing
                For Each prop In Me.Properties
                    If prop.Name = propertyName Then
                        Return prop.Ids?.First?.Value
                    End If
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' First collection with this name, or Nothing.
            ''' </summary>
            Public Function GetCollection(name As String) As CollectionElement
                If Me.Collections IsNot Nothing Then
                    For Each col In Me.Collections
                        If col.Name = name Then Return col
                    Next
                End If
                Return Nothing
            End Function
        End Class

        ''' <summary>
        ''' Relation between a user and a content object; ToContent uses the collaborator relations
        ''' to list contributors.
        ''' </summary>
        <XmlType(TypeName:="User2ContentRelationEntity")>
        Public Class User2ContentRelationEntity
            Inherits HibernateObject

            <XmlIgnore>
            Public ReadOnly Property RelationName As String
                Get
                    Return GetPropertyValue("relationName")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property TargetType As String
                Get
                    Return GetPropertyValue("targetType")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property TargetContentId As String
                Get
                    Return GetPropertyId("targetContent")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreatorId As String
                Get
                    Return GetPropertyId("creator")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A page in any state; ParseZipBackup attaches Content and uses the property readers below
        ''' for sorting and conversion.
        ''' </summary>
        <XmlType(TypeName:="Page")>
        Public Class Page
            Inherits HibernateObject

            <XmlIgnore>
            Public ReadOnly Property HibernateVersion As String
                Get
                    Return GetPropertyValue("hibernateVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Title As String
                Get
                    Return GetPropertyValue("title")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerTitle As String
                Get
                    Return GetPropertyValue("lowerTitle")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Version As String
                Get
                    Return GetPropertyValue("version")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            ''' <summary>
            ''' Set on older versions and on drafts, pointing to the live page they belong to; empty
            ''' on the live page itself.
            ''' </summary>
            <XmlIgnore>
            Public ReadOnly Property OriginalVersionId As String
                Get
                    Return GetPropertyId("originalVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ParentId As String
                Get
                    Return GetPropertyId("parent")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property VersionComment As String
                Get
                    Return GetPropertyValue("versionComment")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ContentStatus As String
                Get
                    Return GetPropertyValue("contentStatus")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Position As String
                Get
                    Return GetPropertyValue("position")
                End Get
            End Property
            ''' <summary>
            ''' Filled by ParseZipBackup, not by deserialization.
            ''' </summary>
            <XmlIgnore>
            Public Property Draft As Page
            <XmlIgnore>
            Public Property Content As BodyContent
            <XmlIgnore>
            Public ReadOnly Property HistoricalVersions As List(Of ElementElement)
                Get
                    Dim coll = GetCollection("historicalVersions")
                    If coll Is Nothing Then
                        Return Nothing
                    Else
                        Return coll.Elements
                    End If
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Children As List(Of ElementElement)
                Get
                    Dim coll = GetCollection("children")
                    If coll Is Nothing Then
                        Return Nothing
                    Else
                        Return coll.Elements
                    End If
                End Get
            End Property

            ''' <summary>
            ''' The id of the page's body content object. Throws when the first body reference
            ''' carries several ids, and gives Nothing when there is no body collection.
            ''' </summary>
            <XmlIgnore>
            Public ReadOnly Property BodyId As String
                Get
                    Dim coll = GetCollection("bodyContents")
                    Dim ids = coll?.Elements?.FirstOrDefault?.Ids
                    If ids IsNot Nothing AndAlso ids.Count > 1 Then Throw New MimevelException("multiple bodies")
                    If ids Is Nothing Then Return Nothing
                    Return ids?.FirstOrDefault?.Value
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreatorId As String
                Get
                    Return GetPropertyId("creator")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModifierId As String
                Get
                    Return GetPropertyId("lastModifier")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property SpaceId As String
                Get
                    Return GetPropertyId("space")
                End Get
            End Property
        End Class


        ''' <summary>
        ''' A user; Key is the first id, which mentions, permissions and relations refer to.
        ''' </summary>
        <XmlType(TypeName:="ConfluenceUserImpl")>
        Public Class ConfluenceUserImpl
            Inherits HibernateObject

            <XmlIgnore>
            Public ReadOnly Property Key As String
                Get
                    If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                        Return Ids(0).Value
                    End If
                    Return Nothing
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Name As String
                Get
                    Return GetPropertyValue("name")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerName As String
                Get
                    Return GetPropertyValue("lowerName")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Email As String
                Get
                    Return GetPropertyValue("email")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A wiki space; the first one in the export becomes the import root.
        ''' </summary>
        <XmlType(TypeName:="Space")>
        Public Class Space
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property Name As String
                Get
                    Return GetPropertyValue("name")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Key As String
                Get
                    Return GetPropertyValue("key")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerKey As String
                Get
                    Return GetPropertyValue("lowerKey")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property SpaceType As String
                Get
                    Return GetPropertyValue("spaceType")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property SpaceStatus As String
                Get
                    Return GetPropertyValue("spaceStatus")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreatorId As String
                Get
                    Return GetPropertyId("creator")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A single space right for a user or group, turned into a role letter by GetSpaceACL.
        ''' </summary>
        <XmlType(TypeName:="SpacePermission")>
        Public Class SpacePermission
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property Type As String
                Get
                    Return GetPropertyValue("type")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Group As String
                Get
                    Return GetPropertyValue("group")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property AllUsersSubject As String
                Get
                    Return GetPropertyValue("allUsersSubject")
                End Get
            End Property
            ''' <summary>
            ''' Read as a text value, unlike the creator references of the other types, which are
            ''' read as ids.
            ''' </summary>
            <XmlIgnore>
            Public ReadOnly Property CreatorId As String
                Get
                    Return GetPropertyValue("creator")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The space description; ParseZipBackup follows its body id to the description text.
        ''' </summary>
        <XmlType(TypeName:="SpaceDescription")>
        Public Class SpaceDescription
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property HibernateVersion As String
                Get
                    Return GetPropertyValue("hibernateVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Title As String
                Get
                    Return GetPropertyValue("title")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerTitle As String
                Get
                    Return GetPropertyValue("lowerTitle")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Version As String
                Get
                    Return GetPropertyValue("version")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property VersionComment As String
                Get
                    Return GetPropertyValue("versionComment")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ContentStatus As String
                Get
                    Return GetPropertyValue("contentStatus")
                End Get
            End Property

            Public ReadOnly Property BodyId As String
                Get
                    Dim coll = GetCollection("bodyContents")
                    Dim ids = coll?.Elements?.FirstOrDefault?.Ids
                    If ids IsNot Nothing AndAlso ids.Count > 1 Then Throw New MimevelException("multiple bodies")
                    If ids Is Nothing Then Return Nothing
                    Return ids?.FirstOrDefault?.Value
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A text body; Body holds the raw storage markup used as page content.
        ''' </summary>
        <XmlType(TypeName:="BodyContent")>
        Public Class BodyContent
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property Body As String
                Get
                    Return GetPropertyValue("body")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property BodyType As String
                Get
                    Return GetPropertyValue("bodyType")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A key/value property of content; PrepareAttachments reads MEDIA_TYPE from it.
        ''' </summary>
        <XmlType(TypeName:="ContentProperty")>
        Public Class ContentProperty
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property Name As String
                Get
                    Return GetPropertyValue("name")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property StringValue As String
                Get
                    Return GetPropertyValue("stringValue")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LongValue As String
                Get
                    Return GetPropertyValue("longValue")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property DateValue As String
                Get
                    Return GetPropertyValue("dateValue")
                End Get
            End Property
        End Class

        <XmlType(TypeName:="BlogPost")>
        Public Class BlogPost
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property HibernateVersion As String
                Get
                    Return GetPropertyValue("hibernateVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Title As String
                Get
                    Return GetPropertyValue("title")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerTitle As String
                Get
                    Return GetPropertyValue("lowerTitle")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Version As String
                Get
                    Return GetPropertyValue("version")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property VersionComment As String
                Get
                    Return GetPropertyValue("versionComment")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ContentStatus As String
                Get
                    Return GetPropertyValue("contentStatus")
                End Get
            End Property
        End Class

        <XmlType(TypeName:="LikeEntity")>
        Public Class LikeEntity
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
        End Class

        <XmlType(TypeName:="ConfluenceBandanaRecord")>
        Public Class ConfluenceBandanaRecord
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property Context As String
                Get
                    Return GetPropertyValue("context")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Key As String
                Get
                    Return GetPropertyValue("key")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Value As String
                Get
                    Return GetPropertyValue("value")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A file attached to a page; its container id links it to the page and its id and version
        ''' locate its bytes in the zip.
        ''' </summary>
        <XmlType(TypeName:="Attachment")>
        Public Class Attachment
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property HibernateVersion As String
                Get
                    Return GetPropertyValue("hibernateVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Title As String
                Get
                    Return GetPropertyValue("title")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerTitle As String
                Get
                    Return GetPropertyValue("lowerTitle")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Version As String
                Get
                    Return GetPropertyValue("version")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property VersionComment As String
                Get
                    Return GetPropertyValue("versionComment")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ContentStatus As String
                Get
                    Return GetPropertyValue("contentStatus")
                End Get
            End Property

            <XmlIgnore>
            Friend ReadOnly Property ContainerContentId As String
                Get
                    Return GetPropertyId("containerContent")
                End Get
            End Property

            ''' <summary>
            ''' Ids of the attachment's content properties, or Nothing when it has no such
            ''' collection.
            ''' </summary>
            Friend Function ContentPropertyIds() As List(Of String)
                Dim coll = GetCollection("contentProperties")
                Dim r As List(Of String)
                If coll Is Nothing Then
                    r = Nothing
                Else
                    r = coll.Elements.Select(Function(e) e.Id).ToList
                End If

                Return r
            End Function


        End Class

        <XmlType(TypeName:="Label")>
        Public Class Label
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property Name As String
                Get
                    Return GetPropertyValue("name")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property [Namespace] As String
                Get
                    Return GetPropertyValue("namespace")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Link between a label and a labelled object; the labelled id is read as a text value, the
        ''' label as a reference id.
        ''' </summary>
        <XmlType(TypeName:="Labelling")>
        Public Class Labelling
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property LabelableId As String
                Get
                    Return GetPropertyValue("labelableId")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LabelableType As String
                Get
                    Return GetPropertyValue("labelableType")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LabelID As String
                Get
                    Dim val = GetPropertyId("label")
                    If val IsNot Nothing Then Return val
                    Return Nothing
                End Get
            End Property
        End Class

        <XmlType(TypeName:="Notification")>
        Public Class Notification
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            ''' <summary>
            ''' Flags parse "true" or "false" in any casing; a missing or other value counts as
            ''' False.
            ''' </summary>
            <XmlIgnore>
            Public ReadOnly Property Digest As Boolean
                Get
                    Dim result As Boolean
                    If Boolean.TryParse(GetPropertyValue("digest"), result) Then
                        Return result
                    End If
                    Return False
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Network As Boolean
                Get
                    Dim result As Boolean
                    If Boolean.TryParse(GetPropertyValue("network"), result) Then
                        Return result
                    End If
                    Return False
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Type As String
                Get
                    Return GetPropertyValue("type")
                End Get
            End Property
        End Class

        <XmlType(TypeName:="Comment")>
        Public Class Comment
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property HibernateVersion As String
                Get
                    Return GetPropertyValue("hibernateVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Title As String
                Get
                    Return GetPropertyValue("title")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LowerTitle As String
                Get
                    Return GetPropertyValue("lowerTitle")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ContentStatus As String
                Get
                    Return GetPropertyValue("contentStatus")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property VersionComment As String
                Get
                    Return GetPropertyValue("versionComment")
                End Get
            End Property
        End Class

        <XmlType(TypeName:="OutgoingLink")>
        Public Class OutgoingLink
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property LinkId As String
                Get
                    If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                        Return Ids(0).Value
                    End If
                    Return Nothing
                End Get
            End Property
        End Class

        <XmlType(TypeName:="ContentPermissionSet")>
        Public Class ContentPermissionSet
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property PermissionSetId As String
                Get
                    If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                        Return Ids(0).Value
                    End If
                    Return Nothing
                End Get
            End Property
        End Class

        <XmlType(TypeName:="ContentPermission")>
        Public Class ContentPermission
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property PermissionId As String
                Get
                    If Ids IsNot Nothing AndAlso Ids.Count > 0 Then
                        Return Ids(0).Value
                    End If
                    Return Nothing
                End Get
            End Property
        End Class

        <XmlType(TypeName:="ContentPermissionsRecord")>
        Public Class ContentPermissionsRecord
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
        End Class

        <XmlType(TypeName:="PageTemplate")>
        Public Class PageTemplate
            Inherits HibernateObject
            <XmlIgnore>
            Public ReadOnly Property HibernateVersion As String
                Get
                    Return GetPropertyValue("hibernateVersion")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Name As String
                Get
                    Return GetPropertyValue("name")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Description As String
                Get
                    Return GetPropertyValue("description")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property PluginKey As String
                Get
                    Return GetPropertyValue("pluginKey")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ModuleKey As String
                Get
                    Return GetPropertyValue("moduleKey")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ReferencingPluginKey As String
                Get
                    Return GetPropertyValue("referencingPluginKey")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property ReferencingModuleKey As String
                Get
                    Return GetPropertyValue("referencingModuleKey")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Content As String
                Get
                    Return GetPropertyValue("content")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property Version As String
                Get
                    Return GetPropertyValue("version")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property CreationDate As String
                Get
                    Return GetPropertyValue("creationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property LastModificationDate As String
                Get
                    Return GetPropertyValue("lastModificationDate")
                End Get
            End Property
            <XmlIgnore>
            Public ReadOnly Property BodyType As String
                Get
                    Return GetPropertyValue("bodyType")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Object identified by a composite id rather than a plain id; the three properties read
        ''' entityName, entityId and key from it.
        ''' </summary>
        <XmlType(TypeName:="BucketPropertySetItem")>
        Public Class BucketPropertySetItem
            Inherits HibernateObject

            <XmlElement("composite-id")>
            Public Property CompositeId As CompositeId

            Public ReadOnly Property EntityName As String
                Get
                    If Me.CompositeId?.Properties IsNot Nothing Then
                        For Each prop In Me.CompositeId.Properties
                            If prop.Name = "entityName" Then
                                Return prop.Value
                            End If
                        Next
                    End If
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property EntityId As String
                Get
                    If Me.CompositeId?.Properties IsNot Nothing Then
                        For Each prop In Me.CompositeId.Properties
                            If prop.Name = "entityId" Then
                                Return prop.Value
                            End If
                        Next
                    End If
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property BucketKey As String
                Get
                    If Me.CompositeId?.Properties IsNot Nothing Then
                        For Each prop In Me.CompositeId.Properties
                            If prop.Name = "key" Then
                                Return prop.Value
                            End If
                        Next
                    End If
                    Return Nothing
                End Get
            End Property

        End Class
        ''' <summary>
        ''' Shape of the decrypted secure macro payload: the secret text in Data, reader users and
        ''' groups by key and name, and the owner's user key.
        ''' </summary>
        Public Class ConfluenceSecret
            Public Property Id As String
            Public Property Data As String
            Public Property User As List(Of String)
            Public Property Group As List(Of String)
            Public Property OwnerUserKey As String

        End Class


    End Class

End Class

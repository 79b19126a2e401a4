' Keeps a fixed catalogue of the files the installation depends on, each with the version it must
' have, and checks installed or staged copies against that catalogue. FileDependencies builds a
' list of tFile entries, optionally limited to files that already exist under the application
' folder. CompareVersions resolves each entry to a concrete path in either the installation or the
' configured update directory, records that path in CheckFile and flags entries whose reported
' version is below the required one. UpdateSystem runs that comparison against the installation
' and passes every flagged entry to UpdateFile, while CheckUp2Date only reports whether nothing
' was flagged. The tFile objects are the shared state: CompareVersions writes CheckFile and
' NeedDownload and the update loop reads them afterwards, so the comparison must run first.
Imports System.IO

''' <summary>
''' Prüft ob alle notwendigen Dateien in der notwendigen Version vorhanden sind
''' </summary>
Public Module mdFileDependencies


    ''' <summary>
    ''' Selects the directory CompareVersions resolves each entry against. enInstallation uses the
    ''' entry's own Path after FixPath; enUpdateDir ignores Path and uses the update path from the
    ''' global settings. Any other value matches neither Case branch there, so the path object for
    ''' that entry is never split up before BuildUp is read.
    ''' </summary>
    Public Enum enLocation
        enInstallation
        ''' <summary>
        ''' Every entry is looked up under this one directory by its bare file name, whatever
        ''' subfolder its Path names.
        ''' </summary>
        enUpdateDir
    End Enum


    ''' <summary>
    ''' One required file: its name, its directory as written in the catalogue and its required
    ''' version, plus the results of a comparison (CheckFile, NeedDownload and the Status text
    ''' derived from the flag). Every entry built in FileDependencies uses the three-argument
    ''' constructor, so each starts with NeedDownload False and Status "Version ok".
    ''' </summary>
    Public Class tFile
        ''' <summary>
        ''' Backing field for NeedDownload, kept separate so the setter can derive Status on each
        ''' write. It is initialised False here and set False again through the property in the
        ''' constructor.
        ''' </summary>
        Private mbNeedDownload As Boolean = False

        ''' <summary>
        ''' Stores the three values unchanged. None of them is checked for Nothing or emptiness, so
        ''' an empty Version or FileName goes straight into the comparison and into the download
        ''' names built below.
        ''' </summary>
        Public Sub New(ByVal strFilename As String, strPath As String, strVersion As String)
            FileName = strFilename
            Path = strPath
            Version = strVersion
            ' Goes through the property rather than the field so that Status is filled as well;
            ' writing mbNeedDownload directly would leave Status as Nothing until some later
            ' assignment to NeedDownload.
            NeedDownload = False
        End Sub

        ''' <summary>
        ''' Writable from outside and the only place Status is derived. CompareVersions only ever
        ''' sets it to True, so once an entry has been flagged it stays flagged through any further
        ''' comparison unless a caller resets it to False.
        ''' </summary>
        Public Property NeedDownload As Boolean
            Get
                ' Inside a VB Get block, assigning to the property's own name sets the return
                ' value; this returns the backing field unchanged.
                NeedDownload = mbNeedDownload
            End Get
            Set(value As Boolean)
                mbNeedDownload = value
                ' Status follows the flag on every write, including repeated writes of the same
                ' value: True gives "Update nötig...", False gives "Version ok". Status is a plain
                ' auto-property, so a direct assignment to it can later disagree with the flag.
                If mbNeedDownload Then
                    Status = "Update nötig..."
                Else
                    Status = "Version ok"
                End If
            End Set
        End Property
        Public Property FileName As String
        ''' <summary>
        ''' Directory as written in the catalogue, with the %Application% placeholder still in it.
        ''' FixPath is applied at each point of use rather than once here, so the stored value stays
        ''' in its unresolved form and every user must resolve it.
        ''' </summary>
        Public Property Path As String
        ''' <summary>
        ''' Required version as the literal string from the catalogue. CompareVersions compares the
        ''' value reported for the file on disk against this string with the &lt; operator, and only
        ''' a lower reported value flags the entry.
        ''' </summary>
        Public Property Version As String

        ''' <summary>
        ''' Joins the resolved directory and the file name without adding a separator, so the result
        ''' depends on Path ending in one, as every "%Application%\..." entry in FileDependencies
        ''' does. CompareVersions does not call this; it assembles its own path with an explicit
        ''' separator.
        ''' </summary>
        Public Function GetTargetFileName() As String
            Return FixPath(Path) & FileName
        End Function

        ''' <summary>
        ''' Name of the archive on the download side: file name, "#", version, "#", then ".zip".
        ''' Example: FileName "checkVaSt.zip" with Version "2025.43.2004" gives
        ''' "checkVaSt.zip#2025.43.2004#.zip", so an entry that is already a zip still gets a second
        ''' ".zip" appended.
        ''' </summary>
        Public Function GetDownloadFileName() As String
            Return FileName & "#" & Version & "#.zip"
        End Function

        ''' <summary>
        ''' Human-readable state text. In this module only the NeedDownload setter writes it, so
        ''' after construction it holds one of the two German messages unless another caller assigns
        ''' it.
        ''' </summary>
        Public Property Status As String

        ''' <summary>
        ''' Full path CompareVersions actually examined for this entry, as rebuilt by
        ''' clFileName.BuildUp. It is Nothing until CompareVersions has run and reflects the
        ''' location of the latest call, so after an enUpdateDir comparison it points into the
        ''' update directory. UpdateSystem passes it to UpdateFile as the target.
        ''' </summary>
        Public Property CheckFile As String

        ''' <summary>
        ''' Builds the download address from a base URL and GetDownloadFileName. TrimEnd removes
        ''' every trailing "/" before exactly one is added, so a base of "files/" or "files//" both
        ''' give "files/checkVaSt.zip#2025.43.2004#.zip". A base of Nothing throws as soon as
        ''' TrimEnd is called.
        ''' </summary>
        Public Function GetDownloadURL(ByVal strBaseURL As String) As String
            Return strBaseURL.TrimEnd("/"c) + "/" + GetDownloadFileName()
        End Function

    End Class


    ''' <summary>
    ''' Liefert alle zu checkenden Dateien mit ihrer Version
    ''' </summary>
    Public Function FileDependencies(Optional bOnlyExistingFiles As Boolean = True) As List(Of tFile)
        ' Builds a fresh list on every call, so callers get new tFile objects with NeedDownload
        ' False and CheckFile Nothing; flags from one comparison never carry into the next list.
        ' The first entry is added without any existence test, so even with bOnlyExistingFiles
        ' True the list is never empty and the support executable is always compared.
        Dim vFiles As New List(Of tFile)

        ' die mimevelFernwartung
        vFiles.Add(New tFile("mimevelFernwartung.exe", "%Application%\support\", "6.02.3000"))

        ' From here on each entry follows one pattern. With bOnlyExistingFiles False the OrElse
        ' short-circuits and the entry is added without touching the disk; with True it is added
        ' only when the named file already exists under the resolved application folder. The
        ' default call therefore checks only what is present, while False returns the complete
        ' catalogue.
        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\FinTsTools.zip")) Then
            ' The existence test and the entry use the same name, and the file sits directly in
            ' the application folder, unlike the first entry, which lives in the support
            ' subfolder. Adding a dependency means copying such a pair and keeping both names
            ' identical; otherwise the entry is skipped or included because of a different file.
            vFiles.Add(New tFile("FinTsTools.zip", "%Application%\", "10.0.0.7204"))
        End If

        ' Exception to the pattern: the existence test looks for EbicsCmd.exe, but the entry added
        ' is EbicsTools.zip. The archive is therefore compared whenever the executable is present,
        ' whether or not the zip itself is there.
        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\EbicsCmd.exe")) Then
            vFiles.Add(New tFile("EbicsTools.zip", "%Application%\", "3.2.0.8279"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\eric_base.zip")) Then
            ' Version strings differ between entries, for example "2025.43.2006" here and
            ' "2025.43.2004" on most entries below. There is no shared constant, so each
            ' requirement is edited on its own line.
            vFiles.Add(New tFile("eric_base.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2015.zip")) Then
            ' Suffix-numbered families like this one get one entry per suffix, each with its own
            ' test. A new suffix needs a new pair of lines rather than a change to an existing
            ' entry, and removing one leaves the others untouched.
            vFiles.Add(New tFile("check34a_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2016.zip")) Then
            vFiles.Add(New tFile("check34a_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2017.zip")) Then
            vFiles.Add(New tFile("check34a_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2018.zip")) Then
            vFiles.Add(New tFile("check34a_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2019.zip")) Then
            ' With the default True, each test is one file-system lookup made every time the list
            ' is built. CheckUp2Date(lLoc) and the parameterless UpdateSystem each build a new
            ' list, so these lookups repeat on every call to them.
            vFiles.Add(New tFile("check34a_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2020.zip")) Then
            vFiles.Add(New tFile("check34a_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2021.zip")) Then
            vFiles.Add(New tFile("check34a_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2022.zip")) Then
            vFiles.Add(New tFile("check34a_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2023.zip")) Then
            vFiles.Add(New tFile("check34a_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2024.zip")) Then
            vFiles.Add(New tFile("check34a_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\check34a_2025.zip")) Then
            vFiles.Add(New tFile("check34a_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkAussensteuer.zip")) Then
            vFiles.Add(New tFile("checkAussensteuer.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBauleistungStAb.zip")) Then
            vFiles.Add(New tFile("checkBauleistungStAb.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_5_0.zip")) Then
            ' Every entry of this family requires the same version string, yet each variant is
            ' still tested and added separately: variants that are absent stay out of the default
            ' list, and present ones are compared one by one.
            vFiles.Add(New tFile("checkBilanz_5_0.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_5_1.zip")) Then
            vFiles.Add(New tFile("checkBilanz_5_1.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_5_2.zip")) Then
            vFiles.Add(New tFile("checkBilanz_5_2.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_5_3.zip")) Then
            vFiles.Add(New tFile("checkBilanz_5_3.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_5_4.zip")) Then
            vFiles.Add(New tFile("checkBilanz_5_4.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_0.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_0.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_1.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_1.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_2.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_2.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_3.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_3.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_4.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_4.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_5.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_5.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_6.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_6.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_7.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_7.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_8.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_8.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkBilanz_6_9.zip")) Then
            vFiles.Add(New tFile("checkBilanz_6_9.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkDIVA.zip")) Then
            vFiles.Add(New tFile("checkDIVA.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEinspruch.zip")) Then
            vFiles.Add(New tFile("checkEinspruch.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterBereitstellung.zip")) Then
            ' Presence alone decides inclusion: the test receives one complete file name, and the
            ' file's version is not looked at until CompareVersions runs on the returned list.
            vFiles.Add(New tFile("checkElsterBereitstellung.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterDatenabholung.zip")) Then
            vFiles.Add(New tFile("checkElsterDatenabholung.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterExtern.zip")) Then
            vFiles.Add(New tFile("checkElsterExtern.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterFSE_2023.zip")) Then
            ' This family has only two members; there is no loop over a range, so the set of
            ' suffixes is exactly what is written here.
            vFiles.Add(New tFile("checkElsterFSE_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterFSE_2024.zip")) Then
            vFiles.Add(New tFile("checkElsterFSE_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterKMV.zip")) Then
            vFiles.Add(New tFile("checkElsterKMV.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterKontoabfrage_6.zip")) Then
            vFiles.Add(New tFile("checkElsterKontoabfrage_6.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterLavendel.zip")) Then
            vFiles.Add(New tFile("checkElsterLavendel.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterLohn.zip")) Then
            vFiles.Add(New tFile("checkElsterLohn.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterLohn2.zip")) Then
            vFiles.Add(New tFile("checkElsterLohn2.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkElsterNachricht.zip")) Then
            ' Requires "2025.43.2006" while the neighbouring entries require "2025.43.2004";
            ' requirements are set per entry, not per family.
            vFiles.Add(New tFile("checkElsterNachricht.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkErbschaftsteuer.zip")) Then
            vFiles.Add(New tFile("checkErbschaftsteuer.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2015.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2016.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2017.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2018.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2019.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2020.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2021.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2022.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2023.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEStbeschraenkt_2024.zip")) Then
            vFiles.Add(New tFile("checkEStbeschraenkt_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2015.zip")) Then
            vFiles.Add(New tFile("checkESt_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2016.zip")) Then
            vFiles.Add(New tFile("checkESt_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2017.zip")) Then
            vFiles.Add(New tFile("checkESt_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2018.zip")) Then
            vFiles.Add(New tFile("checkESt_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2019.zip")) Then
            vFiles.Add(New tFile("checkESt_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2020.zip")) Then
            vFiles.Add(New tFile("checkESt_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2021.zip")) Then
            vFiles.Add(New tFile("checkESt_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2022.zip")) Then
            vFiles.Add(New tFile("checkESt_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2023.zip")) Then
            vFiles.Add(New tFile("checkESt_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2024.zip")) Then
            vFiles.Add(New tFile("checkESt_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkESt_2025.zip")) Then
            ' Unlike the earlier entries of this family, which require "2025.43.2004", this one
            ' requires "2025.43.2006".
            vFiles.Add(New tFile("checkESt_2025.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2015.zip")) Then
            vFiles.Add(New tFile("checkEUER_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2016.zip")) Then
            vFiles.Add(New tFile("checkEUER_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2017.zip")) Then
            vFiles.Add(New tFile("checkEUER_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2018.zip")) Then
            vFiles.Add(New tFile("checkEUER_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2019.zip")) Then
            vFiles.Add(New tFile("checkEUER_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2020.zip")) Then
            vFiles.Add(New tFile("checkEUER_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2021.zip")) Then
            vFiles.Add(New tFile("checkEUER_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2022.zip")) Then
            vFiles.Add(New tFile("checkEUER_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2023.zip")) Then
            vFiles.Add(New tFile("checkEUER_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2024.zip")) Then
            vFiles.Add(New tFile("checkEUER_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkEUER_2025.zip")) Then
            vFiles.Add(New tFile("checkEUER_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2015.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2016.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2017.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2018.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2019.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2020.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2021.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2022.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2023.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_90_2024.zip")) Then
            vFiles.Add(New tFile("checkFEIN_90_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2015.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2016.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2017.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2018.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2019.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2020.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2021.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2022.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2023.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkFEIN_95_2024.zip")) Then
            vFiles.Add(New tFile("checkFEIN_95_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewinnermittlung13aEStG_2022.zip")) Then
            ' The unsuffixed-looking prefix shared by this family is not matched on its own; each
            ' of the four entries names one full file and is included only if that exact file
            ' exists.
            vFiles.Add(New tFile("checkGewinnermittlung13aEStG_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewinnermittlung13aEStG_2023.zip")) Then
            vFiles.Add(New tFile("checkGewinnermittlung13aEStG_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewinnermittlung13aEStG_2024.zip")) Then
            vFiles.Add(New tFile("checkGewinnermittlung13aEStG_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewinnermittlung13aEStG_2025.zip")) Then
            vFiles.Add(New tFile("checkGewinnermittlung13aEStG_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2015.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2016.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2017.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2018.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2019.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2020.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2021.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2022.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2023.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewStZ_2024.zip")) Then
            vFiles.Add(New tFile("checkGewStZ_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2015.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2016.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2017.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2018.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2019.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2020.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2021.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2022.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2023.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGewSt_2024.zip")) Then
            vFiles.Add(New tFile("checkGewSt_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGrundsteuerBW.zip")) Then
            vFiles.Add(New tFile("checkGrundsteuerBW.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGrundsteuerBY.zip")) Then
            vFiles.Add(New tFile("checkGrundsteuerBY.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGrundsteuerHE.zip")) Then
            vFiles.Add(New tFile("checkGrundsteuerHE.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGrundsteuerHH.zip")) Then
            vFiles.Add(New tFile("checkGrundsteuerHH.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGrundsteuerNI.zip")) Then
            vFiles.Add(New tFile("checkGrundsteuerNI.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkGrundsteuerwert.zip")) Then
            vFiles.Add(New tFile("checkGrundsteuerwert.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkInvStG51Feststellung_3.zip")) Then
            vFiles.Add(New tFile("checkInvStG51Feststellung_3.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkInvStG51Feststellung_4.zip")) Then
            ' The "_3" entry above requires "2025.43.2004", while this "_4" entry requires
            ' "2025.43.2006".
            vFiles.Add(New tFile("checkInvStG51Feststellung_4.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkInvStG56Abs5.zip")) Then
            vFiles.Add(New tFile("checkInvStG56Abs5.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2016.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2017.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2018.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2019.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2020.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2021.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2022.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2023.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2024.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2025.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        ' This family runs up to the suffix 2026, while some neighbouring families stop at 2024 or
        ' 2025. Which suffixes appear is decided only by the entries written here, not by any
        ' calculation.
        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStA_2026.zip")) Then
            vFiles.Add(New tFile("checkKapEStA_2026.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStInvStG.zip")) Then
            ' This unsuffixed entry and the suffixed ones below are independent: each has its own
            ' test, so any subset of them can be present in the returned list.
            vFiles.Add(New tFile("checkKapEStInvStG.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStInvStG_2022.zip")) Then
            vFiles.Add(New tFile("checkKapEStInvStG_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStInvStG_2023.zip")) Then
            vFiles.Add(New tFile("checkKapEStInvStG_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStInvStG_2024.zip")) Then
            vFiles.Add(New tFile("checkKapEStInvStG_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStInvStG_2025.zip")) Then
            vFiles.Add(New tFile("checkKapEStInvStG_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKapEStInvStG_2026.zip")) Then
            vFiles.Add(New tFile("checkKapEStInvStG_2026.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKontoinformation.zip")) Then
            vFiles.Add(New tFile("checkKontoinformation.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStAntragOptionPersG.zip")) Then
            vFiles.Add(New tFile("checkKStAntragOptionPersG.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2015.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2016.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2017.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2018.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2019.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2020.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2021.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2022.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2023.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKStZ_2024.zip")) Then
            vFiles.Add(New tFile("checkKStZ_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2015.zip")) Then
            vFiles.Add(New tFile("checkKSt_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2016.zip")) Then
            vFiles.Add(New tFile("checkKSt_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2017.zip")) Then
            vFiles.Add(New tFile("checkKSt_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2018.zip")) Then
            vFiles.Add(New tFile("checkKSt_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2019.zip")) Then
            vFiles.Add(New tFile("checkKSt_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2020.zip")) Then
            vFiles.Add(New tFile("checkKSt_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2021.zip")) Then
            vFiles.Add(New tFile("checkKSt_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2022.zip")) Then
            vFiles.Add(New tFile("checkKSt_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2023.zip")) Then
            vFiles.Add(New tFile("checkKSt_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2024.zip")) Then
            vFiles.Add(New tFile("checkKSt_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkKSt_2025.zip")) Then
            ' The last entry of this family requires "2025.43.2006", while the earlier ones
            ' require "2025.43.2004".
            vFiles.Add(New tFile("checkKSt_2025.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2016.zip")) Then
            vFiles.Add(New tFile("checkLStA_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2017.zip")) Then
            vFiles.Add(New tFile("checkLStA_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2018.zip")) Then
            vFiles.Add(New tFile("checkLStA_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2019.zip")) Then
            vFiles.Add(New tFile("checkLStA_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2020.zip")) Then
            vFiles.Add(New tFile("checkLStA_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2021.zip")) Then
            vFiles.Add(New tFile("checkLStA_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2022.zip")) Then
            vFiles.Add(New tFile("checkLStA_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2023.zip")) Then
            vFiles.Add(New tFile("checkLStA_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2024.zip")) Then
            vFiles.Add(New tFile("checkLStA_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2025.zip")) Then
            vFiles.Add(New tFile("checkLStA_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkLStA_2026.zip")) Then
            vFiles.Add(New tFile("checkLStA_2026.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkMindestStUnternehmenEU.zip")) Then
            vFiles.Add(New tFile("checkMindestStUnternehmenEU.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkOZGStadtstaaten.zip")) Then
            vFiles.Add(New tFile("checkOZGStadtstaaten.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkRabeExtDatenhaltung.zip")) Then
            vFiles.Add(New tFile("checkRabeExtDatenhaltung.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkSchenkungsteuer.zip")) Then
            vFiles.Add(New tFile("checkSchenkungsteuer.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkStAbS50a_2024.zip")) Then
            vFiles.Add(New tFile("checkStAbS50a_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkStAbS50a_2025.zip")) Then
            vFiles.Add(New tFile("checkStAbS50a_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkStAbS50a_2026.zip")) Then
            vFiles.Add(New tFile("checkStAbS50a_2026.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStAKfzEinzel.zip")) Then
            vFiles.Add(New tFile("checkUStAKfzEinzel.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2016.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2017.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2018.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2019.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2020.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2021.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2022.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2023.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2024.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2025.zip")) Then
            vFiles.Add(New tFile("checkUStVA_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUStVA_2026.zip")) Then
            ' Same split as in other families: this last entry requires "2025.43.2006", the
            ' earlier ones "2025.43.2004".
            vFiles.Add(New tFile("checkUStVA_2026.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2015.zip")) Then
            vFiles.Add(New tFile("checkUSt_2015.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2016.zip")) Then
            vFiles.Add(New tFile("checkUSt_2016.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2017.zip")) Then
            vFiles.Add(New tFile("checkUSt_2017.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2018.zip")) Then
            vFiles.Add(New tFile("checkUSt_2018.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2019.zip")) Then
            vFiles.Add(New tFile("checkUSt_2019.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2020.zip")) Then
            vFiles.Add(New tFile("checkUSt_2020.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2021.zip")) Then
            vFiles.Add(New tFile("checkUSt_2021.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2022.zip")) Then
            vFiles.Add(New tFile("checkUSt_2022.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2023.zip")) Then
            vFiles.Add(New tFile("checkUSt_2023.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2024.zip")) Then
            vFiles.Add(New tFile("checkUSt_2024.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkUSt_2025.zip")) Then
            vFiles.Add(New tFile("checkUSt_2025.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkVaSt.zip")) Then
            vFiles.Add(New tFile("checkVaSt.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkVollmachten.zip")) Then
            vFiles.Add(New tFile("checkVollmachten.zip", "%Application%\", "2025.43.2006"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\checkZMDO.zip")) Then
            vFiles.Add(New tFile("checkZMDO.zip", "%Application%\", "2025.43.2004"))
        End If

        If bOnlyExistingFiles = False OrElse FileExist(FixPath("%Application%\commonData.zip")) Then
            ' Last entry. Nothing sorts or de-duplicates the list afterwards, so a name written
            ' twice would be compared twice and handed to UpdateFile twice.
            vFiles.Add(New tFile("commonData.zip", "%Application%\", "2025.43.2006"))
        End If

        ' With bOnlyExistingFiles True the result holds at least the first entry; with False it
        ' holds every entry listed above, in the order written.
        Return vFiles

    End Function


    ''' <summary>
    ''' Unterscheidet zwischen
    ''' a) eAgentur Installationsverzeichnis
    ''' b) ServerUpdate-Verzeichnis
    ''' </summary>
    Public Function CompareVersions(ByVal lLoc As enLocation,
                                    ByVal vFiles As List(Of tFile)) As Boolean
        Dim vFilesToUpdate As New List(Of tFile)
        Dim tFile As tFile
        Dim tFileName As clFileName
        ' Records whether any entry was flagged during this call. It starts False, so an empty
        ' list, or one where every file reports a version at least as high as required, returns
        ' False.
        Dim bRet As Boolean = False

        ' Schleife über alle Dateien, die existieren sollen
        For Each tFile In vFiles

            ' A new clFileName is created for each entry, so no part of the previous entry's path
            ' carries over.
            tFileName = New clFileName()

            Select Case lLoc
                Case enLocation.enInstallation
                    ' Installation case: the entry's own Path resolved through FixPath, then a
                    ' directory separator and the file name. That string goes through SplitUp and
                    ' is read back with BuildUp below; the rebuilt value, not this concatenation,
                    ' is examined and stored.
                    tFileName.SplitUp(FixPath(tFile.Path) & System.IO.Path.DirectorySeparatorChar & tFile.FileName)
                Case enLocation.enUpdateDir
                    ' Update-directory case: the entry's Path is ignored and every file is looked
                    ' for directly in the update path from the global settings. Entries from
                    ' subfolders, such as the support folder of the first entry, are therefore
                    ' expected flat in that one directory.
                    tFileName.SplitUp(mdGlobals.Settings.DBProps.UpdatePath.FixedPathValue & System.IO.Path.DirectorySeparatorChar & tFile.FileName)
            End Select

            ' Recorded before the comparison, so CheckFile is set for every entry whether or not
            ' it ends up flagged. UpdateSystem relies on it as the target for the flagged ones.
            tFile.CheckFile = tFileName.BuildUp

            ' Compares the version reported for the examined file against the required string with
            ' <. Only a lower reported value flags the entry; an equal or higher value leaves
            ' NeedDownload as it was, so an entry already True from an earlier call stays True.
            If clFileVersionInfo.VerFile(tFileName.BuildUp) < tFile.Version Then
                tFile.NeedDownload = True
                ' Once set, bRet stays True, but the loop continues so that every entry still gets
                ' its CheckFile and its own flag, which UpdateSystem needs for the update pass.
                bRet = True
            End If

        Next

        ' True means at least one entry was flagged during this call; CheckUp2Date inverts it.
        Return bRet

    End Function


    ''' <summary>
    ''' Builds the list of present entries itself and delegates, so a caller that only needs the
    ''' installed files does not have to call FileDependencies first.
    ''' </summary>
    Public Sub UpdateSystem()

        ' Ticket #2026030410000027 - Performance
        ' Vorab Aufruf von FileDependencies() nur für bestehende Dateien
        ' statt im Aufrufenden Programm

        UpdateSystem(FileDependencies(True))

    End Sub
    ''' <summary>
    ''' Funktionalität, um einzelne Dateien auf einzelnen WorkStations  ausserhalb der AutoDesk-Update-Funktion 
    ''' updaten zu können
    ''' </summary>
    Public Sub UpdateSystem(ByVal vFiles As List(Of tFile))
        ' Compares against the installation location only and ignores the Boolean CompareVersions
        ' returns; the flags on the individual entries carry that information instead.
        Dim tFile As tFile

        ' Schleife über alle Dateien, die existieren sollen
        CompareVersions(enLocation.enInstallation, vFiles)

        ' Must run after CompareVersions, which filled CheckFile, the target used below, and set
        ' NeedDownload. Entries that were already flagged before this method was called are passed
        ' on as well, since the comparison never clears a flag.
        For Each tFile In vFiles

            ' wenn File fehlt oder nicht die notwendige Version hat:
            ' downloaden...
            If tFile.NeedDownload Then

                ' The source is the same-named file directly in the update path, and the entry's
                ' Path is not used for it; the target is the installation path recorded in
                ' CheckFile. An entry from the support subfolder thus goes from the flat update
                ' directory to its subfolder under the resolved application folder.
                UpdateFile(mdGlobals.Settings.DBProps.UpdatePath.FixedPathValue & System.IO.Path.DirectorySeparatorChar & tFile.FileName,
                                tFile.CheckFile)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Runs the comparison for the present entries at the given location and inverts it: True only
    ''' when no entry was flagged. The list built here is discarded afterwards, so its CheckFile and
    ''' NeedDownload values cannot be reused by UpdateSystem.
    ''' </summary>
    Public Function CheckUp2Date(ByVal lLoc As enLocation) As Boolean

        ' Ticket #2026030410000027 - Performance
        ' Vorab Aufruf von FileDependencies() nur für bestehende Dateien
        ' statt im Aufrufenden Programm

        Return Not CompareVersions(lLoc, FileDependencies(True))

    End Function
    ''' <summary>
    ''' Same check for a caller-supplied list; an empty list gives True. Flags already set on the
    ''' entries do not affect the result, which only counts entries flagged in this call, but they
    ''' stay on the objects. An entry flagged by an enUpdateDir comparison therefore stays flagged
    ''' and will be handed to UpdateFile by a later UpdateSystem call on the same list, even if the
    ''' installed copy is recent enough.
    ''' </summary>
    Public Function CheckUp2Date(ByVal lLoc As enLocation, ByVal vFiles As List(Of tFile)) As Boolean
        Return Not CompareVersions(lLoc, vFiles)
    End Function


End Module

' Builds the XML envelope that wraps KISTA data for ELMA transmission. The constructor passes
' clELMA a fixed version, process type, root namespace and schema resource path, together with the
' caller's account, certificate, test-system and proxy settings. It keeps the two KiStA
' registration number and name pairs in local fields. CreateElma2Envelope then puts a caller-built
' procedure element under KISTARoot, below a header filled from inherited fields
' (mstrELMADL_AccountID, mstrVerarbeitungslauf, mstrDateiID).
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Linq
Namespace Global.eAgentur.Meldewesen

Public Class clElmaKiStAMEnvelope _
    : Inherits clELMA

    ''' <summary>
    ''' One value serves two roles: the process type handed to the base constructor and the Datenart
    ''' text in the header.
    ''' </summary>
    Public Const cstr_FachverfahrenstypKiStA As String = "KISTA"
    ''' <summary>
    ''' Only reaches the base constructor; the elmaVersion attribute below is the literal "2", so
    ''' changing this constant alone leaves the document unchanged.
    ''' </summary>
    Public Const cnElmaVersion As Integer = 2
    Public Const cstr_XSDRootNamespace As String = "http://www.itzbund.de/elan"

    ''' <summary>
    ''' Schema resource handed to the base class; it differs from the relative schemaLocation hint
    ''' written into the document.
    ''' </summary>
    Public Const cstr_XSDResourcePathElmaKista2 As String = "resource:itzbund/kistakm/02.00/ELMA_KISTA_2.0.0.xsd"

    Protected mstrKiStAvDL_Zulassungsnummer As String
    Protected mstrKiStAvDL_Zulassungsname As String
    Protected mstrRequestingCompany_KiStaZulassungsnummer As String
    Protected mstrRequestingCompany_KiStaZulassungsname As String

    ''' <summary>
    ''' Starts equal to strDateiID, but the envelope's EingangsID reads the inherited mstrDateiID,
    ''' so changing RequestID later does not alter it.
    ''' </summary>
    Public RequestID As String

    Public Sub New(strELMADL_AccountID As String, strELMADL_BZStNr As String,
                   strKiStAvDL_Zulassungsnummer As String, strKiStAvDL_Zulassungsname As String,
                   ELMADL_PemFile() As Byte, ELMADL_PemFilePassword As String, bUseElsterLogin As Boolean,
                   strRequestingCompany_KiStaZulassungsnummer As String, strRequestingCompany_KiStaZulassungsname As String,
                   strDateiID As String, bUseTestSystem As Boolean, oSocks5Info As clELMA.clSocks5Config)

        ' The same bUseTestSystem flag is passed at two argument positions.
        MyBase.New(cnElmaVersion, cstr_FachverfahrenstypKiStA, bUseTestSystem, strELMADL_AccountID, strELMADL_BZStNr, ELMADL_PemFile, ELMADL_PemFilePassword, bUseElsterLogin, strDateiID, cstr_XSDRootNamespace, cstr_XSDResourcePathElmaKista2, bUseTestSystem, True, oSocks5Info, False)
        Me.mstrKiStAvDL_Zulassungsnummer = strKiStAvDL_Zulassungsnummer
        Me.mstrKiStAvDL_Zulassungsname = strKiStAvDL_Zulassungsname
        Me.mstrRequestingCompany_KiStaZulassungsnummer = strRequestingCompany_KiStaZulassungsnummer
        Me.mstrRequestingCompany_KiStaZulassungsname = strRequestingCompany_KiStaZulassungsname
        Me.RequestID = strDateiID
    End Sub

    Protected Function CreateElma2Envelope(verfahren As XElement) As XDocument

        Dim strEingangsID As String = mstrDateiID
        ' Nothing as content gives an empty document; the root is added at the end.
        Dim xml As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), Nothing)

        Dim root As XElement

        root = New XElement(XName.Get("ELMA", cstr_XSDRootNamespace))
        ' Attributes in the xmlns namespace declare prefixes that LINQ to XML uses on output, e.g.
        ' the header elements serialise as elan:ELMAHeader and the root as n1:ELMA.
        root.Add(New XAttribute(XName.Get("n1", "http://www.w3.org/2000/xmlns/"), cstr_XSDRootNamespace))
        root.Add(New XAttribute(XName.Get("elan", "http://www.w3.org/2000/xmlns/"), "http://www.itzbund.de/elan/elemente"))
        root.Add(New XAttribute(XName.Get("verf", "http://www.w3.org/2000/xmlns/"), "http://www.itzbund.de/kista/km/02.00"))
        root.Add(New XAttribute(XName.Get("k", "http://www.w3.org/2000/xmlns/"), "http://www.itzbund.de/kista/std/02.00"))
        root.Add(New XAttribute(XName.Get("xsi", "http://www.w3.org/2000/xmlns/"), "http://www.w3.org/2001/XMLSchema-instance"))
        ' Attributes with an empty namespace stay unprefixed.
        root.Add(New XAttribute(XName.Get("elmaVersion", ""), "2"))
        root.Add(New XAttribute(XName.Get("verfVersion", ""), "2.0.0"))
        ' Value pairs the root namespace with a relative schema path, separated by a space.
        root.Add(New XAttribute(XName.Get("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"), "http://www.itzbund.de/elan ../itzbund/kistakm/02.00/KISTA/ELMA_KISTA_2.0.0.xsd"))

        ' The Erstellung timestamp is read at call time, so two calls give different headers even
        ' for the same data.
        root.Add(
            New XElement(XName.Get("ELMAHeader", "http://www.itzbund.de/elan/elemente"),
                         New XElement(XName.Get("BenutzerkontoID", "http://www.itzbund.de/elan/elemente"),
                                      mstrELMADL_AccountID
                                      ),
                         New XElement(XName.Get("Transportweg", "http://www.itzbund.de/elan/elemente"),
                                      New XElement(XName.Get("Datenart", "http://www.itzbund.de/elan/elemente"),
                                                   cstr_FachverfahrenstypKiStA
                                                   ),
                                      New XElement(XName.Get("Umgebung", "http://www.itzbund.de/elan/elemente"),
                                                   mstrVerarbeitungslauf
                                                   )
                                      ),
                         New XElement(XName.Get("Identifizierung", "http://www.itzbund.de/elan/elemente"),
                                      New XElement(XName.Get("EingangsID", "http://www.itzbund.de/elan/elemente"),
                                                   strEingangsID
                                                   )
                                      ),
                         New XElement(XName.Get("Zeitpunkte", "http://www.itzbund.de/elan/elemente"),
                                      New XElement(XName.Get("Erstellung", "http://www.itzbund.de/elan/elemente"),
                                                   ToIsoDateTimeString(Date.Now)
                                                   )
                                      )
                         )
                )

        root.Add(
            New XElement(XName.Get("KISTARoot", "http://www.itzbund.de/kista/km/02.00"), verfahren
                )
        )
        xml.Add(root)

        Return xml

    End Function

End Class
End Namespace

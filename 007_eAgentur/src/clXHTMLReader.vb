' Parses XHTML text that may use HTML named character entities such as nbsp, which plain XML
' parsing rejects as undefined. A fixed internal DTD subset declaring those entities is put in
' front of the caller's markup. The combined text is read by an XmlReader that processes the DTD
' but resolves nothing external, and GetDocument loads that reader into an XmlDocument. Because
' the DOCTYPE is always placed first, the input must not carry its own XML declaration or DOCTYPE;
' XML allows only one of each, and the declaration must begin the document.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class clXHTMLReader
    ''' <summary>
    ''' Internal DTD subset for a root named html that maps each entity name to a numeric character
    ''' reference, so "&amp;eacute;" in the input becomes code point 233 after parsing. The doubled
    ''' quotes are Visual Basic escapes for one quote character. Since the reader settings do not
    ''' request validation, the html root name in the declaration is not checked against the input's
    ''' real root element.
    ''' </summary>
    Private Shared doctype As String = "<!DOCTYPE html [
  <!-- ISO Latin 1 Character Entity Set for XHTML -->
  <!ENTITY nbsp   ""&#160;"" >
  <!ENTITY iexcl  ""&#161;"" >
  <!ENTITY cent   ""&#162;"" >
  <!ENTITY pound  ""&#163;"" >
  <!ENTITY curren ""&#164;"" >
  <!ENTITY yen    ""&#165;"" >
  <!ENTITY brvbar ""&#166;"" >
  <!ENTITY sect   ""&#167;"" >
  <!ENTITY uml    ""&#168;"" >
  <!ENTITY copy   ""&#169;"" >
  <!ENTITY ordf   ""&#170;"" >
  <!ENTITY laquo  ""&#171;"" >
  <!ENTITY not    ""&#172;"" >
  <!ENTITY shy    ""&#173;"" >
  <!ENTITY reg    ""&#174;"" >
  <!ENTITY macr   ""&#175;"" >
  <!ENTITY deg    ""&#176;"" >
  <!ENTITY plusmn ""&#177;"" >
  <!ENTITY sup2   ""&#178;"" >
  <!ENTITY sup3   ""&#179;"" >
  <!ENTITY acute  ""&#180;"" >
  <!ENTITY micro  ""&#181;"" >
  <!ENTITY para   ""&#182;"" >
  <!ENTITY middot ""&#183;"" >
  <!ENTITY cedil  ""&#184;"" >
  <!ENTITY sup1   ""&#185;"" >
  <!ENTITY ordm   ""&#186;"" >
  <!ENTITY raquo  ""&#187;"" >
  <!ENTITY frac14 ""&#188;"" >
  <!ENTITY frac12 ""&#189;"" >
  <!ENTITY frac34 ""&#190;"" >
  <!ENTITY iquest ""&#191;"" >
  <!ENTITY Agrave ""&#192;"" >
  <!ENTITY Aacute ""&#193;"" >
  <!ENTITY Acirc  ""&#194;"" >
  <!ENTITY Atilde ""&#195;"" >
  <!ENTITY Auml   ""&#196;"" >
  <!ENTITY Aring  ""&#197;"" >
  <!ENTITY AElig  ""&#198;"" >
  <!ENTITY Ccedil ""&#199;"" >
  <!ENTITY Egrave ""&#200;"" >
  <!ENTITY Eacute ""&#201;"" >
  <!ENTITY Ecirc  ""&#202;"" >
  <!ENTITY Euml   ""&#203;"" >
  <!ENTITY Igrave ""&#204;"" >
  <!ENTITY Iacute ""&#205;"" >
  <!ENTITY Icirc  ""&#206;"" >
  <!ENTITY Iuml   ""&#207;"" >
  <!ENTITY ETH    ""&#208;"" >
  <!ENTITY Ntilde ""&#209;"" >
  <!ENTITY Ograve ""&#210;"" >
  <!ENTITY Oacute ""&#211;"" >
  <!ENTITY Ocirc  ""&#212;"" >
  <!ENTITY Otilde ""&#213;"" >
  <!ENTITY Ouml   ""&#214;"" >
  <!ENTITY times  ""&#215;"" >
  <!ENTITY Oslash ""&#216;"" >
  <!ENTITY Ugrave ""&#217;"" >
  <!ENTITY Uacute ""&#218;"" >
  <!ENTITY Ucirc  ""&#219;"" >
  <!ENTITY Uuml   ""&#220;"" >
  <!ENTITY Yacute ""&#221;"" >
  <!ENTITY THORN  ""&#222;"" >
  <!ENTITY szlig  ""&#223;"" >
  <!ENTITY agrave ""&#224;"" >
  <!ENTITY aacute ""&#225;"" >
  <!ENTITY acirc  ""&#226;"" >
  <!ENTITY atilde ""&#227;"" >
  <!ENTITY auml   ""&#228;"" >
  <!ENTITY aring  ""&#229;"" >
  <!ENTITY aelig  ""&#230;"" >
  <!ENTITY ccedil ""&#231;"" >
  <!ENTITY egrave ""&#232;"" >
  <!ENTITY eacute ""&#233;"" >
  <!ENTITY ecirc  ""&#234;"" >
  <!ENTITY euml   ""&#235;"" >
  <!ENTITY igrave ""&#236;"" >
  <!ENTITY iacute ""&#237;"" >
  <!ENTITY icirc  ""&#238;"" >
  <!ENTITY iuml   ""&#239;"" >
  <!ENTITY eth    ""&#240;"" >
  <!ENTITY ntilde ""&#241;"" >
  <!ENTITY ograve ""&#242;"" >
  <!ENTITY oacute ""&#243;"" >
  <!ENTITY ocirc  ""&#244;"" >
  <!ENTITY otilde ""&#245;"" >
  <!ENTITY ouml   ""&#246;"" >
  <!ENTITY divide ""&#247;"" >
  <!ENTITY oslash ""&#248;"" >
  <!ENTITY ugrave ""&#249;"" >
  <!ENTITY uacute ""&#250;"" >
  <!ENTITY ucirc  ""&#251;"" >
  <!ENTITY uuml   ""&#252;"" >
  <!ENTITY yacute ""&#253;"" >
  <!ENTITY thorn  ""&#254;"" >
  <!ENTITY yuml   ""&#255;"" >

  <!-- Special Characters for XHTML -->
  <!ENTITY ensp    ""&#8194;"" >
  <!ENTITY emsp    ""&#8195;"" >
  <!ENTITY thinsp  ""&#8201;"" >
  <!ENTITY zwnj    ""&#8204;"" >
  <!ENTITY zwj     ""&#8205;"" >
  <!ENTITY lrm     ""&#8206;"" >
  <!ENTITY rlm     ""&#8207;"" >
  <!ENTITY ndash   ""&#8211;"" >
  <!ENTITY mdash   ""&#8212;"" >
  <!ENTITY lsquo   ""&#8216;"" >
  <!ENTITY rsquo   ""&#8217;"" >
  <!ENTITY sbquo   ""&#8218;"" >
  <!ENTITY ldquo   ""&#8220;"" >
  <!ENTITY rdquo   ""&#8221;"" >
  <!ENTITY bdquo   ""&#8222;"" >
  <!ENTITY dagger  ""&#8224;"" >
  <!ENTITY Dagger  ""&#8225;"" >
  <!ENTITY permil  ""&#8240;"" >
  <!ENTITY lsaquo  ""&#8249;"" >
  <!ENTITY rsaquo  ""&#8250;"" >
  <!ENTITY euro    ""&#8364;"" >

  <!-- Mathematical, Greek, and Symbolic Characters for XHTML -->
  <!ENTITY fnof     ""&#402;"" >
  <!ENTITY Alpha    ""&#913;"" >
  <!ENTITY Beta     ""&#914;"" >
  <!ENTITY Gamma    ""&#915;"" >
  <!ENTITY Delta    ""&#916;"" >
  <!ENTITY Epsilon  ""&#917;"" >
  <!ENTITY Zeta     ""&#918;"" >
  <!ENTITY Eta      ""&#919;"" >
  <!ENTITY Theta    ""&#920;"" >
  <!ENTITY Iota     ""&#921;"" >
  <!ENTITY Kappa    ""&#922;"" >
  <!ENTITY Lambda   ""&#923;"" >
  <!ENTITY Mu       ""&#924;"" >
  <!ENTITY Nu       ""&#925;"" >
  <!ENTITY Xi       ""&#926;"" >
  <!ENTITY Omicron  ""&#927;"" >
  <!ENTITY Pi       ""&#928;"" >
  <!ENTITY Rho      ""&#929;"" >
  <!ENTITY Sigma    ""&#931;"" >
  <!ENTITY Tau      ""&#932;"" >
  <!ENTITY Upsilon  ""&#933;"" >
  <!ENTITY Phi      ""&#934;"" >
  <!ENTITY Chi      ""&#935;"" >
  <!ENTITY Psi      ""&#936;"" >
  <!ENTITY Omega    ""&#937;"" >
  <!ENTITY alpha    ""&#945;"" >
  <!ENTITY beta     ""&#946;"" >
  <!ENTITY gamma    ""&#947;"" >
  <!ENTITY delta    ""&#948;"" >
  <!ENTITY epsilon  ""&#949;"" >
  <!ENTITY zeta     ""&#950;"" >
  <!ENTITY eta      ""&#951;"" >
  <!ENTITY theta    ""&#952;"" >
  <!ENTITY iota     ""&#953;"" >
  <!ENTITY kappa    ""&#954;"" >
  <!ENTITY lambda   ""&#955;"" >
  <!ENTITY mu       ""&#956;"" >
  <!ENTITY nu       ""&#957;"" >
  <!ENTITY xi       ""&#958;"" >
  <!ENTITY omicron  ""&#959;"" >
  <!ENTITY pi       ""&#960;"" >
  <!ENTITY rho      ""&#961;"" >
  <!ENTITY sigmaf   ""&#962;"" >
  <!ENTITY sigma    ""&#963;"" >
  <!ENTITY tau      ""&#964;"" >
  <!ENTITY upsilon  ""&#965;"" >
  <!ENTITY phi      ""&#966;"" >
  <!ENTITY chi      ""&#967;"" >
  <!ENTITY psi      ""&#968;"" >
  <!ENTITY omega    ""&#969;"" >
  <!ENTITY thetasym ""&#977;"" >
  <!ENTITY upsih    ""&#978;"" >
  <!ENTITY piv      ""&#982;"" >
  <!ENTITY alefsym  ""&#8501;"" >
  <!ENTITY and      ""&#8743;"" >
  <!ENTITY ang      ""&#8736;"" >
  <!ENTITY asymp    ""&#8776;"" >
  <!ENTITY bull     ""&#8226;"" >
  <!ENTITY cap      ""&#8745;"" >
  <!ENTITY cong     ""&#8773;"" >
  <!ENTITY crarr    ""&#8629;"" >
  <!ENTITY cup      ""&#8746;"" >
  <!ENTITY darr     ""&#8595;"" >
  <!ENTITY dArr     ""&#8659;"" >
  <!ENTITY empty    ""&#8709;"" >
  <!ENTITY exist    ""&#8707;"" >
  <!ENTITY forall   ""&#8704;"" >
  <!ENTITY frasl    ""&#8260;"" >
  <!ENTITY ge       ""&#8805;"" >
  <!ENTITY harr     ""&#8596;"" >
  <!ENTITY hArr     ""&#8660;"" >
  <!ENTITY hellip   ""&#8230;"" >
  <!ENTITY image    ""&#8465;"" >
  <!ENTITY infin    ""&#8734;"" >
  <!ENTITY int      ""&#8747;"" >
  <!ENTITY isin     ""&#8712;"" >
  <!ENTITY larr     ""&#8592;"" >
  <!ENTITY lArr     ""&#8656;"" >
  <!ENTITY le       ""&#8804;"" >
  <!ENTITY lowast   ""&#8727;"" >
  <!ENTITY minus    ""&#8722;"" >
  <!ENTITY nabla    ""&#8711;"" >
  <!ENTITY ne       ""&#8800;"" >
  <!ENTITY ni       ""&#8715;"" >
  <!ENTITY notin    ""&#8713;"" >
  <!ENTITY oline    ""&#8254;"" >
  <!ENTITY or       ""&#8744;"" >
  <!ENTITY part     ""&#8706;"" >
  <!ENTITY prime    ""&#8242;"" >
  <!ENTITY Prime    ""&#8243;"" >
  <!ENTITY prod     ""&#8719;"" >
  <!ENTITY prop     ""&#8733;"" >
  <!ENTITY radic    ""&#8730;"" >
  <!ENTITY rarr     ""&#8594;"" >
  <!ENTITY rArr     ""&#8658;"" >
  <!ENTITY real     ""&#8476;"" >
  <!ENTITY sim      ""&#8764;"" >
  <!ENTITY sub      ""&#8834;"" >
  <!ENTITY sube     ""&#8838;"" >
  <!ENTITY sum      ""&#8721;"" >
  <!ENTITY sup      ""&#8835;"" >
  <!ENTITY supe     ""&#8839;"" >
  <!ENTITY there4   ""&#8756;"" >
  <!ENTITY trade    ""&#8482;"" >
  <!ENTITY uarr     ""&#8593;"" >
  <!ENTITY uArr     ""&#8657;"" >
  <!ENTITY weierp   ""&#8472;"" >
]>"

    ''' <summary>
    ''' Returns a reader over the DOCTYPE, a newline and strXML combined into one UTF-8 byte stream,
    ''' so the parser sees a single document that begins with the entity declarations. The bytes are
    ''' UTF-8 and no XML declaration comes first, so the reader's default UTF-8 detection matches.
    ''' For example, "&lt;p&gt;a&amp;nbsp;b&lt;/p&gt;" yields a text node made of "a", the character
    ''' 160 and "b".
    ''' </summary>
    Public Shared Function GetReader(ByVal strXML As String) As XmlReader
        Dim settings As New XmlReaderSettings()
        ' The default setting, Prohibit, would throw on the prepended DOCTYPE. Ignore would skip
        ' the entity declarations, and every named entity would then fail as undefined, so Parse
        ' is required.
        settings.DtdProcessing = DtdProcessing.Parse
        ' With no resolver, no external DTDs or entities are fetched, so every entity must come
        ' from the embedded string; a named entity missing from that list causes an XmlException
        ' when the reader reaches it.
        settings.XmlResolver = Nothing

        ' Errors in the caller's markup are not raised here but only while the returned reader is
        ' read, and their line positions are shifted by the lines of the prepended DTD.
        Return XmlReader.Create(New MemoryStream(Encoding.UTF8.GetBytes(doctype & vbNewLine & strXML)), settings)
    End Function

    ''' <summary>
    ''' Builds a full DOM from the markup through GetReader. Malformed input or an undeclared entity
    ''' makes Load throw an XmlException, so no partly filled document is returned.
    ''' </summary>
    Public Shared Function GetDocument(ByVal strXML As String) As XmlDocument
        Dim doc As New XmlDocument

        ' Load reads the reader to its end, and the resulting document also holds a DocumentType
        ' node for the prepended DOCTYPE ahead of the caller's root element.
        doc.Load(GetReader(strXML))

        Return doc
    End Function
End Class

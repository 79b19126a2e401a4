Namespace WebbrowserInterop
''' <summary>
''' COM-Schnittstellen von mshtml, die der WebBrowser liefert.
''' </summary>
Friend Class MSHTMLComInterfaces

    ''' <summary>
    ''' Textbereich eines HTML-Dokuments. Nur für die Typprüfung eines Bereichs genutzt, daher ohne Methoden.
    ''' </summary>
    <Runtime.InteropServices.ComImport, Runtime.InteropServices.Guid("3050F220-98B5-11CF-BB82-00AA00BDCE0B"),
     Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface IHTMLTxtRange
    End Interface

End Class

End Namespace

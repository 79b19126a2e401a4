Imports mimevel.interfaces

''' <summary>
''' Module to add functionality to show User inteface messages like Infos or errors
''' </summary>
Module mdMessageBoxes
    ''' <summary>
    ''' set site to get components from
    ''' </summary>
    ''' <param name="site">the site or UI Services</param>
    Public Sub SetSite(site As IMimevelUIServices)

    End Sub

End Module

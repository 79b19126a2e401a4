''' <summary>
''' Parameters shared by the services that create an accounting owner (product, issuer, distributor)
''' </summary>
Public Class clAccountingCreateParameters
    ''' <summary>Key of the new accounting owner</summary>
    Public Property AccountingOwner As String
    ''' <summary>Key of the owner to copy from</summary>
    Public Property CopyElement As String
    ''' <summary>Default entries to create for the new owner (only the checked ones are saved)</summary>
    Public Property DefaultElements As New clBindingListView(Of clDefaultEntries.clDefaultElement)
    ''' <summary>Further field values by field ID, e.g. from the web service</summary>
    Public Property AdditionalFields As Dictionary(Of String, Object)
End Class

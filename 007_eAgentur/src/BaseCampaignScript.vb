' Campaign script skeleton. ProcessAll hands the whole run to the base class. The row-data Process
' overload calls the base class's two-argument Process directly and discards the row data, and
' this class's own two-argument override just returns Nothing.
Imports Newtonsoft.Json.Linq
Imports eAgentur.modMailingSystem
Imports System.Drawing.Printing

Public Class BaseCampaignScript
    Inherits mdBaseScripts.BaseCampaignScript

    Protected Overrides Sub ProcessAll(CampaignID As clRowIdentifier, IDs As IEnumerable(Of clRowIdentifier), oProgress As clProgressCallback)
        'Do this for each row
        MyBase.ProcessAll(CampaignID, IDs, oProgress)
    End Sub

    Protected Overrides Function Process(CampaignID As clRowIdentifier, oID As clRowIdentifier, rdRow As clRowData) As String
        Return MyBase.Process(CampaignID, oID)
    End Function


    Protected Overrides Function Process(CampaignID As clRowIdentifier, oID As clRowIdentifier) As String
        'To this for each row
        Return Nothing
    End Function
End Class

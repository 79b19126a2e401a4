Imports System.Reflection
Imports System.Runtime.InteropServices

Public Class clOutlook

    Const olContactItem As Integer = 2
    Const OlUserPropertyType_olText As Integer = 1


    ''' <summary>
    ''' 26.07.2022: New Parameter "vpNummer" to be replaced in items for "mimevel.eAgentur.Net.VPNumber" user property
    '''             then evaluated by Outlook Plugin for Dynamic Contact Lists
    ''' </summary>
    ''' <param name="vpNummer"></param>
    ''' <param name="contactData"></param>
    Friend Shared Sub CreateOrUpdateOutlookContact(vpNummer As String, contactData As Dictionary(Of String, String))

        Dim t = DateTime.Now

        Dim outlookApp As Type = Type.GetTypeFromProgID("Outlook.Application")
        If outlookApp Is Nothing Then Throw New ApplicationException("Sind Sie sicher, dass Outlook auf ihrem System installiert ist?" & vbCrLf & "(Das Outlook.Application-Typ konnte nicht aufgelöst werden.)")
        Dim oOutlook As Object = Activator.CreateInstance(outlookApp)
        If oOutlook Is Nothing Then Throw New ApplicationException("Es konnte keine Verbindung zu Outlook hergestellt werden" & vbCrLf & "(CreateInstance failed)")

        Dim namespac = oOutlook.GetNamespace("MAPI")
        namespac.Session.Logon(, , False, True)

        For Each folder In namespac.Session.Folders 'each store
            If folder.WebViewURL IsNot Nothing Then
                For Each subfolder In folder.Folders
                    If subfolder.DefaultItemType = olContactItem AndAlso
                    subfolder.ShowAsOutlookAB Then
                        CreateOrUpdateOutlookContact(subfolder, vpNummer, contactData)
                        Exit For
                    End If
                Next
            End If
        Next

        Dim TimeTaken As Double = DateTime.Now.Subtract(t).TotalMilliseconds
        Trace("time=  {0}", TimeTaken.ToString, "")

    End Sub

    ''' <summary>
    ''' 26.07.2022: New Parameter "vpNummer" to be replaced in items for "mimevel.eAgentur.Net.VPNumber" user property
    '''             then evaluated by Outlook Plugin for Dynamic Contact Lists
    ''' </summary>
    Private Shared Sub CreateOrUpdateOutlookContact(ContactsFolder As Object, vpNummer As String, contactData As Dictionary(Of String, String))

        ' see if the contact already exists based on the mimevel.eAgentur.Net.VPNumber property
        Dim oItems As Object = ContactsFolder.Items
        Dim oItem As Object = Nothing
        For Each item In oItems 'each contact in folder
            If item.UserProperties.Count > 0 Then
                Dim vp As Object = item.UserProperties.Find("mimevel.eAgentur.Net.VPNumber")
                If vp IsNot Nothing Then
                    If TypeOf vp.Value Is String AndAlso DirectCast(vp.Value, String) = vpNummer Then
                        oItem = item
                        Exit For
                    End If
                End If
            End If
        Next

        If oItem Is Nothing Then

            ' could not find the item, so add a new one
            oItem = ContactsFolder.Application.CreateItem(olContactItem)
            oItem.UserProperties.Add("mimevel.eAgentur.Net.VPNumber", OlUserPropertyType_olText, False, Type.Missing).Value = vpNummer
        End If

        ' update Outlook
        Dim ct As Type = Type.GetTypeFromCLSID(New Guid("00063021-0000-0000-C000-000000000046"))
        For Each item In contactData
            ct.InvokeMember(item.Key, BindingFlags.SetProperty Or BindingFlags.Instance, Nothing, oItem, New Object() {item.Value})
        Next

        oItem.Save()
        Marshal.ReleaseComObject(oItem)

    End Sub


End Class

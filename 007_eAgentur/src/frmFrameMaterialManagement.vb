''' <summary>
''' Window of the material management: materials (8E) and their orders (8F), laid out by the
''' configuration "Main_BestellungMaterial". GetForm opens it only with the module's licence.
''' </summary>
Public Class frmFrameMaterialManagement
    Inherits frmDataExplorerForm

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_BestellungMaterial")

        SetTitle(_T("Materialverwaltung"))

        Initialized = True
        Init()
    End Sub

    Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameMaterialManagement
        Return DirectCast(mdForm.GetSingletonFormInstance(GetType(frmFrameMaterialManagement), New Object() {DataBlock}, False), frmFrameMaterialManagement)
    End Function

    Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
        Return mdLicense.enLicenseTask.StartIxbeRenMaterialManagement
    End Function
End Class

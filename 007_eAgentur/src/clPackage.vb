Imports eAgentur.clLanguageUtilities
<TableID("9W")>
Public Class clPackage
    Inherits clCheckableNotifyRowObjectsBase

    ' version of programm which writes the package
    <FieldID("9W800")> Public Property PackageVersion As String

    ' ID from target object for fast access
    <FieldID("9W803")> Public Property TargetID As String

    ' Owner from target object 
    <FieldID("9W804")> Public Property TargetOwner As String

    ' tableid from target object for fast access
    <FieldID("9W805")> Public Property TargetTable As String

    <FieldID("9W806")> Public Property References As String

    <mdColumnStyle.NoColumn()>
    Public Property Target As clRowIdentifier
        Get
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            TargetID = value.Key
            TargetTable = value.TableID
            TargetOwner = value.Owner
        End Set
    End Property

    ' Empty ctor for factory
    Public Sub New()
        MyBase.New()
    End Sub

    ' empty ctor empty Datablock for Dialog
    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ' connect to Databalock
    Public Sub New(ByVal oDataBlock As clDataBlock, strPackageID As String)
        MyBase.New(oDataBlock)
        FillObject(oDataBlock.QueryRow(New clRowIdentifier(strPackageID, xtbl.XX.Table), False))
    End Sub

    ' connect to Databalock
    Public Sub New(ByVal oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    ' Connect to DataRow
    Public Sub New(ByVal oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock)

        FillObject(oRow)
    End Sub

End Class

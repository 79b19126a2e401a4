' Supplies a DataGridView column whose cells are DataGridViewSearchBoxCell instances. On
' construction the column takes a lease from clDataBlockPool, hands the lease's DataBlock to its
' cell template, and points the template back at the column. The CellTemplate setter keeps that
' back-reference for any replacement template, and FilterTag reads and writes straight through the
' template. A clone receives the same lease object as its source, and Dispose releases the lease.
Imports System.Globalization
Imports System.Text

<System.ComponentModel.Designer("System.Windows.Forms.Design.DataGridViewSearchBoxColumnDesigner")>
<ToolboxBitmap(GetType(DataGridViewSearchBoxColumn), "DataGridViewSearchBoxColumn.bmp")>
Public Class DataGridViewSearchBoxColumn
    Inherits DataGridViewColumn

    ''' <summary>
    ''' Field initializers run before the constructor body, so the lease already exists when the
    ''' template is wired up in New.
    ''' </summary>
    Public moDataBlockLease As clDataBlockPool.Lease = clDataBlockPool.Acquire("DataGridViewSearchBoxColumn")


    Public Sub New()
        MyBase.New(New DataGridViewSearchBoxCell)
        SearchBoxCellTemplate.DataBlock = moDataBlockLease.DataBlock
        CType(MyBase.CellTemplate, DataGridViewSearchBoxCell).TemplateSearchBoxColumn = Me
    End Sub

    Public Property FilterTag() As String
        Get
            Return SearchBoxCellTemplate.FilterTag
        End Get
        Set(ByVal value As String)
            SearchBoxCellTemplate.FilterTag = value
        End Set

    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        ' The field is set to Nothing right after disposal, so a second Dispose call skips the
        ' lease.
        If moDataBlockLease IsNot Nothing Then moDataBlockLease.Dispose()
        moDataBlockLease = Nothing
    End Sub

    Public Overrides Function Clone() As Object
        Dim col As DataGridViewSearchBoxColumn = CType(MyBase.Clone(), DataGridViewSearchBoxColumn)
        ' Only the reference is copied, so the clone and the source hold the same lease object.
        col.moDataBlockLease = Me.moDataBlockLease
        SearchBoxCellTemplate.DataBlock = moDataBlockLease.DataBlock
        Return col
    End Function

    Public Overrides Function ToString() As String
        Dim sb As StringBuilder = New StringBuilder(64)
        sb.Append("DataGridViewSearchBoxColumn { Name=")
        sb.Append(Me.Name)
        sb.Append(", Index=")
        sb.Append(Me.Index.ToString(CultureInfo.CurrentCulture))
        sb.Append(" }")
        Return sb.ToString()
    End Function

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(ByVal value As DataGridViewCell)

            ' Nothing is accepted and clears the template. Any other cell type is rejected before
            ' the base template changes, so SearchBoxCellTemplate's DirectCast cannot fail on a
            ' wrong type.
            If (value IsNot Nothing) AndAlso Not TypeOf value Is DataGridViewSearchBoxCell Then
                Throw New InvalidCastException("DataGridViewTypeColumn_WrongCellTemplateType System.Windows.Forms.DataGridViewSearchBoxColumn")
            End If
            MyBase.CellTemplate = value

            If value IsNot Nothing Then
                CType(value, DataGridViewSearchBoxCell).TemplateSearchBoxColumn = Me
            End If

        End Set
    End Property

    ''' <summary>
    ''' If the template has been set to Nothing, this returns Nothing and FilterTag throws a
    ''' NullReferenceException.
    ''' </summary>
    Private ReadOnly Property SearchBoxCellTemplate() As DataGridViewSearchBoxCell
        Get
            Return DirectCast(Me.CellTemplate, DataGridViewSearchBoxCell)
        End Get
    End Property
End Class

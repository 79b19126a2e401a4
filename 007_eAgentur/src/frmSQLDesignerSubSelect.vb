' Hosts a ucSqlDesigner filled in the panel. The caller reads the designed query back with
' GetAsXDocument.
Imports System.Xml.Linq

''' <summary>
''' Designs the query of a sub-select column (ucSelectedSubSelect); btnCreate takes it.
''' </summary>
Public Class frmSQLDesignerSubSelect
    Inherits frmManagedForm

    Private ReadOnly moSqlDesigner As ucSqlDesigner

    ''' <param name="nMode">0 = sub-select field</param>
    Public Sub New(DataBlock As clDataBlock, xDesigner As XDocument, nMode As Integer)
        MyBase.New()
        InitializeComponent()
        Initialized = True
        ' Set after the parameterless base constructor, before the designer receives it.
        Me.DataBlock = DataBlock
        ' A document without a root element is passed as Nothing, so the designer starts empty.
        moSqlDesigner = New ucSqlDesigner(DataBlock, Me, If(xDesigner?.Root Is Nothing, Nothing, xDesigner)) With {.Dock = DockStyle.Fill}
        pnlDesigner.Controls.Add(moSqlDesigner)
        SetTitle(_T("Unterabfrage", Nothing))
    End Sub

    Public Function GetAsXDocument() As XDocument
        Return moSqlDesigner.GetAsXDocument()
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class

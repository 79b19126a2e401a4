' Hosts a WPF list whose item template is built at construction from a XAML fragment the caller
' passes in. It reports row selection changes and double clicks on rows as events that carry
' clRowData. Selection can also be set from outside, either by row or by identifier. Both setters
' search the items of oList.DataContext, so that context must be an enumerable of clRowData.
Imports eAgentur
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel

Namespace Global.garveLin
Partial Public Class ucWPFList
    Public Sub New(strXAML As String)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        oList.ItemTemplate = CreateDataTemplate(strXAML)
    End Sub
    ''' <summary>
    ''' Wraps the fragment in a DataTemplate root, so callers pass only the template body; malformed
    ''' markup makes XamlReader.Parse throw.
    ''' </summary>
    Public Shared Function CreateDataTemplate(xaml As String) As DataTemplate

        Dim context = New System.Windows.Markup.ParserContext()
        context.XamlTypeMapper = New System.Windows.Markup.XamlTypeMapper(New String() {""})

        ' The default and "x" prefixes map to the standard WPF namespaces, so fragment elements
        ' need no xmlns declarations of their own.
        context.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
        context.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
        context.XmlnsDictionary.Add("vm", "vm")
        context.XmlnsDictionary.Add("v", "v")

        'make sure template tags are correctly formed (i.e, have a closing tag)
        Return CType(System.Windows.Markup.XamlReader.Parse("<DataTemplate>" & xaml & "</DataTemplate>", context), DataTemplate)
    End Function


    Public Event NodeSelectionChanged(sender As ucWPFList, node As clRowData)

    Private Sub oList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles oList.SelectionChanged
        RaiseEvent NodeSelectionChanged(Me, oList.SelectedItem)

    End Sub

    Public Event NodeDoubleClick (sender As ucWPFList, node As clRowData)

    Private Sub oList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) 
        Dim oPanel As FrameworkElement
        ' OriginalSource is the innermost element hit, and its DataContext is inherited from the
        ' row item; clicks on parts without a clRowData context raise nothing.
        oPanel = CType(e.OriginalSource, FrameworkElement)
        If TypeOf oPanel.DataContext Is clRowData Then
            RaiseEvent NodeDoubleClick(Me, oPanel.DataContext)
        End If
    End Sub

    Public Property SelectedRow As clRowData
        Get
            Try
                If oList.SelectedItem Is Nothing Then Return Nothing
                Return oList.SelectedItem
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As clRowData)
            ' Searches only when the requested row differs from the current one; if no item
            ' compares equal, the selection stays as it was.
            If SelectedRow Is Nothing OrElse Not SelectedRow = value Then
                For Each oNode As clRowData In CType(oList.DataContext, IEnumerable(Of clRowData))
                    If oNode = value Then
                        oList.SelectedItem = oNode
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property
    Public Property SelectedIdentifier As clRowIdentifier
        Get
            Return SelectedRow
        End Get
        Set(value As clRowIdentifier)
            ' Same search as SelectedRow, but matches on Identifier, so a row can be selected from
            ' its identifier alone.
            If SelectedRow Is Nothing OrElse Not SelectedRow.Identifier = value Then
                For Each oNode As clRowData In CType(oList.DataContext, IEnumerable(Of clRowData))
                    If oNode.Identifier = value Then
                        oList.SelectedItem = oNode
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property
End Class
End Namespace

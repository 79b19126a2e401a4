' Stacks several pages vertically in one window using a chain of horizontal splitters. Each
' splitter's Panel1 holds one page, and its Panel2 holds either the next splitter or, for the last
' page, that page. Pages before the last get a fixed height taken from their own minimum size,
' while the last takes the remaining height. Save, Fill and InitializeControls walk the chain
' recursively and forward to every frmDataPaneForm page. The first page is always requested
' without lazy loading.
Imports System.Windows.Forms

Public Class frmDataPaneStack
  Inherits frmDataPaneForm
  Public Sub New(ctrDataExplorer As ucDataExplorer, strCaption As String, arrPages As ucDataExplorer.clPageList, Optional bEnableLazyLoad As Boolean = False)
    MyBase.New(ctrDataExplorer)
    Text = strCaption
    Me.Name = TypeName(Me)
    Initialized = True

    ' An empty list creates no splitter, so Save, Fill and GetForm later find no pages.
    If arrPages.Count = 0 Then Exit Sub
    SuspendLayout()
    Dim nTotalHeight As Integer = 0

    Dim ctrFirstSplitter = CreateSplitContainer()
    Controls.Add(ctrFirstSplitter)
    Dim ctrCurrentSplitter = ctrFirstSplitter
    Dim nCurrentElementCount = 1

    Dim nInitialSplitterDistance As Integer = 0

    For Each oPageDesc In arrPages
      'Set Parent to either Panel1 or Panel2 of current splitter
      Dim oCurrentPanel As Panel = Nothing
      Dim bFirstElement As Boolean = False
      Dim bFixedSize As Boolean = False

      ' Panel1 is empty only for the first page, on the first splitter.
      If ctrCurrentSplitter.Panel1.Controls.Count = 0 Then
        oCurrentPanel = ctrCurrentSplitter.Panel1
        bFirstElement = True
        bFixedSize = True
      Else
        ' Example with three pages: page 1 goes to S1.Panel1; page 2 (count 2 < 3) goes to a new
        ' S2.Panel1 nested in S1.Panel2; page 3 goes to S2.Panel2. With two pages, the second goes
        ' straight into S1.Panel2.
        If nCurrentElementCount < arrPages.Count Then
          Dim ctrNewSplitter = CreateSplitContainer()
          ctrCurrentSplitter.Panel2.Controls.Add(ctrNewSplitter)
          ctrCurrentSplitter = ctrNewSplitter
          oCurrentPanel = ctrCurrentSplitter.Panel1
          bFixedSize = True
        Else
          oCurrentPanel = ctrCurrentSplitter.Panel2
        End If
      End If

      Dim oPage = oPageDesc.GetPage(ctrDataExplorer, bEnableLazyLoad AndAlso bFirstElement = False)
      If arrPages.Count = nCurrentElementCount Then
        oCurrentPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The last page grows the form by the shortfall, but only while the form has no parent.
        If Me.ClientSize.Height - nTotalHeight < oPage.Height Then
          If Me.Parent Is Nothing Then
            Me.Height += oPage.Height - (Me.ClientSize.Height - nTotalHeight)
          End If
        End If
        ' Example: client height 600 with 250 used gives 350; anything under 50 becomes 50.
        oCurrentPanel.Size = New Size(Me.ClientSize.Width, mdTools.Max(Me.ClientSize.Height - nTotalHeight, 50))
      Else
        oCurrentPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Height comes from the page's minimum height, with a floor of 50.
        oCurrentPanel.Size = New Size(Me.ClientSize.Width, mdTools.Max(oPage.MinimumSize.Height, 50))
      End If
      oCurrentPanel.MinimumSize = oCurrentPanel.Size
      If bFixedSize Then
        ' The minimum goes to whichever splitter side holds this panel.
        ctrCurrentSplitter.Panel1MinSize = oCurrentPanel.MinimumSize.Height
      Else
        ctrCurrentSplitter.Panel2MinSize = oCurrentPanel.MinimumSize.Height
      End If
      oPage.LoadAsSubControl(oCurrentPanel, True)
      oPage.Location = New Point(0, 0)

      ' Records the panel's bottom edge within its splitter; for the first page this becomes the
      ' first splitter's distance.
      nTotalHeight = oCurrentPanel.Bottom
      If bFirstElement Then
        nInitialSplitterDistance = nTotalHeight
      End If
      RegisterEvents(oPage)
      nCurrentElementCount += 1
    Next

    MinimumSize = New Size(nTotalHeight, MinimumSize.Width)

    AutoScroll = True
    ResumeLayout()

    ' Applied after layout resumes, and only when different, so the first division sits right
    ' below the first page.
    If ctrFirstSplitter.SplitterDistance <> nInitialSplitterDistance Then
      ctrFirstSplitter.SplitterDistance = nInitialSplitterDistance
    End If
  End Sub

  Private Function CreateSplitContainer() As ucSplitter
    Dim ctrReturn = New ucSplitter With {.Margin = New Padding(0), .Padding = New Padding(0), .Location = New Point(0, 0), .Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
    ctrReturn.Panel1.AutoScroll = True
    ctrReturn.Panel2.AutoScroll = True
    Return ctrReturn
  End Function

  Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    For Each oForm In GetAllDataPaneForms()
      oForm.Save(oSaveSession)
    Next
  End Sub

  Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
    InitializeControls()

    For Each oForm In GetAllDataPaneForms()
      oForm.Fill(nMode, oIdentifier)
    Next
  End Sub

  Public Function GetForm(nIndex As Integer) As frmDataPaneForm
    ' Indexes follow stacking order from top to bottom; an out-of-range index throws
    ' ArgumentOutOfRangeException.
    Return GetAllDataPaneForms()(nIndex)
  End Function

  Private Function GetAllDataPaneForms() As List(Of frmDataPaneForm)
    Dim arrReturn As New List(Of frmDataPaneForm)
    ' Only the first child of each panel is examined, and recursion follows Panel2 down the chain.
    For Each oSplitter In Controls.OfType(Of ucSplitter)()
      arrReturn.AddRange(GetDataPaneFormsFromSplitter(oSplitter))
    Next
    Return arrReturn
  End Function

  Private Function GetDataPaneFormsFromSplitter(oSplitter As ucSplitter) As List(Of frmDataPaneForm)
    Dim arrReturn As New List(Of frmDataPaneForm)
    If oSplitter.Panel1.Controls.Count > 0 AndAlso TypeOf (oSplitter.Panel1.Controls(0)) Is frmDataPaneForm Then
      arrReturn.Add(CType(oSplitter.Panel1.Controls(0), frmDataPaneForm))
    End If
    If oSplitter.Panel2.Controls.Count > 0 Then
      If TypeOf (oSplitter.Panel2.Controls(0)) Is frmDataPaneForm Then
        arrReturn.Add(CType(oSplitter.Panel2.Controls(0), frmDataPaneForm))
      ElseIf TypeOf (oSplitter.Panel2.Controls(0)) Is ucSplitter Then
        arrReturn.AddRange(GetDataPaneFormsFromSplitter(CType(oSplitter.Panel2.Controls(0), ucSplitter)))
      End If
    End If
    Return arrReturn
  End Function
  ''' <summary>
  ''' The base does nothing, then each nested page initializes itself.
  ''' </summary>
  Friend Overrides Sub InitializeControls()
    MyBase.InitializeControls()
    For Each oForm In GetAllDataPaneForms()
      oForm.InitializeControls()
    Next
  End Sub
End Class

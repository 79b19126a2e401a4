Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design

Namespace Design
''' <summary>
''' Designer-Class for adding verbs to the control
''' </summary>
''' <remarks></remarks>
Public Class ucTabManagerDesigner
    Inherits ParentControlDesigner
    'private fields
    Private m_verbs As New DesignerVerbCollection
    Private m_DesignerHost As IDesignerHost

    Private ReadOnly Property HostControl() As ucTabManager
        Get
            Return CType(Control, ucTabManager)
        End Get
    End Property

    Sub New()
        MyBase.New()

        Dim DV_AddPanel As New DesignerVerb("Add MangedPanel", AddressOf OnAddPanel)
        Dim DV_RemovePanel As New DesignerVerb("Remove ManagedPanel", AddressOf OnRemovePanel)
        Dim DV_PrevPanel As New DesignerVerb("Prev Panel", AddressOf OnPrevPanel)
        Dim DV_NextPanel As New DesignerVerb("Next Panel", AddressOf OnNextPanel)

        m_verbs.AddRange(New DesignerVerb() {DV_AddPanel, DV_RemovePanel,
                                             DV_PrevPanel, DV_NextPanel})
    End Sub
    Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
        Get
            Return m_verbs
        End Get
    End Property
    Public ReadOnly Property DesignerHost() As System.ComponentModel.Design.IDesignerHost
        Get
            If m_DesignerHost Is Nothing Then _
                m_DesignerHost = CType(GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost)

            Return m_DesignerHost
        End Get
    End Property
    Private Sub OnPrevPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Call HostControl.ShowPrevPanel()
    End Sub
    Private Sub OnNextPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Call HostControl.ShowNextPanel()
    End Sub
    Private Sub OnAddPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Call HostControl.MainControl.Controls.Add(CType(DesignerHost.CreateComponent(GetType(ucTabManagerPanel)), Control))
    End Sub
    Private Sub OnRemovePanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim selIdx As Integer

        If HostControl.GetSelectedPanel Is Nothing Then Return

        selIdx = HostControl.GetSelectedIndex - 1
        HostControl.SetSelectedIndex(selIdx)
        DesignerHost.DestroyComponent(HostControl.GetSelectedPanel)
    End Sub
    Protected Overrides Sub PostFilterProperties(ByVal properties As System.Collections.IDictionary)
        properties.Remove("AutoScroll")
        properties.Remove("AutoScrollMargin")
        properties.Remove("AutoScrollMinSize")
        properties.Remove("Text")
        MyBase.PostFilterProperties(properties)
    End Sub
    Public Overrides Sub OnSetComponentDefaults()
        Call HostControl.MainControl.Controls.Add(CType(DesignerHost.CreateComponent(GetType(ucTabManagerPanel)), Control))
        Call HostControl.MainControl.Controls.Add(CType(DesignerHost.CreateComponent(GetType(ucTabManagerPanel)), Control))

        Dim t As ucTabManager = CType(Control, ucTabManager)
        t.MainControl.Controls(0).Text = t.MainControl.Controls(0).Name
        t.MainControl.Controls(1).Text = t.MainControl.Controls(1).Name
        HostControl.SetSelectedPanel(CType(t.MainControl.Controls(0), ucTabManagerPanel))
    End Sub

End Class
''' <summary>
''' Designer-Class for adding verbs to the panels
''' </summary>
''' <remarks></remarks>
Public Class ucTabManagerPanelDesigner
    Inherits ScrollableControlDesigner
    'private fields
    Private m_verbs As New DesignerVerbCollection
    'create verbs
    Public Sub New()
        MyBase.New()
        Dim DV_PrevPanel As New DesignerVerb("Prev Panel", AddressOf OnPrevPanel)
        Dim DV_NextPanel As New DesignerVerb("Next Panel", AddressOf OnNextPanel)
        Dim DV_SelectPanel As New DesignerVerb("Select me", AddressOf OnSelectPanel)
        m_verbs.AddRange(New DesignerVerb() {DV_PrevPanel, DV_NextPanel, DV_SelectPanel})
    End Sub
    Private Sub OnSelectPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            CType(Control.Parent.Parent, ucTabManager).SetSelectedPanel(CType(Me.Control, ucTabManagerPanel))
        Catch ex As Exception
            Call SilentlyIgnoreException(ex)
        End Try
    End Sub
    Private Sub OnPrevPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            'the call to the parent's manipulating the panel stuff
            CType(Control.Parent.Parent, ucTabManager).ShowPrevPanel()
        Catch ex As Exception
            Call SilentlyIgnoreException(ex)
        End Try
    End Sub
    Private Sub OnNextPanel(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            'the call to the parent's manipulating the panel stuff
            CType(Control.Parent.Parent, ucTabManager).ShowNextPanel()
        Catch ex As Exception
            Call SilentlyIgnoreException(ex)
        End Try
    End Sub
    'declare verbs to the base class
    Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
        Get
            Return m_verbs
        End Get
    End Property
    'remove not needed properties from the property window
    Protected Overrides Sub PostFilterProperties(ByVal properties As System.Collections.IDictionary)
        properties.Remove("Anchor")
        properties.Remove("Location")
        properties.Remove("Text")
        properties.Remove("TabStop")
        properties.Remove("TabIndex")
        MyBase.PostFilterProperties(properties)
    End Sub
    'overide the OnPaintAdornments-Event to draw a border in design mode
    Protected Overrides Sub OnPaintAdornments(ByVal pe As System.Windows.Forms.PaintEventArgs)
        Dim clrBorder As Color
        Dim bp As Pen

        MyBase.OnPaintAdornments(pe)
        'select backcolor for borderline
        If (Control.BackColor.GetBrightness >= 0.5) Then
            clrBorder = ControlPaint.Dark(Control.BackColor)
        Else
            clrBorder = Color.White
        End If
        bp = New Pen(clrBorder)
        'get the controls bounding box
        Dim rect As Rectangle = Control.ClientRectangle
        rect.Width -= 1
        rect.Height -= 1
        'set the dashstyle
        bp.DashStyle = DashStyle.Dash
        'draw it
        pe.Graphics.DrawRectangle(bp, rect)
        'cleanup
        Call bp.Dispose()
    End Sub
    'set some default values when the component is dragged from the toolbox
    Public Overrides Sub OnSetComponentDefaults()
        MyBase.InitializeNewComponent(Nothing)
        Me.Control.Visible = True
        Me.Control.Anchor = AnchorStyles.None
        Me.Control.Dock = DockStyle.None
    End Sub
End Class
End Namespace

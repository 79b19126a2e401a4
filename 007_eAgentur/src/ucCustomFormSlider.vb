' Exposes a TrackBar position as a decimal scaled by Multiplier, with a range of 0 to 100 and
' ticks every 20. Reading Data multiplies the integer position by Multiplier. Writing Data divides
' by Multiplier, rounds with RoundKfmDec to zero decimals and assigns the result to Value. For
' example, with Multiplier 0.5, writing 12.3 gives 24.6, which rounds to position 25 and reads
' back as 12.5.
Imports mimevel.common.Exceptions

<System.ComponentModel.Designer("System.Windows.Forms.Design.ControlDesigner, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
Public Class ucCustomFormSlider
    Inherits TrackBar
    Implements ICustomFormControl


    Private moExtension As New clCustomFormControlExtension(Me)

    Public Property Multiplier As Decimal = 1 'damit nicht immer mit 100 multipliziert werden muss kann +/- eins an der Erfassung verändert werden und der Multiplikator bestimmt die Schrittgröße

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return MakeDecimal(MyBase.Value, Nothing) * Multiplier
        End Get
        Set(value As Object)

            ' Checked before the division, so a zero multiplier raises MimevelException rather
            ' than DivideByZeroException.
            If Multiplier = 0 Then
                Throw New MimevelException("Slider: Multiplier is zero")
            End If

            ' TrackBar rejects positions outside Minimum to Maximum with
            ' ArgumentOutOfRangeException. With Multiplier 1, writing 150 throws.
            MyBase.Value = MakeInt(RoundKfmDec(MakeDecimal(value, Nothing) / Multiplier, 0))

        End Set
    End Property

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        MyBase.Select()
    End Sub

    Public Sub New()
        MyBase.Maximum = 100
        MyBase.Minimum = 0
        MyBase.TickFrequency = 20
        MyBase.TickStyle = TickStyle.TopLeft
    End Sub

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "Slider"
        End Get
    End Property
End Class

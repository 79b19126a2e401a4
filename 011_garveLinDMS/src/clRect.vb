''' <summary>
''' Mutable wrapper around a System.Drawing.Rectangle. Its public parameterless constructor and
''' settable X, Y, Width and Height let the XmlSerializer used by clFormDefinition round-trip it.
''' The read-only Rectangle property is skipped by that serializer, and because Rectangle is a
''' structure it returns a copy, so changing that copy does not change this object.
''' </summary>
Public Class clRect
    Private moRectangle As Rectangle

    Public Sub New()

    End Sub

    Public Sub New(nX As Integer, nY As Integer, nWidth As Integer, nHeight As Integer)
        moRectangle = New Rectangle(nX, nY, nWidth, nHeight)
    End Sub

    Public Sub New(oLocation As Point, oSize As Size)
        moRectangle = New Rectangle(oLocation, oSize)
    End Sub

    Public Sub New(oRectangle As Rectangle)
        moRectangle = oRectangle
    End Sub

    Public Property X As Integer
        Get
            Return moRectangle.X
        End Get
        Set(value As Integer)
            moRectangle.X = value
        End Set
    End Property

    Public Property Y As Integer
        Get
            Return moRectangle.Y
        End Get
        Set(value As Integer)
            moRectangle.Y = value
        End Set
    End Property

    Public Property Width As Integer
        Get
            Return moRectangle.Width
        End Get
        Set(value As Integer)
            moRectangle.Width = value
        End Set
    End Property

    Public Property Height As Integer
        Get
            Return moRectangle.Height
        End Get
        Set(value As Integer)
            moRectangle.Height = value
        End Set
    End Property

    Public ReadOnly Property Rectangle As Rectangle
        Get
            Return moRectangle
        End Get
    End Property
End Class

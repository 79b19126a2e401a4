' Checks that resource icons load and repeat lookups return the cached instance.
Imports System.Collections.Generic
Imports System.Drawing
Imports Xunit

Public Class InstancesTests
    <Fact>
    Public Sub IconOfKnownNameIsLoadedAndUnknownNameFails()
        Dim oIcon As Icon = mimevel.res.Instances.Icon("eAgentur")
        Assert.True(oIcon.Width > 0)
        Assert.Same(oIcon, mimevel.res.Instances.Icon("eAgentur"))
        Assert.NotNull(mimevel.res.Instances.Bitmap("search_16", True))
        ' An unknown name throws instead of returning Nothing.
        Assert.Throws(Of KeyNotFoundException)(Function() mimevel.res.Instances.Icon("no_such_icon"))
    End Sub
End Class

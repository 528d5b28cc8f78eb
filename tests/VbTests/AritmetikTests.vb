Imports Utility

Public Class AritmetikTests
    Inherits TestBase

    <Fact>
    Public Sub RoundsEachKindToItsPlaces()
        Dim a = Aritmetik.GetInstance
        ' 100/3 is 33.333… and must give 33.33; 0.125 stays 0.125; 1.0000001 becomes exactly 1.
        Assert.Equal(33.33D, a.YuvarlaSatir(100D / 3D))
        Assert.Equal(0.125D, a.YuvarlaFaturaIskonto(12.5D / 100D))
        Assert.Equal(1D, a.YuvarlaDoviz(1.0000001D))
    End Sub
End Class

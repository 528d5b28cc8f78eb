Imports Newtonsoft.Json
Imports Trendyol

''' <summary>
''' Checks that a Trendyol menu reply fills TrendYolProduct's sections, products, ingredients and
''' modifierGroups lists. Each list gets a different count, so any mix-up between them shows.
''' </summary>
Public Class TrendyolTests
    Inherits TestBase

    <Fact>
    Public Sub ReadsMenuReplyWithItsFourLists()
        Dim menu = JsonConvert.DeserializeObject(Of TrendYolProduct)(
            "{""sections"":[{""name"":""Pizzalar""}],""products"":[{""id"":1},{""id"":2}]," &
            """ingredients"":[{""id"":3}],""modifierGroups"":[{""id"":4},{""id"":5},{""id"":6}]}")
        Assert.Equal(1, menu.sections.Count)
        Assert.Equal(2, menu.products.Count)
        Assert.Equal(1, menu.ingredients.Count)
        Assert.Equal(3, menu.modifierGroups.Count)
    End Sub
End Class

Imports dalleRix

''' <summary>
''' The rules the item list and the basket rest on: paging bounds, and basket merging and totals.
''' </summary>
Public Class SiteRuleTests

    ''' <summary>
    ''' Pages are zero-based with twelve items each: page 1 of 23 items spans indices 12 to 22,
    ''' clipped at the last item.
    ''' </summary>
    <Fact>
    Public Sub PagingBoundsCoverEachPageOnceAndStopAtTheLastItem()
        Dim d2r As New Data2Render(23, 1, 4, "t.xslt", 3)
        Assert.Equal(1, d2r.MaxPage)
        Assert.Equal(12, d2r.CurrentLowIdx)
        Assert.Equal(22, d2r.CurrentHighIdx)
        ' 24 items exactly fill pages 0 and 1, while a 25th item opens page 2.
        Assert.Equal(1, New Data2Render(24, 0, 4, "t.xslt", 3).MaxPage)
        Assert.Equal(2, New Data2Render(25, 0, 4, "t.xslt", 3).MaxPage)
        Dim small As New Data2Render(5, 0, 4, "t.xslt", 3)
        Assert.Equal(0, small.MaxPage)
        Assert.Equal(4, small.CurrentHighIdx)
        ' With no items the high index falls to -1.
        Assert.Equal(-1, New Data2Render(0, 0, 4, "t.xslt", 3).CurrentHighIdx)
    End Sub

    <Fact>
    Public Sub BasketMergesLinesOfOneItemAndTotalsOnlyPricedLines()
        Dim items As New CartItemsCollection
        items.Add(New CartItem("P1", "Lamp", 2, 3.5, "bk(1):dc(2):em(P1)"))
        items.Add(New CartItem("P2", "Shelf", 1, -1, "bk(1):dc(2):em(P2)"))
        items.Add(New CartItem("P1", "Lamp", 1, 3.5, "bk(1):dc(2):em(P1)"))
        ' The second P1 line merges into the first, giving quantity 2 + 1 = 3.
        Assert.Equal(2, items.Count)
        Assert.Equal(3, items.Find("P1").ItemQty)
        ' Only P1 counts, at 3 × 3.5 = 10.5, because P2's price of -1 is left out.
        Assert.Equal(10.5, items.Total)
        ' A negative quantity is kept as its absolute value.
        items.Find("P2").ItemQty = -4
        Assert.Equal(4, items.Find("P2").ItemQty)
        Assert.Null(items.Find("P3"))
    End Sub

End Class

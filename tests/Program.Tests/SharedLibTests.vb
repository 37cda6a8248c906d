Imports SharedLib

''' <summary>
''' The navigation targets, page names and search setup that the web site and the Designer share.
''' </summary>
Public Class SharedLibTests

    <Fact>
    Public Sub CommandTargetParsesAllThreePartsAndWritesThemBack()
        ' The three prefixed parts are read into the book, doc and element UIDs, and ToString
        ' joins them back into the same text.
        Dim ct As New CommandTarget("bk(1):dc(2):em(3)")
        Assert.Equal(New String() {"1", "2", "3"}, New String() {ct.BookUID, ct.DocUID, ct.ElementUID})
        Assert.Equal("bk(1):dc(2):em(3)", ct.ToString())
    End Sub

    <Fact>
    Public Sub CommandTargetDefaultsMissingBookAndDocAndKeepsTheFirstOfARepeatedPrefix()
        ' The prefix is matched without regard to case and spaces inside the brackets are trimmed.
        ' The missing book becomes "*", and the missing element stays Nothing and is left out of
        ' ToString.
        Dim ct As New CommandTarget("DC( 7 )")
        Assert.Equal("*", ct.BookUID)
        Assert.Equal("7", ct.DocUID)
        Assert.Null(ct.ElementUID)
        Assert.Equal("bk(*):dc(7)", ct.ToString())
        ' A repeated dc keeps its first value, 4, but a fourth part makes the constructor throw.
        Assert.Equal("4", New CommandTarget("dc(4):dc(5)").DocUID)
        Assert.Throws(Of Exception)(Function() New CommandTarget("bk(1):dc(2):em(3):em(4)"))
        ' With all three parts empty, ToString returns Nothing.
        Assert.Null(New CommandTarget(String.Empty, String.Empty, String.Empty).ToString())
    End Sub

    <Fact>
    Public Sub CreateVPAddressMakesALowerCasePageName()
        ' The leading space is dropped, each space and the slash become hyphens (" / " gives
        ' "---"), the text is lower-cased and ".aspx" is added.
        Assert.Equal("my-book---part-1.aspx", UtilityFunctions.CreateVPAddress(" My Book / Part 1"))
        ' The characters ?, : and # are each replaced by a hyphen.
        Assert.Equal("a-b-c-d.aspx", UtilityFunctions.CreateVPAddress("A?B:C#D"))
    End Sub

    <Fact>
    Public Sub SearchSetupFindsAnItemByItsUIDNotItsName()
        Dim setup As New SearchSetupCollection
        setup.Add(New SearchSetupItem(1, "2", ".//description"))
        setup.Add(New SearchSetupItem(2, "Articles", ".//para"))
        ' The first item is named "2" but has UID 1, so FindByUID("2") must return the item whose
        ' UID is 2.
        Assert.Equal("Articles", setup.FindByUID("2").ItemName)
        Assert.Null(setup.FindByUID("3"))
    End Sub

End Class

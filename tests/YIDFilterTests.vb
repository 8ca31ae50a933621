Imports MaasOne.YahooManaged.Finance.NonAPI
Imports MaasOne.YahooManaged.Finance.Support
Imports Xunit
Imports YahooManaged_TestApp_WPF_Controls

Public Class YIDFilterTests

    <Fact>
    Public Sub KeywordHidesItemsWhoseIDAndNameLackItAndRefreshesTheView()
        ' The keywords below match Microsoft only through its Name and BMW only through its ID
        ' "BMW.DE", each in another case, so both fields and case-blind matching are covered.
        Dim msft As New YID(New IDSearchData With {.ID = "MSFT", .Name = "Microsoft Corporation"})
        Dim bmw As New YID(New IDSearchData With {.ID = "BMW.DE", .Name = "Bayerische Motoren Werke"})
        Dim filter As New YIDFilter
        Dim changed As New List(Of String)
        AddHandler filter.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

        ' Before any keyword is set, every item passes.
        Assert.True(filter.Filter(msft) AndAlso filter.Filter(bmw))
        filter.Keyword = "micro"
        Assert.True(filter.Filter(msft))
        Assert.False(filter.Filter(bmw))
        filter.Keyword = "bmw"
        Assert.True(filter.Filter(bmw))
        Assert.False(filter.Filter(msft))
        ' Each Keyword assignment raises one PropertyChanged named "Keyword", and the Filter calls
        ' raise none.
        Assert.Equal({"Keyword", "Keyword"}, changed)
    End Sub

End Class

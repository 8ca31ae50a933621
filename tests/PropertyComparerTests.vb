Imports System.ComponentModel
Imports BaseControls
Imports Xunit

Public Class PropertyComparerTests

    Public Class Inner
        Public Property B As Integer
    End Class

    Public Class Outer
        Public Property A As Inner
        Public Property Name As String
        Public Property Rank As Integer
    End Class

    ''' <summary>
    ''' Every item gets an Inner, so the "A.B" path always has a value to compare.
    ''' </summary>
    Private Shared Function Item(name As String, rank As Integer, b As Integer) As Outer
        Return New Outer With {.Name = name, .Rank = rank, .A = New Inner With {.B = b}}
    End Function

    ''' <summary>
    ''' List.Sort calls Compare as a Comparison delegate; the sort is not stable, so each test uses
    ''' items that the descriptions fully order, leaving no tie whose outcome could vary.
    ''' </summary>
    Private Shared Function Sorted(cmp As PropertyComparer, ParamArray items As Object()) As List(Of Object)
        Dim lst As New List(Of Object)(items)
        lst.Sort(AddressOf cmp.Compare)
        Return lst
    End Function

    <Fact>
    Public Sub SortsByNestedPathAndDirection()
        Dim x = Item("x", 0, 3), y = Item("y", 0, 1), z = Item("z", 0, 2)
        Dim cmp As New PropertyComparer()
        ' Ascending by Inner.B gives y (1), z (2), x (3).
        cmp.SortDescriptions.Add(New PropertySortDescription("A.B", GetType(Outer), ListSortDirection.Ascending))
        Assert.Equal(New Object() {y, z, x}, Sorted(cmp, x, y, z))
        ' Only the direction of the existing description changes, and the next sort follows it, so
        ' the comparer reads the direction each time it compares.
        cmp.SortDescriptions(0).Direction = ListSortDirection.Descending
        Assert.Equal(New Object() {x, z, y}, Sorted(cmp, x, y, z))
        Assert.Equal("A.B", cmp.SortDescriptions(0).FullName)
    End Sub

    <Fact>
    Public Sub TieOnFirstDescriptionIsDecidedByTheNext()
        ' The variable names differ from the Name values: Rank ascending puts c (0) first, then a
        ' and b tie at 1 and Name descending puts a ("b") before b ("a"), giving c, a, b.
        Dim a = Item("b", 1, 0), b = Item("a", 1, 0), c = Item("c", 0, 0)
        Dim cmp As New PropertyComparer()
        cmp.SortDescriptions.Add(New PropertySortDescription("Rank", GetType(Outer)))
        cmp.SortDescriptions.Add(New PropertySortDescription("Name", GetType(Outer), ListSortDirection.Descending))
        Assert.Equal(New Object() {c, a, b}, Sorted(cmp, a, b, c))
    End Sub

    <Fact>
    Public Sub DifferentTypesOrNothingCompareEqualAndNoDescriptionsUseIComparable()
        Dim cmp As New PropertyComparer()
        ' With no descriptions, values of different types, Nothing, and two Outer objects (not
        ' IComparable) all compare as 0, while integers still sort by their own order.
        Assert.Equal(0, cmp.Compare(1, "1"))
        Assert.Equal(0, cmp.Compare(Nothing, 5))
        Assert.Equal(0, cmp.Compare(Item("a", 0, 0), Item("b", 0, 0)))
        Assert.Equal(New Object() {1, 2, 3}, Sorted(cmp, 3, 1, 2))
        cmp.SortDescriptions.Add(New PropertySortDescription("Name", GetType(Outer)))
        ' With a description, a Nothing property value against "b" also gives 0.
        Assert.Equal(0, cmp.Compare(Item(Nothing, 0, 0), Item("b", 0, 0)))
    End Sub

    <Fact>
    Public Sub ClearingTheDescriptionsTellsTheListeners()
        Dim cmp As New PropertyComparer()
        cmp.SortDescriptions.Add(New PropertySortDescription("Name", GetType(Outer)))
        Dim names As New List(Of String)
        AddHandler cmp.PropertyChanged, Sub(sender, e) names.Add(e.PropertyName)
        ' Clear raises exactly one PropertyChanged, named "SortDescriptions", and not one per
        ' removed description.
        cmp.SortDescriptions.Clear()
        Assert.Equal({"SortDescriptions"}, names)
    End Sub

    <Fact>
    Public Sub UnknownPropertyIsRejected()
        ' Both a path segment that Outer's types lack and an empty path throw at construction,
        ' before any comparison.
        Assert.Throws(Of ArgumentException)(Function() New PropertySortDescription("A.C", GetType(Outer)))
        Assert.Throws(Of ArgumentException)(Function() New PropertySortDescription("", GetType(Outer)))
    End Sub

End Class

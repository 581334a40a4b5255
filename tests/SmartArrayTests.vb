Imports PointConstruct.RhLib.Collections

Public Class SmartArrayTests
    ''' <summary>
    ''' Reads items by index up to Count, so the result reflects only the array's live items.
    ''' </summary>
    Private Shared Function Values(ByVal arr As SmartInt32Array) As Integer()
        Return Enumerable.Range(0, arr.Count).Select(Function(i) arr(i)).ToArray()
    End Function
    Private Shared Function Make(ByVal ParamArray items() As Integer) As SmartInt32Array
        Dim arr As New SmartInt32Array()
        arr.Add(items)
        Return arr
    End Function

    <Fact>
    Public Sub RemoveDuplicatesDropsEveryCopyOrKeepsTheFirst()
        Dim both As SmartInt32Array = Make(3, 1, 3, 2, 3)
        ' With True, every value that occurs more than once is removed: 3 occurs three times, so
        ' 1,2 remain.
        both.RemoveDuplicates(True)
        Assert.Equal({1, 2}, Values(both))
        Dim keepOne As SmartInt32Array = Make(3, 1, 3, 2, 3)
        ' With False, the first copy is kept in its place, which gives 3,1,2.
        keepOne.RemoveDuplicates(False)
        Assert.Equal({3, 1, 2}, Values(keepOne))
    End Sub

    <Fact>
    Public Sub RemoveSortedDuplicatesSortsThenComparesNeighbours()
        Dim both As SmartInt32Array = Make(5, 2, 5, 1)
        ' Sorting gives 1,2,5,5. With True both 5s are removed, leaving 1,2.
        both.RemoveSortedDuplicates(True)
        Assert.Equal({1, 2}, Values(both))
        Dim keepOne As SmartInt32Array = Make(5, 2, 5, 1)
        keepOne.RemoveSortedDuplicates(False)
        ' With False, one 5 remains after sorting, which gives 1,2,5.
        Assert.Equal({1, 2, 5}, Values(keepOne))
    End Sub

    <Fact>
    Public Sub AddContainsAndCopyToKeepToTheLiveItems()
        Dim source As SmartInt32Array = Make(1, 2, 3)
        ' Removing the last item leaves 1,2, and Contains must no longer find 3.
        source.RemoveLast_N_Items(1)
        Assert.False(source.Contains(3))
        Dim target As New SmartInt32Array()
        target.Add(New Integer() {})
        ' Adding an empty array adds nothing. Adding the source adds only its two live items.
        target.Add(source)
        Assert.Equal({1, 2}, Values(target))
        Dim copied(0) As Integer
        ' Copying an empty array into a one-slot array must not throw.
        Call New SmartInt32Array().CopyTo(copied, 0)
    End Sub
End Class

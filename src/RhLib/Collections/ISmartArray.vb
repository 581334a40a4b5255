' Extends ISimpleArray of comparable items with Sort and two duplicate-removal methods, each
' taking an optional bRemoveBoth flag that defaults to True.
Namespace RhLib.Collections
    Public Interface ISmartArray(Of T As IComparable)
        Inherits ISimpleArray(Of T)

        Sub Sort()
        Sub RemoveDuplicates(Optional ByVal bRemoveBoth As Boolean = True)
        Sub RemoveSortedDuplicates(Optional ByVal bRemoveBoth As Boolean = True)

    End Interface
End Namespace

' Lets bound controls sort a BindingList by a property of its items. ApplySortCore sorts the
' backing List(Of T) in place with PropertyComparer, which reads the named property from each item
' by reflection and compares the values with Comparer.Default, then raises a Reset so bound views
' redraw. The constructor copies the input into a new List(Of T), which the sort relies on.
Imports System.ComponentModel
Imports System.Reflection
Namespace Support
Public Class SortableBindingList(Of T)
    Inherits BindingList(Of T)

    Private _isSorted As Boolean
    Private _sortDirection As ListSortDirection
    Private _sortProperty As PropertyDescriptor

    Protected Overrides ReadOnly Property SupportsSortingCore() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property SortDirectionCore() As ListSortDirection
        Get
            Return _sortDirection
        End Get
    End Property

    Protected Overrides ReadOnly Property SortPropertyCore() As PropertyDescriptor
        Get
            Return _sortProperty
        End Get
    End Property

    Protected Overrides Sub ApplySortCore(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection)
        ' Items is the list handed to the base constructor; the only constructor supplies a
        ' List(Of T), so the cast succeeds for instances built here.
        Dim items As List(Of T) = TryCast(Me.Items, List(Of T))
        Dim pc As PropertyComparer(Of T)

        If items IsNot Nothing Then
            pc = New PropertyComparer(Of T)(prop.Name, direction)

            ' List.Sort is not stable, so items with equal values may change their relative order.
            items.Sort(pc)
            _isSorted = True
            _sortDirection = direction
            _sortProperty = prop
        Else
            _isSorted = False
        End If

        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))

    End Sub


    Protected Overrides ReadOnly Property IsSortedCore() As Boolean
        Get
            Return _isSorted
        End Get
    End Property

    ''' <summary>
    ''' Only clears the flag; the items keep their sorted order.
    ''' </summary>
    Protected Overrides Sub RemoveSortCore()
        _isSorted = False
    End Sub
    Public Sub New(ByVal list As ICollection(Of T))
        MyBase.New(New List(Of T)(list))

    End Sub
End Class

Public Class PropertyComparer(Of T)
    Implements IComparer(Of T)

    Private _property As PropertyInfo
    Private _sortDirection As ListSortDirection

    Public Sub New(ByVal sortProperty As String, ByVal sortDirection As ListSortDirection)
        _property = GetType(T).GetProperty(sortProperty)
        _sortDirection = sortDirection
    End Sub


    Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
        Dim valueX As Object = _property.GetValue(x, Nothing)
        Dim valueY As Object = _property.GetValue(y, Nothing)

        If _sortDirection = ListSortDirection.Ascending Then
            ' Comparer.Default orders Nothing before any value and throws when the values are not
            ' comparable; descending just swaps the arguments.
            Return Comparer.Default.Compare(valueX, valueY)
        Else
            Return Comparer.Default.Compare(valueY, valueX)
        End If

    End Function
End Class
End Namespace

Imports System.ComponentModel

''' <summary>
''' A list bound to a grid that the grid can sort by any column (property) of T.
''' </summary>
Public Class SortList(Of T)
    Inherits BindingList(Of T)

    ''' <summary>
    ''' Set by ApplySortCore, cleared by RemoveSortCore; direction and property keep the last sort
    ''' after clearing.
    ''' </summary>
    Private _ordenado As Boolean
    Private _direccion As ListSortDirection
    Private _propiedad As PropertyDescriptor

    ''' <summary>
    ''' The base wraps this same List, so the cast in ApplySortCore holds and sorting reorders the
    ''' caller's list.
    ''' </summary>
    Public Sub New(ByVal lista As List(Of T))
        MyBase.New(lista)
    End Sub

    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property IsSortedCore As Boolean
        Get
            Return _ordenado
        End Get
    End Property
    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        Get
            Return _direccion
        End Get
    End Property
    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        Get
            Return _propiedad
        End Get
    End Property

    Protected Overrides Sub ApplySortCore(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection)
        Dim lista = DirectCast(Items, List(Of T))
        ' Stable sort on the column value via the default object comparer: values 3, 1, 2 become
        ' 1, 2, 3, reversed to 3, 2, 1 when descending.
        Dim orden = lista.OrderBy(Function(x) prop.GetValue(x), Comparer(Of Object).Default).ToList
        If direction = ListSortDirection.Descending Then orden.Reverse()
        lista.Clear()
        lista.AddRange(orden)
        _ordenado = True
        _direccion = direction
        _propiedad = prop
        ' A Reset with index -1 makes the bound grid reread every row after the reorder.
        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
    End Sub
    Protected Overrides Sub RemoveSortCore()
        _ordenado = False
    End Sub
End Class

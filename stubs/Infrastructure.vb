' Stand-in for the Infrastructure module's interface (TALMEBEX.Infrastructure.Interface), which is
' not in this repository: the list type, the alert and the string extension the service uses.
Namespace TALMEBEX.Infrastructure.Interface.BusinessEntities

    Public Class ClientList(Of T)
        Inherits List(Of T)

        ''' <summary>
        ''' The first item whose properties named by the keys all equal the given values.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal filterValues As Hashtable) As T
            Return Me.FirstOrDefault(Function(item) filterValues.Keys.Cast(Of String).All(
                Function(name) Object.Equals(GetType(T).GetProperty(name).GetValue(item), filterValues(name))))
        End Function

        ''' <summary>
        ''' Sorts the list in place by the named property.
        ''' </summary>
        Public Sub SortList(ByVal propertyName As String, ByVal direction As ListSortDirection)
            Dim prop = GetType(T).GetProperty(propertyName)
            Dim sign As Integer = If(direction = ListSortDirection.Descending, -1, 1)
            Sort(Function(a, b) sign * Comparer.Default.Compare(prop.GetValue(a), prop.GetValue(b)))
        End Sub
    End Class

    Public Class Alert
    End Class

End Namespace

Namespace TALMEBEX.Infrastructure.Interface

    Public Module WICExtensions
        ''' <summary>
        ''' Two strings are equal when they match ignoring case.
        ''' </summary>
        <Extension()>
        Public Function IsEqual(ByVal value As String, ByVal other As String) As Boolean
            Return String.Equals(value, other, StringComparison.OrdinalIgnoreCase)
        End Function
    End Module

End Namespace

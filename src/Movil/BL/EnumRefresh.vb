''' <summary>
''' Attribute that can be applied repeatedly to a property and carries one refresh flag, exposed
''' through isRefresh.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)>
Public Class EnumRefresh
    Inherits Attribute

    Private _refresh As Boolean
    Sub New(refresh As Boolean)
        _refresh = refresh
    End Sub
    Public Function isRefresh() As Boolean
        Return _refresh
    End Function
End Class

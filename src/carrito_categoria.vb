Imports MySql.Data.MySqlClient

''' <summary>
''' Category of the web shop; a category may hang from another one (carrito_categoria_id).
''' </summary>
Public Class carrito_categoria
    Public Property id As Integer
    Public Property nombre As String
    Public Property carrito_categoria_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "carrito_categoria"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first letter, "c" for "carrito_categoria".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of carrito_categoria)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' This cache is Shared, so it is one dictionary for all instances, keyed by id. Two objects
    ''' with the same id share a level, and values stay until ClearNiveles empties it.
    ''' </summary>
    Private Shared _niveles As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Depth in the tree of ClsEnumerados' lst_CarritoCategoria: 0 for a category with no parent.
    ''' Kept per id until ClearNiveles.
    ''' </summary>
    Public ReadOnly Property nivel As Integer
        Get
            If Not _niveles.ContainsKey(id) Then
                ' The x.id <> id test keeps a category that names itself as its parent from
                ' looking itself up again.
                Dim padre = ClsEnumerados.Instancia.lst_CarritoCategoria.Find(Function(x) x.id = carrito_categoria_id AndAlso x.id <> id)
                ' Reading padre.nivel fills the parent's entry first, so each ancestor is worked
                ' out once. For example, if category 5 hangs from 2 and 2's parent matches nothing
                ' in the list, then 2 gets 0 and 5 gets 1.
                _niveles(id) = If(padre Is Nothing, 0, padre.nivel + 1)
            End If
            Return _niveles(id)
        End Get
    End Property

    Public Shared Sub ClearNiveles()
        ' After this, the next read of nivel rebuilds each level from the current
        ' lst_CarritoCategoria.
        _niveles.Clear()
    End Sub

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of carrito_categoria)
        Return dbTABLAS.Leer(Of carrito_categoria)(tabla, cmd)
    End Function

End Class

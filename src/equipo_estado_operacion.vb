Imports MySql.Data.MySqlClient

''' <summary>
''' The operation that ties a quote (presupuesto) to a status of the customer's equipment (equipo_estado).
''' </summary>
Public Class equipo_estado_operacion
    Public Property id As Integer
    Public Property equipo_estado_id As Integer
    Public Property presupuesto_id As Integer
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "equipo_estado_operacion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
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

    Public Shared Function FillListByEquipo_estado(ByVal equipo_estado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of equipo_estado_operacion)
        Return FillListBy("equipo_estado_id", equipo_estado_id, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of equipo_estado_operacion)
        Return dbTABLAS.Listar(Of equipo_estado_operacion)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

    ''' <summary>
    ''' Loads the operation of the quote; with none this object keeps its values.
    ''' </summary>
    Public Sub FillByPresupuesto(presupuesto_id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListBy("presupuesto_id", presupuesto_id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Equipo_estado As equipo_estado
    Public Property Equipo_estado As equipo_estado
        Get
            If _Equipo_estado Is Nothing Then
                _Equipo_estado = New equipo_estado
                If equipo_estado_id > 0 Then _Equipo_estado.FillByequipo_estado(equipo_estado_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Equipo_estado
        End Get
        Set(value As equipo_estado)
            _Equipo_estado = value
        End Set
    End Property
End Class

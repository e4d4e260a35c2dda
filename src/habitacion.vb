Imports MySql.Data.MySqlClient

''' <summary>
''' A room of a branch (sucursal) that bookings (reserva) take.
''' </summary>
Public Class habitacion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    ''' <summary>
    ''' "OCUPADA" while a booking of the room is checked in and neither checked out nor cancelled,
    ''' else "DISPONIBLE".
    ''' </summary>
    Public ReadOnly Property vEstadoActual() As String
        Get
            If reserva.FillListByHabitacion(id, ClsVariablesSesion.Instancia.getConn).Exists(Function(r) r.vHaveCheckIn AndAlso Not r.vHaveCheckOut AndAlso Not r.vCancelada) Then
                Return "OCUPADA"
            End If
            Return "DISPONIBLE"
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "habitacion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of habitacion)
        Return dbTABLAS.ListarDonde(Of habitacion)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillByhabitacion(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    ''' <summary>The rooms of the branch, without those taken out of use (baja) unless incluirBajas.</summary>
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection, Optional ByVal incluirBajas As Boolean = False) As List(Of habitacion)
        Return FillListWhere("sucursal_id = ?valor" & If(incluirBajas, "", " AND NOT IFNULL(baja, 0)"), sucursal_id, _Conexion)
    End Function
End Class

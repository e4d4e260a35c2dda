Imports MySql.Data.MySqlClient

''' <summary>
''' A payment combination of an agreement (convenio) or of a card promotion, each loading its rows
''' by its own id. CaracterIncompatible marks, in a name list, an agreement that cannot be combined.
''' </summary>
Public Class forma_pago_combinacion

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "forma_pago_combinacion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo and is written after the table name in both
            ' queries.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Campos"
    Public Property id As Integer
    ''' <summary>
    ''' Each fill method filters on only one of convenio_id and tarjeta_promocion_id, so the other
    ''' column plays no part in which rows are returned.
    ''' </summary>
    Public Property convenio_id As Integer
    Public Property tarjeta_promocion_id As Integer
    Public Property EstadoFila As Char
#End Region

    Public Const CaracterIncompatible As String = "*"

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByConvenio(convenio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of forma_pago_combinacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of forma_pago_combinacion)
            ' vbCrLf keeps FROM and WHERE apart; the WHERE uses the bare column name, which
            ' resolves because only one table is read.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            cmd.CommandText &= "WHERE convenio_id = ?convenio_id"
            cmd.Parameters.AddWithValue("?convenio_id", convenio_id)
            cmd.Connection = _Conexion
            ' Fill opens the connection itself when it is closed and closes it again afterwards,
            ' so the caller need not open it first.
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' With no matching rows the loop in CargarLista never runs and an empty list comes
            ' back; with no ORDER BY, row order is whatever MySQL returns.
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same steps as FillListByConvenio, filtering on the promotion id instead.
    ''' </summary>
    Public Shared Function FillListByTarjetaPromocion(tarjeta_promocion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of forma_pago_combinacion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of forma_pago_combinacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            cmd.CommandText &= "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
            cmd.Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Each DataRow gets a fresh object, filled by CargarFila and appended, so Lista keeps the
    ''' table's row order and grows in place.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of forma_pago_combinacion))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New forma_pago_combinacion
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As forma_pago_combinacion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
#End Region
End Class

Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports modData
Imports modFunciones
Public Class movimiento_comprobante

#Region "Propiedades"
    Public Property id As Integer
    Public Property fechahora As DateTime
    Public Property pago_tarjeta_id As Integer
    Public Property pago_vale_id As Integer
    Public Property pago_cuenta_id As Integer
    Public Property usuario_id As Integer
    Public Property movimiento_estado_id As Integer
    Public Property sucursal_id As Integer
    Public Property proceso_id As Integer
    Public Property caja_operacion_id As Integer
    Public Property EstadoFila As Char
    Private _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If Me._sucursal_id > 0 Then
                    Dim Buscado = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = Me._sucursal_id)
                    If Not Buscado Is Nothing Then _Sucursal = Buscado
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Private _Movimiento_estado As movimiento_estado
    Public Property Movimiento_estado As movimiento_estado
        Get
            If _Movimiento_estado Is Nothing Then
                _Movimiento_estado = New movimiento_estado
                If Me._movimiento_estado_id > 0 Then
                    Dim Buscado = ClsEnumerados.Instancia.lst_Movimiento_Estado.Find(Function(x) x.id = Me._movimiento_estado_id)
                    If Not Buscado Is Nothing Then _Movimiento_estado = Buscado
                End If
            End If
            Return _Movimiento_estado
        End Get
        Set(value As movimiento_estado)
            _Movimiento_estado = value
        End Set
    End Property
    Private _PagoTarjeta As pago_tarjeta
    Public Property PagoTarjeta As pago_tarjeta
        Get
            If _PagoTarjeta Is Nothing Then
                _PagoTarjeta = New pago_tarjeta
                If Me._pago_tarjeta_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _PagoTarjeta.FillBypago_tarjeta(Me._pago_tarjeta_id, .getConn)
                    End With
                End If
            End If
            Return _PagoTarjeta
        End Get
        Set(value As pago_tarjeta)
            _PagoTarjeta = value
        End Set
    End Property
    Private _PagoVale As pago_vale
    Public Property PagoVale As pago_vale
        Get
            If _PagoVale Is Nothing Then
                _PagoVale = New pago_vale
                If Me.pago_vale_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _PagoVale.FillBypago_vale(Me.pago_vale_id, .getConn)
                    End With
                End If
            End If
            Return _PagoVale
        End Get
        Set(value As pago_vale)
            _PagoVale = value
        End Set
    End Property
    Private _PagoCuenta As pago_cuenta
    Public Property PagoCuenta As pago_cuenta
        Get
            If _PagoCuenta Is Nothing Then
                _PagoCuenta = New pago_cuenta
                If Me.pago_cuenta_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _PagoCuenta.FillBypago_cuenta(Me.pago_cuenta_id, .getConn)
                    End With
                End If
            End If
            Return _PagoCuenta
        End Get
        Set(value As pago_cuenta)
            _PagoCuenta = value
        End Set
    End Property
    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If Me._usuario_id > 0 Then
                    Dim Buscado = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me._usuario_id)
                    If Not Buscado Is Nothing Then _Usuario = Buscado
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Private _Proceso As proceso
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If Me.proceso_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Proceso.FillByproceso(Me.proceso_id, .getConn)
                    End With
                End If
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property
    Private _CajaOperacion As caja_operacion
    Public Property CajaOperacion As caja_operacion
        Get
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                If Me.caja_operacion_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _CajaOperacion.FillBycaja_operacion(Me.caja_operacion_id, .getConn)
                    End With
                End If
            End If
            Return _CajaOperacion
        End Get
        Set(value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property

#End Region

#Region "Mapeo de campos"
    Private Shared ReadOnly Property tabla As String = "movimiento_comprobante"
    Private Shared ReadOnly Property tablaBase As String = "pago_tarjeta_movimiento"
    Protected Shared ReadOnly Property prefijo As String = "m"

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property
#End Region

#Region "Constructores"
    Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As movimiento_comprobante
        dim nObj As New movimiento_comprobante()
        dbTABLAS.Clone(Me, tabla, nObj)
        Return nObj
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of movimiento_comprobante))
        If Dt.Rows.Count > 0 Then
            For Each rw As DataRow In Dt.Rows
                Dim o As New movimiento_comprobante
                CargarFila(rw, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    Public Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As movimiento_comprobante)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListByMovimiento_estado(movimiento_estado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE movimiento_estado_id = ?movimiento_estado_id"
                .Parameters.AddWithValue("?movimiento_estado_id", movimiento_estado_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListByPago_tarjeta(pago_tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE pago_tarjeta_id = ?pago_tarjeta_id"
                .Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListByPago_vale(pago_vale_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE pago_vale_id = ?pago_vale_id"
                .Parameters.AddWithValue("?pago_vale_id", pago_vale_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListByPago_cuenta(pago_cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE pago_cuenta_id = ?pago_cuenta_id"
                .Parameters.AddWithValue("?pago_cuenta_id", pago_cuenta_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_comprobante)
        Using cmd As New MySqlCommand
            Dim resultados As New List(Of movimiento_comprobante)

            With cmd
                .CommandText = "SELECT " & CAMPOS & _
                               " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)
                CargarLista(Dt, resultados)
            End With
            Return resultados
        End Using
    End Function

    Public Sub FillBymovimiento_comprobante(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows.Item(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "Metodos generador"

    Public Function Insert(ByRef _Conexion As mysqlconnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        If caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 AndAlso Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)

        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        If caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 AndAlso Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        If Me.id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 AndAlso Not Me.CajaOperacion.vCerrada Then caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        If Not dbTABLAS.misColumnas(tabla, True).Count = 0 Then
            Dim Res = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
            If Res > 0 Then Me.id = Res
            Return Me.id
        ElseIf Not dbTABLAS.misColumnas(tablaBase, True).Count = 0 Then
            Dim Res = dbTABLAS.InsertUpdate(Me, tablaBase, _Conexion, _tran)
            If Res > 0 Then Me.id = Res
            Return Me.id
        Else
            Throw New Exception("No se  pudo identificar la clave de la tabla " & tabla & ".")
        End If
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        If Not dbTABLAS.misColumnas(tabla, True).Count = 0 Then
            Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
        ElseIf Not dbTABLAS.misColumnas(tablaBase, True).Count = 0 Then
            Return dbTABLAS.Delete(Me, tablaBase, _Conexion, _tran)
        Else
            Throw New Exception("No se  pudo identificar la clave de la tabla " & tabla & ".")
        End If
    End Function

#End Region


End Class

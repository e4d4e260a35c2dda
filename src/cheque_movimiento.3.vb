' Maps rows of the cheque_movimiento table to objects over MySQL, linking each movement to a
' cheque, sucursal, entidad, pago, pago_prov, prestamo_linea, transferencia_linea, factura_linea,
' banco_operacion, libro_diario, caja_operacion and tarjeta_liquidacion by their ids. Every read
' builds a SELECT over the CAMPOS column list, fills a DataTable and passes rows to CargarFila,
' either into this instance (first row only) or into new instances that CargarLista collects.
' Writes go through the shared dbTABLAS helper. Insert and InsertUpdate first stamp the time and
' the session CajaOperacion, and afterwards reload the saved row by id. Related objects are loaded
' on the first read of their property and then cached, from the session connection or from the
' shared ClsEnumerados lists.
Option Explicit On
Option Strict On
Imports MySql.Data.MySqlClient
Imports System.Data.Common
Imports Newtonsoft.Json

Public Class cheque_movimiento


    ''' <summary>
    ''' Zero until the row is loaded or saved. InsertUpdate treats zero as a new row. Insert and
    ''' InsertUpdate overwrite it with the id that dbTABLAS returns.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property


    ''' <summary>
    ''' Insert replaces any caller value with ClsMain.FechaHora, and InsertUpdate does the same when
    ''' _id is zero. FillListByFilter selects on this column.
    ''' </summary>
    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property


    ''' <summary>
    ''' Resolved by the Movimiento_estado property against the shared ClsEnumerados list rather than
    ''' by a database read.
    ''' </summary>
    Private _movimiento_estado_id As Integer
    Public Property movimiento_estado_id() As Integer
        Get
            Return _movimiento_estado_id
        End Get
        Set(ByVal value As Integer)
            _movimiento_estado_id = value
        End Set
    End Property


    Private _cheque_id As Integer
    Public Property cheque_id() As Integer
        Get
            Return _cheque_id
        End Get
        Set(ByVal value As Integer)
            _cheque_id = value
        End Set
    End Property


    ''' <summary>
    ''' Resolved by the Sucursal property against ClsEnumerados.Instancia.lst_Sucursal.
    ''' FillListBySucursal and FillListByFilter select on this column.
    ''' </summary>
    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property


    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property


    Private _prestamo_linea_id As Integer
    Public Property prestamo_linea_id() As Integer
        Get
            Return _prestamo_linea_id
        End Get
        Set(ByVal value As Integer)
            _prestamo_linea_id = value
        End Set
    End Property

    ''' <summary>
    ''' Paired with _prestamo_linea_id. The Prestamo_linea getter and FillByPrestamoLinea both match
    ''' on the two values together.
    ''' </summary>
    Private _prestamo_id As Integer
    Public Property prestamo_id() As Integer
        Get
            Return _prestamo_id
        End Get
        Set(ByVal value As Integer)
            _prestamo_id = value
        End Set
    End Property


    Private _pago_id As Integer
    Public Property pago_id() As Integer
        Get
            Return _pago_id
        End Get
        Set(ByVal value As Integer)
            _pago_id = value
        End Set
    End Property


    Private _pago_prov_id As Integer
    Public Property pago_prov_id() As Integer
        Get
            Return _pago_prov_id
        End Get
        Set(ByVal value As Integer)
            _pago_prov_id = value
        End Set
    End Property


    Private _tarjeta_liquidacion_id As Integer
    Public Property tarjeta_liquidacion_id() As Integer
        Get
            Return _tarjeta_liquidacion_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_liquidacion_id = value
        End Set
    End Property


    Private _transferencia_linea_id As Integer
    Public Property transferencia_linea_id() As Integer
        Get
            Return _transferencia_linea_id
        End Get
        Set(ByVal value As Integer)
            _transferencia_linea_id = value
        End Set
    End Property


    Private _factura_linea_id As Integer
    Public Property factura_linea_id() As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal value As Integer)
            _factura_linea_id = value
        End Set
    End Property


    Private _banco_operacion_id As Integer
    Public Property banco_operacion_id() As Integer
        Get
            Return _banco_operacion_id
        End Get
        Set(ByVal value As Integer)
            _banco_operacion_id = value
        End Set
    End Property


    Private _libro_diario_id As Integer
    Public Property libro_diario_id() As Integer
        Get
            Return _libro_diario_id
        End Get
        Set(ByVal value As Integer)
            _libro_diario_id = value
        End Set
    End Property


    ''' <summary>
    ''' When this is still zero at Insert, or at InsertUpdate for a new row, it is taken from the
    ''' session CajaOperacion if that has an id above zero and vCerrada is False. Otherwise it stays
    ''' zero.
    ''' </summary>
    Private _caja_operacion_id As Integer
    Public Property caja_operacion_id() As Integer
        Get
            Return _caja_operacion_id
        End Get
        Set(ByVal value As Integer)
            _caja_operacion_id = value
        End Set
    End Property


    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property


    Private _Tarjeta_liquidacion As tarjeta_liquidacion

    ''' <summary>
    ''' On first read this creates an empty tarjeta_liquidacion and fills it from the database only
    ''' when _tarjeta_liquidacion_id is above zero, using the session connection. The object is then
    ''' cached, so changing the id later does not reload it. With id zero the result is an unfilled
    ''' instance. The getter never returns Nothing, because Nothing triggers a new load.
    ''' </summary>
    Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
        Get
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If _tarjeta_liquidacion_id > 0 Then
                    _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(ByVal value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property

    Private _Cheque As cheque
    ''' <summary>
    ''' Follows the same lazy pattern, keyed on cheque_id. The setter lets a caller hand in a cheque
    ''' that is already loaded and skip the read. Setting Nothing makes the next read load again
    ''' from the current cheque_id.
    ''' </summary>
    Public Property Cheque() As cheque
        Get
            If _Cheque Is Nothing Then
                _Cheque = New cheque
                If cheque_id > 0 Then
                    _Cheque.FillBycheque(cheque_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cheque
        End Get
        Set(ByVal value As cheque)
            _Cheque = value
        End Set
    End Property

    Private _Entidad As entidad
    ''' <summary>
    ''' Filled through FillByEntidad only when _entidad_id is above zero, then cached for later
    ''' reads.
    ''' </summary>
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Movimiento_estado As movimiento_estado
    ''' <summary>
    ''' Looks the state up in ClsEnumerados.Instancia.lst_Movimiento_Estado instead of querying.
    ''' Example: _movimiento_estado_id 3 with list entries 1, 2 and 3 returns the very entry with id
    ''' 3 held in the list, so edits to it are seen by every user of that list. If nothing matches,
    ''' the new empty movimiento_estado is kept and cached, and later reads return it even if the
    ''' list gains the entry.
    ''' </summary>
    Public Property Movimiento_estado() As movimiento_estado
        Get
            If _Movimiento_estado Is Nothing Then
                _Movimiento_estado = New movimiento_estado
                If _movimiento_estado_id > 0 Then
                    Dim _ME = ClsEnumerados.Instancia.lst_Movimiento_Estado.Find(
                        Function(x As movimiento_estado)
                            Return x.id = _movimiento_estado_id
                        End Function)
                    If _ME IsNot Nothing Then _Movimiento_estado = _ME
                End If
            End If
            Return _Movimiento_estado
        End Get
        Set(ByVal value As movimiento_estado)
            _Movimiento_estado = value
        End Set
    End Property

    Private _Pago As pago
    ''' <summary>
    ''' Filled through FillBypago only when _pago_id is above zero, then cached.
    ''' </summary>
    Public Property Pago() As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago
                If _pago_id > 0 Then
                    _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago
        End Get
        Set(ByVal value As pago)
            _Pago = value
        End Set
    End Property

    Private _Pago_prov As pago_prov
    ''' <summary>
    ''' Filled through FillBypago_prov only when _pago_prov_id is above zero, then cached.
    ''' </summary>
    Public Property Pago_prov() As pago_prov
        Get
            If _Pago_prov Is Nothing Then
                _Pago_prov = New pago_prov
                If _pago_prov_id > 0 Then
                    _Pago_prov.FillBypago_prov(_pago_prov_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_prov
        End Get
        Set(ByVal value As pago_prov)
            _Pago_prov = value
        End Set
    End Property

    Private _Prestamo_linea As prestamo_linea
    ''' <summary>
    ''' The load happens only when _prestamo_linea_id is above zero, but _prestamo_id is passed too,
    ''' even when it is zero. Set both ids before the first read, because the result is cached
    ''' afterwards.
    ''' </summary>
    Public Property Prestamo_linea() As prestamo_linea
        Get
            If _Prestamo_linea Is Nothing Then
                _Prestamo_linea = New prestamo_linea
                If _prestamo_linea_id > 0 Then
                    _Prestamo_linea.FillByprestamo_linea(_prestamo_linea_id, _prestamo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Prestamo_linea
        End Get
        Set(ByVal value As prestamo_linea)
            _Prestamo_linea = value
        End Set
    End Property

    Private _Sucursal As sucursal
    ''' <summary>
    ''' Uses the same list lookup as Movimiento_estado, against ClsEnumerados.Instancia.lst_Sucursal
    ''' matched on sucursal_id. An unknown id leaves a cached empty sucursal.
    ''' </summary>
    Public Property Sucursal() As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If _sucursal_id > 0 Then
                    Dim _suc = ClsEnumerados.Instancia.lst_Sucursal.Find(
                        Function(x As sucursal)
                            Return x.id = sucursal_id
                        End Function)
                    If _suc IsNot Nothing Then _Sucursal = _suc
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Private _Transferencia_linea As transferencia_linea
    ''' <summary>
    ''' Filled through FillBytransferencia_linea only when _transferencia_linea_id is above zero,
    ''' then cached.
    ''' </summary>
    Public Property Transferencia_linea() As transferencia_linea
        Get
            If _Transferencia_linea Is Nothing Then
                _Transferencia_linea = New transferencia_linea
                If _transferencia_linea_id > 0 Then
                    _Transferencia_linea.FillBytransferencia_linea(_transferencia_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Transferencia_linea
        End Get
        Set(ByVal value As transferencia_linea)
            _Transferencia_linea = value
        End Set
    End Property

    Private _Factura_linea As factura_linea
    ''' <summary>
    ''' Filled through FillByfactura_linea only when factura_linea_id is above zero. Like the other
    ''' relation properties, it returns the cached instance on later reads.
    ''' </summary>
    Public Property Factura_linea() As factura_linea
        Get
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    If factura_linea_id > 0 Then
                        _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return _Factura_linea
        End Get
        Set(ByVal value As factura_linea)
            _Factura_linea = value
        End Set
    End Property

    Private _Banco_Operacion As banco_operacion
    ''' <summary>
    ''' Filled through FillBybanco_operacion only when banco_operacion_id is above zero, then
    ''' cached.
    ''' </summary>
    Public Property Banco_Operacion() As banco_operacion
        Get
            If _Banco_Operacion Is Nothing Then
                _Banco_Operacion = New banco_operacion
                If banco_operacion_id > 0 Then
                    _Banco_Operacion.FillBybanco_operacion(banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Banco_Operacion
        End Get
        Set(ByVal value As banco_operacion)
            _Banco_Operacion = value
        End Set
    End Property

    Private _LibroDiario As libro_diario
    ''' <summary>
    ''' Filled through FillBylibro_diario only when _libro_diario_id is above zero, then cached.
    ''' </summary>
    Public Property LibroDiario() As libro_diario
        Get
            If _LibroDiario Is Nothing Then
                _LibroDiario = New libro_diario
                If _libro_diario_id > 0 Then
                    _LibroDiario.FillBylibro_diario(_libro_diario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _LibroDiario
        End Get
        Set(ByVal value As libro_diario)
            _LibroDiario = value
        End Set
    End Property

    Private _CajaOperacion As caja_operacion
    ''' <summary>
    ''' Filled through FillBycaja_operacion only when caja_operacion_id is above zero. This is
    ''' separate from the session CajaOperacion that Insert reads.
    ''' </summary>
    Public Property CajaOperacion() As caja_operacion
        Get
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                If caja_operacion_id > 0 Then
                    _CajaOperacion.FillBycaja_operacion(caja_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _CajaOperacion
        End Get
        Set(ByVal value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property


#Region "Variables usadas para el llenado"
    ''' <summary>
    ''' This name is passed to every dbTABLAS call in the class. The SQL text in each query also
    ''' spells the table name literally, so a rename has to change both places.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "cheque_movimiento"
        End Get
    End Property

    ''' <summary>
    ''' Takes the first character of tabla, which is "c" here. That is the same letter as the table
    ''' alias written in every query of the class.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property

    ''' <summary>
    ''' Returns the column metadata for this table from modRecursos.dbTABLAS. The property keeps no
    ''' field, so each access asks dbTABLAS again.
    ''' </summary>
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return modRecursos.dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Passes the primary-key and auto-increment filters, or Nothing for either, straight to
    ''' dbTABLAS.misColumnas, with True as the fixed last argument.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return modRecursos.dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' This column list text is inserted between SELECT and FROM in every query here. Each query's
    ''' result therefore carries whatever columns dbTABLAS.CAMPOS lists for this table.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Every new instance is passed with tabla to dbTABLAS.Nuevo before any row data reaches it.
    ''' This includes the instances made by CargarLista and Clone.
    ''' </summary>
    Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Reads the whole table with no WHERE, building one object per row through CargarLista. An
    ''' empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Loads into this instance the first row with the given tarjeta_liquidacion_id. With no match
    ''' the fields keep their current values, so on a fresh instance id staying zero is how a miss
    ''' shows. The query has no ORDER BY, so when several rows match, which one comes first is not
    ''' fixed.
    ''' </summary>
    Sub FillByTarjeta_liquidacion(ByVal tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
                .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns every movement with this cheque_id, in whatever order MySQL yields them. No match
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FillListByCheque(ByVal cheque_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE cheque_id = ?cheque_id"
                .Parameters.AddWithValue("?cheque_id", cheque_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Filters on the cheque_movimiento_id column with the same list pattern. Loading one row by
    ''' its own id column is done by FillBycheque_movimiento.
    ''' </summary>
    Public Shared Function FillListByChequeMovimiento(ByVal cheque_movimiento_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE cheque_movimiento_id = ?cheque_movimiento_id"
                .Parameters.AddWithValue("?cheque_movimiento_id", cheque_movimiento_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows for the prestamo_linea_id alone. FillByPrestamoLinea also requires
    ''' prestamo_id and keeps only the first row.
    ''' </summary>
    Public Shared Function FillListByPrestamoLinea(ByVal prestamo_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE prestamo_linea_id = ?prestamo_linea_id"
                .Parameters.AddWithValue("?prestamo_linea_id", prestamo_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows for one entidad_id, or an empty list when there are none.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Returns all rows in one movimiento_estado_id, or an empty list when there are none.
    ''' </summary>
    Public Shared Function FillListByMovimiento_estado(ByVal movimiento_estado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE movimiento_estado_id = ?movimiento_estado_id"
                .Parameters.AddWithValue("?movimiento_estado_id", movimiento_estado_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Loads the first row for pago_id into this instance and follows the same first-row and
    ''' no-match rules as FillByTarjeta_liquidacion. For many pago ids at once, FillListByPagoIds
    ''' returns every row.
    ''' </summary>
    Public Sub FillByPago(ByVal pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE pago_id = ?pago_id"
                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads the first row for libro_diario_id into this instance. FillListByLibroDiarioIds returns
    ''' all rows for a set of ids.
    ''' </summary>
    Public Sub FillByLibroDiario(ByVal libro_diario_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE libro_diario_id = ?libro_diario_id"
                .Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Returns all rows for the transferencia_linea_id, with the column qualified by the alias c.
    ''' FillByTransferenciaLinea reads the same rows but keeps only the first.
    ''' </summary>
    Public Shared Function FillByListByTransferenciaLinea(ByVal transferencia_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE c.transferencia_linea_id = ?transferencia_linea_id"
                .Parameters.AddWithValue("?transferencia_linea_id", transferencia_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)

            End With
            Return _List
        End Using
    End Function



    ''' <summary>
    ''' The Obsolete attribute flags its callers. This method loads only the first matching row into
    ''' Me, while FillByListByTransferenciaLinea returns all of them.
    ''' </summary>
    <System.Obsolete("Esto deberia ser una lista, utilizar la lista")>
    Public Sub FillByTransferenciaLinea(ByVal transferencia_linea_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE transferencia_linea_id = ?transferencia_linea_id"
                .Parameters.AddWithValue("?transferencia_linea_id", transferencia_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads the first row for factura_linea_id into this instance. With no match the instance is
    ''' left as it was.
    ''' </summary>
    Public Sub FillByFacturaLinea(ByVal factura_linea_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Matches on cheque_id and banco_operacion_id together. Example: cheque 7 has rows for banco
    ''' operations 20 and 21, and a call with 7 and 21 loads only the row for 21. A call with 7 and
    ''' 22 leaves the instance unchanged.
    ''' </summary>
    Public Sub FillByChequeOperacion(ByVal cheque_id As Integer, ByVal banco_operacion_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE cheque_id=?cheque_id AND banco_operacion_id=?banco_operacion_id"
                .Parameters.AddWithValue("?cheque_id", cheque_id)
                .Parameters.AddWithValue("?banco_operacion_id", banco_operacion_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads the first row for pago_prov_id into this instance, with the same no-match rule as the
    ''' other single-row reads.
    ''' </summary>
    Public Sub FillByPago_prov(ByVal pago_prov_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE pago_prov_id = ?pago_prov_id"
                .Parameters.AddWithValue("?pago_prov_id", pago_prov_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Requires both prestamo_linea_id and prestamo_id to match, the same pairing the
    ''' Prestamo_linea getter uses. Only the first matching row is loaded.
    ''' </summary>
    Public Sub FillByPrestamoLinea(ByVal prestamo_linea_id As Integer, ByVal prestamo_id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE prestamo_linea_id = ?prestamo_linea_id AND prestamo_id=?prestamo_id"
                .Parameters.AddWithValue("?prestamo_linea_id", prestamo_linea_id)
                .Parameters.AddWithValue("?prestamo_id", prestamo_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns all rows for one sucursal_id. FillListByFilter instead covers every sucursal id of
    ''' the session Empresa.
    ''' </summary>
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf _
                                & "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Appends one new instance per row to the list passed in, after any items already there. An
    ''' empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cheque_movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New cheque_movimiento
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Every read method in the class sends each DataRow through this single call to
    ''' dbTABLAS.CargarFila together with tabla.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cheque_movimiento)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the row whose id column matches. Insert and InsertUpdate call it right after writing,
    ''' so this instance then holds the values read back from the table. With no match the instance
    ''' keeps its values.
    ''' </summary>
    Public Sub FillBycheque_movimiento(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand()
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Makes a new instance through the constructor, so dbTABLAS.Nuevo runs first. Then
    ''' dbTABLAS.Clone copies from Me into it using tabla, and the result is a separate
    ''' cheque_movimiento object.
    ''' </summary>
    Public Function Clone() As cheque_movimiento
        Dim O As New cheque_movimiento
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function

    ''' <summary>
    ''' Always overwrites fechahora and may fill caja_operacion_id. It then inserts through
    ''' dbTABLAS, stores the returned id, reloads the row by that id and returns the id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        fechahora = ClsMain.FechaHora


        ' The nested checks never replace an id that the caller already set. Example:
        ' caja_operacion_id 0 and session CajaOperacion id 12 with vCerrada False give 12. The
        ' same case with vCerrada True, or a session id of 0, leaves 0.
        If caja_operacion_id = 0 Then
            If (ClsVariablesSesion.Instancia.CajaOperacion.id > 0) Then
                If Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then
                    caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
                End If
            End If
        End If


        _id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        FillBycheque_movimiento(_id, _Conexion)
        Return _id
    End Function

    ''' <summary>
    ''' Writes through dbTABLAS.Update and returns its Boolean. fechahora and caja_operacion_id are
    ''' not touched, and nothing is reloaded afterwards.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Applies the Insert defaults only when _id is zero, then lets dbTABLAS.InsertUpdate write. A
    ''' result above zero becomes _id and the row is reloaded; otherwise the old _id is returned
    ''' unchanged. Example: existing row 40 with res 40 reloads row 40, while a new row with res 0
    ''' returns 0 and skips the reload.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        If _id = 0 Then
            fechahora = ClsMain.FechaHora
            If caja_operacion_id = 0 Then
                If (ClsVariablesSesion.Instancia.CajaOperacion.id > 0) Then
                    If Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then
                        caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
                    End If
                End If
            End If

        End If
        Dim res As Integer
        res = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If res > 0 Then
            _id = res
            FillBycheque_movimiento(_id, _Conexion)
        End If
        Return _id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)

    End Function

    ''' <summary>
    ''' Builds the IN list by hand. Ids 4, 9 and 15 give "4,9,15,", and Remove drops the trailing
    ''' comma to leave "4,9,15". The Count check must come first: with no ids, _ids would be empty
    ''' and Remove(-1) would throw. An empty input returns an empty list with no query. Because the
    ''' values are Integers, the text holds only digits, minus signs and commas.
    ''' </summary>
    Public Shared Function FillListByLibroDiarioIds(ByVal LibroDiarioIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            If LibroDiarioIDs.Count > 0 Then
                With com
                    Dim _ids As String = ""
                    For Each ID As Integer In LibroDiarioIDs
                        _ids = _ids & ID & ","
                    Next
                    _ids = _ids.Remove(_ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf _
                                    & " WHERE libro_diario_id IN (" & _ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(com)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, _List)
                End With
            End If
            Return _List
        End Using
    End Function

    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            With com
                ' The sucursal filter inserts
                ' ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales directly into the IN
                ' clause. The session Empresa must therefore be set before this is called, and
                ' rows from other sucursales are left out.
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf _
                                & " WHERE fechahora >= ?desde AND fechahora < ?hasta" _
                                & " AND sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                ' Both bounds are cut to midnight: a desde or hasta at 14:30 becomes 00:00 of that
                ' day. The window runs from desde 00:00:00 up to, but not including, 00:00:00 of
                ' the day after hasta, so the whole of the hasta day is included.
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date.AddDays(1))
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Uses the same IN-list building and empty-input rule as FillListByLibroDiarioIds, keyed on
    ''' cheque_id. A duplicate id just repeats inside IN and still returns each matching row once.
    ''' </summary>
    Public Shared Function FillListByChequeIds(ByVal ChequeIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            If ChequeIds.Count > 0 Then
                With com
                    Dim _ids As String = ""
                    For Each ID As Integer In ChequeIds
                        _ids = _ids & ID & ","
                    Next
                    _ids = _ids.Remove(_ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf _
                                    & " WHERE cheque_id IN (" & _ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(com)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, _List)
                End With
            End If
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' String.Join puts commas only between values, so [3, 8] gives "3,8" with no trailing comma to
    ''' remove. The Count check still skips the query for an empty list, which would otherwise
    ''' produce an empty IN ().
    ''' </summary>
    Public Shared Function FillListByPagoIds(ByVal PagoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cheque_movimiento)
        Using com As New MySqlCommand()
            Dim _List As New List(Of cheque_movimiento)
            If PagoIds.Count > 0 Then
                With com
                    Dim _ids As String = String.Join(",", PagoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf _
                                    & " WHERE pago_id IN (" & _ids & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(com)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, _List)
                End With
            End If
            Return _List
        End Using
    End Function


End Class

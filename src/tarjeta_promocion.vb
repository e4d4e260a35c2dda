' Maps one row of the tarjeta_promocion table to an object whose attribute-tagged properties are
' read by the shared dbTABLAS helper to load, clone, insert, update and delete it. Child
' collections load lazily on first read through the session connection, filtered by id, so id must
' be set before those getters run. FillList, FillBytarjeta_promocion and FillListByTarjeta each
' run a SELECT, fill a DataTable and pass every row through CargarFila. Derived read-only
' properties then combine these fields and lists: a total percentage, bank names, weekday and
' date-range checks, and a flag kept through the adicional helper.
Imports MySql.Data.MySqlClient
Imports modFunciones.dbAtributos
Public Class tarjeta_promocion

    ''' <summary>
    ''' Insert and InsertUpdate write the database key back here, and every lazy child list uses it
    ''' as its filter.
    ''' </summary>
    <dbCampo(esPrimary:=True, esAutoIncrement:=True)>
    Public Property id As Int32

    <dbCampo(esRequerido:=True, esLimpiarEspacios:=True)>
    Public Property nombre As String

    <dbCampo(esRequerido:=True)>
    Public Property desde As Date

    <dbCampo(esRequerido:=True)>
    Public Property hasta As Date

    ''' <summary>
    ''' Read by v_aplicaDia as a text of uppercase Spanish weekday names without accents, matched by
    ''' substring, so "LUNES,VIERNES" enables Monday and Friday.
    ''' </summary>
    <dbCampo(esRequerido:=True)>
    Public Property dias As String

    ''' <summary>
    ''' The three percentages below are summed by v_porcentaje_total.
    ''' </summary>
    <dbCampo()>
    Public Property porcentaje_comercio As Decimal

    <dbCampo()>
    Public Property porcentaje_banco As Decimal

    <dbCampo()>
    Public Property porcentaje_tarjeta As Decimal

    <dbCampo()>
    Public Property tope_cliente As Decimal

    <dbCampo()>
    Public Property tope_comercio As Decimal

    <dbCampo()>
    Public Property detalle As String

    <dbCampo()>
    Public Property adicionales As String

    <dbCampo(esNotNull:=False)>
    Public Property EstadoFila As Char

    Private _lst_TarjetaBancoPromocion As List(Of tarjeta_banco_promocion)
    Property lst_TarjetaBancoPromocion As List(Of tarjeta_banco_promocion)
        Get
            ' The first read queries by the current id, and later reads return the cached list
            ' even if id changes. Assigning Nothing through the setter forces a reload on the next
            ' read.
            If _lst_TarjetaBancoPromocion Is Nothing Then
                ' Unlike lstFormaPagoCombinacion there is no id check here, so an unsaved object
                ' with id 0 still runs a query.
                _lst_TarjetaBancoPromocion = tarjeta_banco_promocion.FillListByTarjeta_promocion(Me.id,
                                                                                                 ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaBancoPromocion
        End Get
        Set(value As List(Of tarjeta_banco_promocion))
            _lst_TarjetaBancoPromocion = value
        End Set
    End Property


    ''' <summary>
    ''' Same lazy load and cache as lst_TarjetaBancoPromocion, for plans.
    ''' </summary>
    Private _lst_TarjetaPromocionPlan As List(Of tarjeta_promocion_plan)
    Property lst_TarjetaPromocionPlan As List(Of tarjeta_promocion_plan)
        Get
            If _lst_TarjetaPromocionPlan Is Nothing Then
                _lst_TarjetaPromocionPlan = tarjeta_promocion_plan.FillListByTarjeta_promocion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaPromocionPlan
        End Get
        Set(value As List(Of tarjeta_promocion_plan))
            _lst_TarjetaPromocionPlan = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load and cache, for merchants.
    ''' </summary>
    Private _lst_TarjetaPromocionComercio As List(Of tarjeta_promocion_comercio)
    Property lst_TarjetaPromocionComercio As List(Of tarjeta_promocion_comercio)
        Get
            If _lst_TarjetaPromocionComercio Is Nothing Then
                _lst_TarjetaPromocionComercio = tarjeta_promocion_comercio.FillListByTarjeta_promocion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaPromocionComercio
        End Get
        Set(value As List(Of tarjeta_promocion_comercio))
            _lst_TarjetaPromocionComercio = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load and cache, for perceptions; v_PercepcionesNoaplican reads it.
    ''' </summary>
    Private _lst_TarjetaPromocionPercepcion As List(Of tarjeta_promocion_percepcion)
    Property lst_TarjetaPromocionPercepcion As List(Of tarjeta_promocion_percepcion)
        Get
            If _lst_TarjetaPromocionPercepcion Is Nothing Then
                _lst_TarjetaPromocionPercepcion = tarjeta_promocion_percepcion.FillListByTarjeta_promocion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaPromocionPercepcion
        End Get
        Set(value As List(Of tarjeta_promocion_percepcion))
            _lst_TarjetaPromocionPercepcion = value
        End Set
    End Property

    Private _lstFormaPagoCombinacion As List(Of forma_pago_combinacion)
    Property lstFormaPagoCombinacion As List(Of forma_pago_combinacion)
        Get
            ' With id 0 the result is an empty list and the database is not touched. That empty
            ' list stays cached after Insert assigns an id, until the setter clears it.
            If _lstFormaPagoCombinacion Is Nothing Then
                _lstFormaPagoCombinacion = New List(Of forma_pago_combinacion)
                If Me.id > 0 Then
                    _lstFormaPagoCombinacion = forma_pago_combinacion.FillListByTarjetaPromocion(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstFormaPagoCombinacion
        End Get
        Set(value As List(Of forma_pago_combinacion))
            _lstFormaPagoCombinacion = value
        End Set
    End Property

#Region "COPY/PASTE ENTITY"
    '----------------------------------------------------
    'CAMPOS DINAMICOS Y METODOS AUXILIARES DEL ENTITY
    '----------------------------------------------------
    '----------------------------------------------------

    ''' <summary>Nombre de tabla en la base de datos</summary>
    Private Shared ReadOnly Property tabla As String
        Get
            ' Every dbTABLAS call receives this name to find the columns, prefix and attribute
            ' rules for this type.
            Return "tarjeta_promocion"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Placed right after the table name in the FROM clauses of FillList and
            ' FillBytarjeta_promocion, acting as the table alias there.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(
                                Optional ByVal esPrimary As Boolean? = Nothing,
                                Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Each instance goes through this, including the ones built by CargarLista and Clone.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Has no WHERE clause, so it returns every row of the table; an empty table gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of tarjeta_promocion)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable

            da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller passes in rather than replacing it, one new instance per row
    ''' in table order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Unclass As New tarjeta_promocion
                CargarFila(Fila, Unclass)
                Lista.Add(Unclass)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into the current instance. Only the first row is used, and if no row matches, the
    ''' object keeps its current values.
    ''' </summary>
    Public Sub FillBytarjeta_promocion(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand()

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                "WHERE id=?id"
                .Connection = _Conexion
                ' The parameter name "id" matches the ?id placeholder in the WHERE clause.
                .Parameters.AddWithValue("id", Id)
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable

            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    Public Function Clone() As tarjeta_promocion
        Dim O As New tarjeta_promocion
        ' The copy is made by dbTABLAS from the table's column metadata onto a freshly constructed
        ' instance.
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection,
                                Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' id is overwritten with whatever dbTABLAS.Insert returns.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection,
                                Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                                Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim res As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' A result of zero or less leaves id unchanged: with id 15 and res 0 the method still
        ' returns 15.
        If res > 0 Then
            Me.id = res
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection,
                                Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#Region "Adicionales"
    ''' <summary>
    ''' Built with Me as a field initializer, so each instance has its own helper before the
    ''' constructor body calls dbTABLAS.Nuevo.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function getAdicionales(ByVal nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        Call _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        Call _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function
#End Region
#End Region
    Public Shared ReadOnly Property vNombreAdicSinInteres As String
        Get
            Return "sin_interes"
        End Get
    End Property

    Public ReadOnly Property vAdicSinInteres As Boolean
        Get
            ' True only when the stored value is exactly "1". Any other text, including "true" or
            ' a missing value, gives False.
            Return ("1" = getAdicional(vNombreAdicSinInteres))
        End Get
    End Property

    Public ReadOnly Property v_PercepcionesNoaplican As String
        Get
            ' Builds a comma-separated list of perception descriptions, skipping rows whose
            ' EstadoFila is "D". Two rows described A and B give "A, B", and no rows give an empty
            ' string.
            v_PercepcionesNoaplican = ""

            ' Reading the list here triggers its lazy load if it has not run yet.
            For Each tpp As tarjeta_promocion_percepcion In lst_TarjetaPromocionPercepcion.Where(
                        Function(x) x.EstadoFila <> "D").ToList
                If v_PercepcionesNoaplican.Length > 0 Then v_PercepcionesNoaplican &= ", "
                v_PercepcionesNoaplican &= tpp.Tarjeta_percepcion.descripcion
            Next

        End Get
    End Property

    Public ReadOnly Property v_porcentaje_total() As Decimal
        Get
            ' For example, bank 10, card 5 and merchant 5 give 20.
            Return porcentaje_banco + porcentaje_tarjeta + porcentaje_comercio
        End Get
    End Property
    Public ReadOnly Property v_bancos As String
        Get
            ' Triggers the lazy bank list and joins each linked bank's v_banco, for example "X,
            ' Y". An empty list gives an empty string.
            Return String.Join(", ", From x In Me.lst_TarjetaBancoPromocion Select x.Tarjeta_banco.v_banco)
        End Get
    End Property

    Public ReadOnly Property v_aplicaDia(ByVal fecha As Date) As Boolean
        Get
            ' Only the weekday of the date is examined. If its name is not found in dias, control
            ' falls through to the default False. dias must be set, because Contains is called on
            ' it.
            Select Case fecha.DayOfWeek
                Case DayOfWeek.Sunday
                    If dias.Contains("DOMINGO") Then Return True
                Case DayOfWeek.Monday
                    If dias.Contains("LUNES") Then Return True
                Case DayOfWeek.Tuesday
                    If dias.Contains("MARTES") Then Return True
                Case DayOfWeek.Wednesday
                    If dias.Contains("MIERCOLES") Then Return True
                Case DayOfWeek.Thursday
                    If dias.Contains("JUEVES") Then Return True
                Case DayOfWeek.Friday
                    If dias.Contains("VIERNES") Then Return True
                Case DayOfWeek.Saturday
                    If dias.Contains("SABADO") Then Return True
            End Select
            'Por default
            Return False
        End Get
    End Property
    Public ReadOnly Property v_aplica_hoy() As Boolean
        Get
            ' Applies the weekday check to ClsMain.FechaHoy rather than reading the system clock
            ' here.
            Return v_aplicaDia(ClsMain.FechaHoy)
        End Get
    End Property
    ReadOnly Property vVigente(aFecha As Date) As Boolean
        Get
            ' Both ends are inclusive and times of day are dropped, so a promotion still applies
            ' at 23:59 on its hasta day.
            Return (Me.desde.Date <= aFecha.Date And Me.hasta.Date >= aFecha.Date)
        End Get
    End Property

    ''' <summary>
    ''' Returns promotions that have at least one plan whose tarjeta_cobro belongs to the given
    ''' card. GROUP BY t.id keeps a single row per promotion when several plans match.
    ''' </summary>
    Public Shared Function FillListByTarjeta(ByRef _Conexion As MySqlConnection, ByVal tarjeta_id As Integer) As List(Of tarjeta_promocion)
        Using cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of tarjeta_promocion)
            ' The table alias here is the literal t, not prefijo, because the joins that follow
            ' refer to t.id.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion t" & vbCrLf
            cmd.CommandText &= "JOIN tarjeta_promocion_plan tpp ON tpp.tarjeta_promocion_id=t.id " & vbCrLf
            cmd.CommandText &= "JOIN tarjeta_cobro tc ON tc.id=tpp.tarjeta_cobro_id " & vbCrLf
            cmd.CommandText &= "WHERE tc.tarjeta_id=?tarjeta_id GROUP BY t.id "
            cmd.Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
            cmd.Connection = _Conexion

            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable

            da.Fill(Dt)

            CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function

End Class

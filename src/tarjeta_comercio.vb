' Represents one tarjeta_comercio row and reaches the related card, bank account and per-merchant
' lists through lazily loaded properties. Reading, cloning and every write are delegated to
' dbTABLAS, keyed by the table name, so the column list, table alias and field mapping come from
' there. The Fill methods build a SELECT from CAMPOS and the alias, fill a DataTable and hand each
' row to dbTABLAS.CargarFila. Some related data comes from the in-memory lists in ClsEnumerados
' and some from fresh queries over the session connection. Each is cached after the first read.
Imports modFunciones
Public Class tarjeta_comercio

    Public Property id() As Integer
    Public Property nro_comercio() As String
    Public Property tarjeta_id() As Integer
    Public Property banco_sucursal_cuenta_id() As Integer

    Public Property EstadoFila As Char

    Public Property Tarjeta As tarjeta
        Get
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If tarjeta_id > 0 Then
                    ' Queried once over the session connection when tarjeta_id is positive;
                    ' otherwise callers get an empty tarjeta.
                    _Tarjeta.FillBytarjeta(tarjeta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta
        End Get
        Set(value As tarjeta)
            _Tarjeta = value
        End Set
    End Property
    Public Property BancoSucursalCuenta As banco_sucursal_cuenta
        Get
            If _BancoSucursalCuenta Is Nothing Then
                _BancoSucursalCuenta = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_id > 0 Then
                    ' Looked up in the preloaded ClsEnumerados list rather than in the database.
                    ' If no entry has this id, the empty banco_sucursal_cuenta built above is
                    ' kept.
                    Dim tmp = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = banco_sucursal_cuenta_id)
                    If tmp IsNot Nothing Then _BancoSucursalCuenta = tmp
                End If
            End If
            Return _BancoSucursalCuenta
        End Get
        Set(value As banco_sucursal_cuenta)
            _BancoSucursalCuenta = value
        End Set
    End Property
    Public Property lst_TarjetacomercioPosnet As List(Of tarjeta_comercio_posnet)
        Get
            If _lst_TarjetacomercioPosnet Is Nothing Then
                _lst_TarjetacomercioPosnet = New List(Of tarjeta_comercio_posnet)
                ' The filter uses the id as it is at the first read, and the result is cached. A
                ' read before id is assigned therefore keeps the rows that matched the earlier id.
                _lst_TarjetacomercioPosnet = ClsEnumerados.Instancia.lst_tarjeta_comercio_posnet.FindAll(Function(x) x.tarjeta_comercio_id = Me.id)

            End If
            Return _lst_TarjetacomercioPosnet
        End Get
        Set(value As List(Of tarjeta_comercio_posnet))
            _lst_TarjetacomercioPosnet = value
        End Set
    End Property
    Public Property lst_TarjetaPromocionComercio As List(Of tarjeta_promocion_comercio)
        Get
            If _lst_TarjetaPromocionComercio Is Nothing Then
                _lst_TarjetaPromocionComercio = New List(Of tarjeta_promocion_comercio)
                ' Unlike the posnet list, this one runs a query on the first read, and it caches
                ' the result the same way.
                _lst_TarjetaPromocionComercio = tarjeta_promocion_comercio.FillListByTarjeta_comercio(Me.id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _lst_TarjetaPromocionComercio
        End Get
        Set(value As List(Of tarjeta_promocion_comercio))
            _lst_TarjetaPromocionComercio = value
        End Set
    End Property
    Private _Tarjeta As tarjeta
    Private _BancoSucursalCuenta As banco_sucursal_cuenta
    Private _lst_TarjetacomercioPosnet As List(Of tarjeta_comercio_posnet)
    Private _lst_TarjetaPromocionComercio As List(Of tarjeta_promocion_comercio)

    Private Shared ReadOnly Property tabla As String
        Get
            Return "tarjeta_comercio"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Sub New()
        ' Initialisation of this instance's fields is delegated to dbTABLAS for this table instead
        ' of being assigned here.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_comercio)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio)
            With cmd
                ' Table name and alias both come from shared properties, so the query follows
                ' whatever dbTABLAS reports for this table.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByTarjeta(tarjeta_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_comercio)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_comercio)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_comercio))
        ' Rows are appended in the order returned; an empty result leaves Lista as it was.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_comercio
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_comercio)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBytarjeta_comercio(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                ' Matches on id and loads only the first row; with no match, the instance keeps
                ' its current values.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & "WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Clone() As tarjeta_comercio
        Dim O As New tarjeta_comercio
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS.Insert overwrites this instance's id unconditionally and
        ' is also the method's result.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. For example, a return of 0 keeps an existing id of
        ' 15, and the method returns 15.
        If nuevoId > 0 Then Me.id = nuevoId
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public Property v_seleccionado As Boolean
        Get
            Return _v_seleccionado
        End Get
        Set(value As Boolean)
            _v_seleccionado = value
        End Set
    End Property
    Public ReadOnly Property v_Posnets As String
        Get
            Dim tmp = ""
            ' Joins descriptions with a comma and a space: A then B gives "A, B". The separator is
            ' skipped while the text so far is blank, so a blank first description followed by B
            ' gives just "B".
            For Each r As tarjeta_comercio_posnet In lst_TarjetacomercioPosnet
                If tmp.Trim.Length > 0 Then
                    tmp &= ", "
                End If

                tmp &= r.Posnet.descripcion
            Next
            Return tmp
        End Get
    End Property

    Private _v_seleccionado As Boolean
    Public ReadOnly Property vBancoSucursalCuenta() As String
        Get
            ' An id of 0 or less gives an empty string without touching BancoSucursalCuenta.
            ' Otherwise the result is that object's description, taken from the empty object when
            ' the id is not in the preloaded list.
            If Me.banco_sucursal_cuenta_id > 0 Then
                Return Me.BancoSucursalCuenta.v_Descripcion
            End If
            Return ""
        End Get
    End Property
End Class

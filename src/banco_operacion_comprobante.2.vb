' Maps rows of the banco_operacion_comprobante table, each linking a bank operation to a
' pago_cuenta, to objects. Column lists, row loading, cloning and every write are delegated to
' shared dbTABLAS routines keyed by the table name from tabla. The queries here only choose the
' filter. The related pago_cuenta and banco_operacion are loaded lazily through the session
' connection when their ids are positive, and the v display properties follow those objects
' further.
Imports MySql.Data.MySqlClient
Public Class banco_operacion_comprobante
    Private _id As Int32
    Property id As Int32
        Get
            Return Me._id
        End Get
        Set(value As Int32)
            Me._id = value
        End Set
    End Property
    Private _banco_operacion_id As Int32
    Property banco_operacion_id As Int32
        Get
            Return Me._banco_operacion_id
        End Get
        Set(value As Int32)
            Me._banco_operacion_id = value
        End Set
    End Property
    Private _pago_cuenta_id As Int32
    Property pago_cuenta_id As Int32
        Get
            Return Me._pago_cuenta_id
        End Get
        Set(value As Int32)
            Me._pago_cuenta_id = value
        End Set
    End Property
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(value As Char)
            Me._EstadoFila = value
        End Set
    End Property
    Private _Pago_cuenta As pago_cuenta
    Property Pago_cuenta() As pago_cuenta
        Get
            ' The first read builds an empty pago_cuenta and loads it only when pago_cuenta_id is
            ' above 0. The result is cached until the setter replaces it.
            If Me._Pago_cuenta Is Nothing Then
                Me._Pago_cuenta = New pago_cuenta
                If Me._pago_cuenta_id > 0 Then Me._Pago_cuenta.FillBypago_cuenta(Me._pago_cuenta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Pago_cuenta
        End Get
        Set(value As pago_cuenta)
            Me._Pago_cuenta = value
        End Set
    End Property
    Private _Banco_operacion As banco_operacion
    Property Banco_operacion() As banco_operacion
        Get
            ' The same lazy rule applies here: an id of 0 yields an unfilled banco_operacion
            ' without a query.
            If Me._Banco_operacion Is Nothing Then
                Me._Banco_operacion = New banco_operacion
                If Me._banco_operacion_id > 0 Then Me._Banco_operacion.FillBybanco_operacion(Me._banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Banco_operacion
        End Get
        Set(value As banco_operacion)
            Me._Banco_operacion = value
        End Set
    End Property
#Region "CAMPOS"
    ''' <summary>
    ''' This single name is passed to every dbTABLAS call, so it must match the real table name.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "banco_operacion_comprobante"
        End Get
    End Property
    ''' <summary>
    ''' Yields "b" for this table, the same alias the SELECT statements below give the table.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(banco_operacion_comprobante.tabla)
        End Get
    End Property
    ''' <summary>
    ''' The nullable flags are forwarded unchanged. Leaving either as Nothing passes no value for
    ''' that filter to dbTABLAS.misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(
                                              Optional ByVal esPrimary? As Boolean = Nothing,
                                              Optional ByVal esAutoIncrement? As Boolean = Nothing
                                              ) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(table:=banco_operacion_comprobante.tabla,
                                         esPrimary:=esPrimary,
                                         esAutoIncrement:=esAutoIncrement)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(banco_operacion_comprobante.tabla)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Initialization of the new instance is left to dbTABLAS.Nuevo for this table.
    ''' </summary>
    Sub New()
        Call dbTABLAS.Nuevo(Me, banco_operacion_comprobante.tabla)
    End Sub

    ''' <summary>
    ''' Reads all rows without a filter; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_comprobante)
        Using cmd As New MySqlCommand
            Dim objetos As New List(Of banco_operacion_comprobante)
            With cmd
                .CommandText = "SELECT " & banco_operacion_comprobante.CAMPOS & " FROM banco_operacion_comprobante b"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                banco_operacion_comprobante.CargarLista(Dt, objetos)
            End With
            Return objetos
        End Using
    End Function

    ''' <summary>
    ''' Returns every comprobante row attached to one bank operation.
    ''' </summary>
    Public Shared Function FillListByBanco_operacion(ByVal banco_operacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_comprobante)
        Using cmd As New MySqlCommand
            Dim objetos As New List(Of banco_operacion_comprobante)
            With cmd
                .CommandText = "SELECT " & banco_operacion_comprobante.CAMPOS & " FROM banco_operacion_comprobante b" & vbCrLf
                .CommandText += "WHERE banco_operacion_id = ?banco_operacion_id"
                .Parameters.AddWithValue("?banco_operacion_id", banco_operacion_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                banco_operacion_comprobante.CargarLista(Dt, objetos)
            End With
            Return objetos
        End Using
    End Function

    ''' <summary>
    ''' Appends one object per row to the list it receives without clearing it first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_operacion_comprobante))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim N As New banco_operacion_comprobante
                banco_operacion_comprobante.CargarFila(Fila, N)
                Lista.Add(N)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Column-to-property mapping, including any null handling, is done by dbTABLAS.CargarFila.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_operacion_comprobante)
        dbTABLAS.CargarFila(O, banco_operacion_comprobante.tabla, Fila)
    End Sub
    Public Function Clone() As cheque_movimiento
        Dim O As New cheque_movimiento
        dbTABLAS.Clone(Me, banco_operacion_comprobante.tabla, O)
        Return O
    End Function
    ''' <summary>
    ''' id is overwritten with whatever dbTABLAS.Insert returns, unconditionally, and that value is
    ''' also the result.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, banco_operacion_comprobante.tabla, _Conexion, _tran)
        Insert = Me.id
    End Function
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, banco_operacion_comprobante.tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' id changes only when the helper returns a positive value. Otherwise the current id is kept
    ''' and returned.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim newID = dbTABLAS.InsertUpdate(Me, banco_operacion_comprobante.tabla, _Conexion, _tran)
        If newID > 0 Then Me.id = newID
        Return Me.id
    End Function
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, banco_operacion_comprobante.tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Reading any v property lazily loads Pago_cuenta and then the objects chained from it. With
    ''' pago_cuenta_id 0, the values come from unfilled objects.
    ''' </summary>
    Public ReadOnly Property vNroReferencia() As String
        Get
            Return Me.Pago_cuenta.nro_referencia
        End Get
    End Property

    ''' <summary>
    ''' The origin text goes through the account's vCuentaACobrar, while vCuentaDestino reads the
    ''' same Cuenta directly.
    ''' </summary>
    Public ReadOnly Property vCuentaOrigen() As String
        Get
            Return Me.Pago_cuenta.Banco_sucursal_cuenta.Cuenta.vCuentaACobrar.v_IdDescripcion
        End Get
    End Property

    ''' <summary>
    ''' The amount is the total of the payment linked to the pago_cuenta, not a column of this
    ''' table.
    ''' </summary>
    Public ReadOnly Property vImporte As Decimal
        Get
            Return Me.Pago_cuenta.Pago.v_total
        End Get
    End Property

    Public ReadOnly Property vCuentaDestino() As String
        Get
            Return Me.Pago_cuenta.Banco_sucursal_cuenta.Cuenta.v_IdDescripcion
        End Get
    End Property
End Class

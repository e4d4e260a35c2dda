' Maps rows of banco_operacion_comprobante, which link a bank operation to a pago_cuenta, to
' objects and writes them back. Unlike the cheque link table, the column list, default values, row
' loading, cloning and every write are handed to dbTABLAS with the table name from tabla, while
' the read queries are still written here. The related payment and operation load on first access
' with the session connection, and the calculated properties read through the payment.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class banco_operacion_comprobante
    Private _id As Integer
    Private _banco_operacion_id As Integer
    Private _pago_cuenta_id As Integer
    Private _EstadoFila As Char

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property banco_operacion_id() As Integer
        Get
            Return _banco_operacion_id
        End Get
        Set(value As Integer)
            _banco_operacion_id = value
        End Set
    End Property
    Public Property pago_cuenta_id() As Integer
        Get
            Return _pago_cuenta_id
        End Get
        Set(value As Integer)
            _pago_cuenta_id = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    'Campos Relacionados.
    Private _Pago_cuenta As pago_cuenta
    Public Property Pago_cuenta As pago_cuenta
        Get
            ' The first read caches an empty pago_cuenta, filled only when pago_cuenta_id is
            ' positive. It is not reloaded if the id changes later.
            If _Pago_cuenta Is Nothing Then
                _Pago_cuenta = New pago_cuenta
                If _pago_cuenta_id > 0 Then
                    _Pago_cuenta.FillBypago_cuenta(_pago_cuenta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_cuenta
        End Get
        Set(value As pago_cuenta)
            _Pago_cuenta = value
        End Set
    End Property

    Private _Banco_operacion As banco_operacion
    Public Property Banco_operacion As banco_operacion
        Get
            ' Same lazy pattern: with banco_operacion_id at 0, an empty operation is cached
            ' without querying.
            If _Banco_operacion Is Nothing Then
                _Banco_operacion = New banco_operacion
                If _banco_operacion_id > 0 Then
                    _Banco_operacion.FillBybanco_operacion(_banco_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Banco_operacion
        End Get
        Set(value As banco_operacion)
            _Banco_operacion = value
        End Set
    End Property
    'Metodos Habituales.
    Private Shared ReadOnly Property tabla As String
        Get
            ' Every dbTABLAS call here is keyed by this name, so columns, defaults and writes all
            ' follow it.
            Return "banco_operacion_comprobante"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' Takes the first letter of tabla, which gives "b".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Initial field values come from dbTABLAS.Nuevo for this table rather than from assignments
    ''' here.
    ''' </summary>
    Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Returns every row with no filter; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_comprobante)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of banco_operacion_comprobante)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_comprobante b"

            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByBanco_operacion(banco_operacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion_comprobante)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand()
            Dim Lista As New List(Of banco_operacion_comprobante)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion_comprobante b" & vbCrLf
            Comando.CommandText &= "WHERE banco_operacion_id = ?banco_operacion_id"
            Comando.Parameters.AddWithValue("?banco_operacion_id", banco_operacion_id)
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the caller's list, one new object per row; no rows leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_operacion_comprobante))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New banco_operacion_comprobante
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Column-to-property copying, including any NULL handling, is done by dbTABLAS for this table.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_operacion_comprobante)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    Function Clone() As banco_operacion_comprobante
        Dim Nuevo As New banco_operacion_comprobante
        dbTABLAS.Clone(Me, tabla, Nuevo)
        Return Nuevo
    End Function

    ''' <summary>
    ''' id is overwritten with whatever dbTABLAS.Insert returns, including 0.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' id is replaced only by a positive result. A 0 from dbTABLAS.InsertUpdate keeps the current
    ''' id, which is what gets returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim idactual As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If idactual > 0 Then
            Me.id = idactual
        End If
        Return id
    End Function

    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    'Fin Metodos Habituales



#Region "Calculados Modelo"


    ''' <summary>
    ''' Each calculated property goes through Pago_cuenta, so the first read may query the database.
    ''' A pago_cuenta_id of 0 leaves an empty payment whose values are read instead.
    ''' </summary>
    Public ReadOnly Property vNroReferencia As String
        Get
            Return Pago_cuenta.nro_referencia
        End Get
    End Property
    Public ReadOnly Property vCuentaOrigen As String
        Get
            ' This reads four levels through Pago_cuenta, and the Cuenta at the end supplies
            ' vCuentaACobrar; vCuentaDestino below reads the same Cuenta's own description.
            Return Pago_cuenta.Banco_sucursal_cuenta.Cuenta.vCuentaACobrar.v_IdDescripcion
        End Get
    End Property
    Public ReadOnly Property vImporte As Decimal
        Get
            Return Pago_cuenta.Pago.v_total
        End Get
    End Property

    Public ReadOnly Property vCuentaDestino As String
        Get
            Return Pago_cuenta.Banco_sucursal_cuenta.Cuenta.v_IdDescripcion
        End Get
    End Property
#End Region

End Class

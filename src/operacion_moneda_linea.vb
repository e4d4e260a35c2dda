' Maps rows of the MySQL table operacion_moneda_linea to objects: each instance holds one row's
' columns, and the related pago and operacion_moneda are loaded from the database the first time
' they are read. Every read query selects the CAMPOS column list and passes its DataTable through
' CargarLista or CargarFila, which turn NULL columns into 0. The write methods share one pattern:
' open the connection if needed, use the caller's transaction or start their own, run one
' statement, and commit or roll back only their own transaction.
Imports MySql.Data.MySqlClient
Public Class operacion_moneda_linea
    Public Property id As Integer
    Public Property importe As Decimal
    Public Property cotizacion As Decimal
    Public Property operacion_moneda_id As Integer
    Public Property pago_id As Integer
    ''' <summary>
    ''' Never set from the database; Clone copies it, and the constructor leaves it at the Char
    ''' default.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Loads lazily with the session connection. On first read with pago_id 0, it returns an empty
    ''' pago that was not loaded. Once cached, a later change to pago_id does not reload it; assign
    ''' Nothing through the setter to force a reload.
    ''' </summary>
    Public Property Pago As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago
                If _pago_id > 0 Then
                    _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property
    Private _Pago As pago

    ''' <summary>
    ''' Same lazy rule as Pago: it loads only if operacion_moneda_id is above 0, and the first
    ''' object read stays cached until replaced through the setter.
    ''' </summary>
    Public Property Operacion_moneda As operacion_moneda
        Get
            If _Operacion_moneda Is Nothing Then
                _Operacion_moneda = New operacion_moneda
                If _operacion_moneda_id > 0 Then
                    _Operacion_moneda.FillByoperacion_moneda(_operacion_moneda_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Operacion_moneda
        End Get
        Set(value As operacion_moneda)
            _Operacion_moneda = value
        End Set
    End Property
    Private _Operacion_moneda As operacion_moneda

    ''' <summary>
    ''' Every column carries the alias o, so each query that uses this list must name the table as
    ''' o. The column names must match the ones CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "o.id,o.importe,o.cotizacion,o.operacion_moneda_id,o.pago_id"
        End Get
    End Property

    Public Sub New()

        ' Documentado
        Me.id = 0
        ' Documentado
        Me.importe = 0
        ' Documentado
        Me.cotizacion = 0
        ' Documentado
        Me.operacion_moneda_id = 0
        ' Documentado
        Me.pago_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields. The cached Pago and Operacion_moneda are not carried over, so
    ''' the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As operacion_moneda_linea
        Dim resp As New operacion_moneda_linea
        resp.id = Me.id
        resp.importe = Me.importe
        resp.cotizacion = Me.cotizacion
        resp.operacion_moneda_id = Me.operacion_moneda_id
        resp.pago_id = Me.pago_id
        resp.EstadoFila = Me.EstadoFila
        Return resp
    End Function
    ''' <summary>
    ''' Returns every row in the table, or an empty list when the table has none. Row order is
    ''' whatever the server returns, since the query has no ORDER BY.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of operacion_moneda_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of operacion_moneda_linea)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM operacion_moneda_linea o"
            Comm.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Fills this instance from the first row returned for the payment. If several lines share the
    ''' pago_id, only one is loaded. If none match, the current field values are left untouched.
    ''' </summary>
    Public Sub FillByPago(PagoId As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM operacion_moneda_linea o WHERE pago_id=?pago_id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("?pago_id", PagoId)
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Shared Function FillListByOperacion_moneda(ByVal operacion_moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of operacion_moneda_linea)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of operacion_moneda_linea)
            ' vbCrLf only separates the two parts of the SQL text so the WHERE clause is not glued
            ' to the alias.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM operacion_moneda_linea o" & vbCrLf
            Comm.CommandText += "WHERE operacion_moneda_id = ?operacion_moneda_id"
            Comm.Parameters.AddWithValue("?operacion_moneda_id", operacion_moneda_id)
            Comm.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given and does not clear it first, so a caller passing a non-empty
    ''' list keeps its old items.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of operacion_moneda_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New operacion_moneda_linea
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Each column is checked for DBNull and falls back to 0. For example, a row with cotizacion
    ''' NULL and importe 150.25 gives cotizacion 0 and importe 150.25.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As operacion_moneda_linea)
        ' Documentado
        If Fila("id") IsNot System.DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        ' Documentado
        If Fila("importe") IsNot System.DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0
        End If
        ' Documentado
        If Fila("cotizacion") IsNot System.DBNull.Value Then
            O.cotizacion = CDec(Fila("cotizacion"))
        Else
            O.cotizacion = 0
        End If
        ' Documentado
        If Fila("operacion_moneda_id") IsNot System.DBNull.Value Then
            O.operacion_moneda_id = CInt(Fila("operacion_moneda_id"))
        Else
            O.operacion_moneda_id = 0
        End If
        ' Documentado
        If Fila("pago_id") IsNot System.DBNull.Value Then
            O.pago_id = CInt(Fila("pago_id"))
        Else
            O.pago_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads the row with this primary key into the current instance. If no row matches, the
    ''' instance keeps its previous values, so callers can check whether id is still 0.
    ''' </summary>
    Public Sub FillByoperacion_moneda_linea(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM operacion_moneda_linea o WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim adapter As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The id column is left out of the INSERT so the server assigns it; afterwards LastInsertedId
    ''' is written back into id and returned. The connection is opened if needed and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Filasafectadas As Integer
        Dim param As New MySqlParameter
        Dim MyTrans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Without a caller transaction, this method owns one and commits or rolls it back
            ' itself. With one, commit and rollback are left to the caller, so several writes can
            ' share it.
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction
            Else
                MyTrans = _tran
            End If
            Comm.Transaction = MyTrans
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "INSERT INTO operacion_moneda_linea (importe,cotizacion,operacion_moneda_id,pago_id) VALUES (?importe,?cotizacion,?operacion_moneda_id,?pago_id)"
                ' Documentado
                Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 12).Value = importe
                ' Documentado
                Comm.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 12).Value = cotizacion
                ' Documentado
                Comm.Parameters.Add("?operacion_moneda_id", MySqlDbType.UInt24, 5).Value = operacion_moneda_id
                ' Documentado
                Comm.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10).Value = pago_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTrans.Rollback()
                End If
                ' Only the message is rethrown in a new plain Exception, so callers see the type
                ' Exception rather than the original MySqlException.
                Throw New Exception(ex.Message)
            End Try
            Me.id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever the statement runs without error, including when no row has this id;
    ''' failures surface only as exceptions.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Filasafectadas As Integer
        Dim param As New MySqlParameter
        Dim MyTrans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction
            Else
                MyTrans = _tran
            End If
            Comm.Transaction = MyTrans
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "UPDATE operacion_moneda_linea SET importe=?importe,cotizacion=?cotizacion,operacion_moneda_id=?operacion_moneda_id,pago_id=?pago_id WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                ' Documentado
                Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 12).Value = importe
                ' Documentado
                Comm.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 12).Value = cotizacion
                ' Documentado
                Comm.Parameters.Add("?operacion_moneda_id", MySqlDbType.UInt24, 5).Value = operacion_moneda_id
                ' Documentado
                Comm.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10).Value = pago_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Works as an upsert. An id of 0 is sent as NULL, so the server generates a new key. A
    ''' non-zero id updates that row if it exists, or inserts it with that key if it does not.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Filasafectadas As Integer
        Dim param As New MySqlParameter
        Dim MyTrans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction
            Else
                MyTrans = _tran
            End If
            Comm.Transaction = MyTrans
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO operacion_moneda_linea (id,importe,cotizacion,operacion_moneda_id,pago_id) VALUES (?id,?importe,?cotizacion,?operacion_moneda_id,?pago_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE importe=?importe,cotizacion=?cotizacion,operacion_moneda_id=?operacion_moneda_id,pago_id=?pago_id"
                param = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = id
                End If
                ' Documentado
                param = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 12)
                param.Value = importe
                ' Documentado
                param = Comm.Parameters.Add("?cotizacion", MySqlDbType.Decimal, 12)
                param.Value = cotizacion
                ' Documentado
                param = Comm.Parameters.Add("?operacion_moneda_id", MySqlDbType.UInt24, 5)
                param.Value = operacion_moneda_id
                ' Documentado
                param = Comm.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                param.Value = pago_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' When a new auto key was generated, it replaces id. For example, id 0 becomes NULL,
            ' the server assigns 57, and 57 is returned. For an existing id 12, the row is updated
            ' and 12 is returned unchanged.
            If Comm.LastInsertedId > 0 Then
                id = CInt(Comm.LastInsertedId)
            End If
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the current id and returns True even if no row matched; errors come back as
    ''' exceptions, with the same transaction ownership rule as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Filasafectadas As Integer
        Dim param As New MySqlParameter
        Dim MyTrans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                MyTrans = _Conexion.BeginTransaction
            Else
                MyTrans = _tran
            End If
            Comm.Transaction = MyTrans
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "DELETE FROM operacion_moneda_linea WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    MyTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    MyTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reading this can hit the database twice, once for the lazy Pago and once for its Forma_pago
    ''' relation, using the session connection rather than one passed in.
    ''' </summary>
    Public ReadOnly Property vFormaPago As String
        Get
            Return Pago.Forma_pago.nombre
        End Get
    End Property

    ''' <summary>
    ''' Formats the payment's importe with CStr, which follows the current culture, so the decimal
    ''' separator depends on the machine's regional settings.
    ''' </summary>
    Public ReadOnly Property vImportePago As String
        Get
            Return CStr(Pago.importe)
        End Get
    End Property

End Class

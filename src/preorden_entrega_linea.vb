' Maps rows of the MySQL table preorden_entrega_linea to objects of this class and writes them
' back. Every read builds a SELECT over the CAMPOS column list, fills a DataTable and hands each
' row to CargarFila, which turns NULL columns into 0 or empty strings. The four related objects
' behind the id fields are fetched lazily, through the session connection, the first time their
' property is read. The write methods open a closed connection and either join a transaction
' supplied by the caller or start, commit and roll back their own. They rethrow any failure as a
' plain Exception that holds only the message.
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Web
Imports sistemaActual.ClsVariablesSesion
Imports sistemaActual.ClsUtilidadesSistema
Imports System.Data.Common
Imports System.Windows.Forms
Imports modFunciones.ClsUtilidadesSistema
Imports System.Runtime.CompilerServices


''' <summary>
''' One instance stands for one row. The *_id fields hold the keys of related rows and are what gets
''' saved, while the cached related objects are never written by the SQL in this class.
''' </summary>
Public Class preorden_entrega_linea
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property

    Private _cod_bar As String
    Public Property cod_bar() As String
        Get
            Return _cod_bar
        End Get
        Set(ByVal value As String)
            _cod_bar = value
        End Set
    End Property

    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property

    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal value As Decimal)
            _cantidad = value
        End Set
    End Property

    Private _tipo_entrega As String
    Public Property tipo_entrega() As String
        Get
            Return _tipo_entrega
        End Get
        Set(ByVal value As String)
            _tipo_entrega = value
        End Set
    End Property

    Private _deposito_id As Int32
    Public Property deposito_id() As Int32
        Get
            Return _deposito_id
        End Get
        Set(ByVal value As Int32)
            _deposito_id = value
        End Set
    End Property

    Private _preorden_entrega_id As Int32
    Public Property preorden_entrega_id() As Int32
        Get
            Return _preorden_entrega_id
        End Get
        Set(ByVal value As Int32)
            _preorden_entrega_id = value
        End Set
    End Property

    Private _prefactura_linea_id As Int32
    Public Property prefactura_linea_id() As Int32
        Get
            Return _prefactura_linea_id
        End Get
        Set(ByVal value As Int32)
            _prefactura_linea_id = value
        End Set
    End Property

    Private _producto_id As Int32
    Public Property producto_id() As Int32
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Int32)
            _producto_id = value
        End Set
    End Property

    ''' <summary>
    ''' Kept only in memory: no query or write here reads or sets it, New leaves it at the default
    ''' character, and Clone is the only member here that copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first read and then cached, so changing prefactura_linea_id afterwards does not
    ''' reload it. With an id of 0 or less the getter returns an empty prefactura_linea without
    ''' querying. Setting the property to Nothing makes the next read load it again.
    ''' </summary>
    Private _Prefactura_linea As prefactura_linea
    Public Property Prefactura_linea() As prefactura_linea
        Get
            If _Prefactura_linea Is Nothing Then
                _Prefactura_linea = New prefactura_linea()
                If _prefactura_linea_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Prefactura_linea.FillByprefactura_linea(_prefactura_linea_id, .getConn)
                    End With
                End If
            End If
            Return _Prefactura_linea
        End Get
        Set(ByVal value As prefactura_linea)
            _Prefactura_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern, keyed by preorden_entrega_id. It loads through the connection from
    ''' ClsVariablesSesion.Instancia, not one passed by the caller.
    ''' </summary>
    Private _Preorden_entrega As preorden_entrega
    Public Property Preorden_entrega() As preorden_entrega
        Get
            If _Preorden_entrega Is Nothing Then
                _Preorden_entrega = New preorden_entrega()
                If _preorden_entrega_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Preorden_entrega.FillBypreorden_entrega(_preorden_entrega_id, .getConn)
                    End With
                End If
            End If
            Return _Preorden_entrega
        End Get
        Set(ByVal value As preorden_entrega)
            _Preorden_entrega = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load, keyed by producto_id; an id of 0 yields a blank producto rather than
    ''' Nothing.
    ''' </summary>
    Private _Producto As producto
    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto()
                If _producto_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Producto.FillByproducto(_producto_id, .getConn)
                    End With
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load, keyed by deposito_id; an id of 0 yields a blank deposito.
    ''' </summary>
    Private _Deposito As deposito
    Public Property Deposito() As deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New deposito()
                If _deposito_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Deposito.FillBydeposito(_deposito_id, .getConn)
                    End With
                End If
            End If
            Return _Deposito
        End Get
        Set(ByVal value As deposito)
            _Deposito = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias p, so any query that uses this list must name the table as p.
    ''' The result columns come back without the prefix, which is why CargarFila can read them as
    ''' id, cod_bar and so on.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.cod_bar,p.descripcion,p.cantidad,p.tipo_entrega,p.deposito_id,p.preorden_entrega_id,p.prefactura_linea_id,p.producto_id"
        End Get
    End Property

    ''' <summary>
    ''' Starts every field at 0 or an empty string, so an object built here matches what CargarFila
    ''' produces for a row full of NULLs.
    ''' </summary>
    Public Sub New()
        id = 0
        cod_bar = ""
        descripcion = ""
        cantidad = 0
        tipo_entrega = ""
        deposito_id = 0
        producto_id = 0
        preorden_entrega_id = 0
        prefactura_linea_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and leaves the cached related objects behind, so the copy
    ''' reloads them on demand from its own ids. The copy keeps id, so saving it with Update or
    ''' InsertUpdate targets the same row.
    ''' </summary>
    Public Function Clone() As preorden_entrega_linea
        Dim o As New preorden_entrega_linea()

        o.id = Me.id
        o.cod_bar = Me.cod_bar
        o.descripcion = Me.descripcion
        o.cantidad = Me.cantidad
        o.tipo_entrega = Me.tipo_entrega
        o.deposito_id = Me.deposito_id
        o.preorden_entrega_id = Me.preorden_entrega_id
        o.prefactura_linea_id = Me.prefactura_linea_id
        o.producto_id = Me.producto_id
        o.EstadoFila = Me.EstadoFila
        Return o
    End Function

    ''' <summary>
    ''' Returns every row of the table, with no filter or order; an empty table gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of preorden_entrega_linea)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of preorden_entrega_linea)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM preorden_entrega_linea p"
            _Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the lines tied to one prefactura_linea. The id is sent as a parameter, and an id
    ''' with no matches gives an empty list.
    ''' </summary>
    Public Shared Function FillListByPreFacturaLinea(prefactura_linea_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of preorden_entrega_linea)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of preorden_entrega_linea)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM preorden_entrega_linea p
"
            _Comando.Parameters.AddWithValue("?prefactura_linea_id", prefactura_linea_id)
            ' The line break at the end of the literal above is what separates the alias p from
            ' WHERE. Joined without it, the text would read pWHERE and the statement would no
            ' longer parse.
            _Comando.CommandText &= "WHERE prefactura_linea_id = ?prefactura_linea_id"
            _Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Works like FillListByPreFacturaLinea but filters by the parent preorden_entrega, giving all
    ''' lines of one pre-order.
    ''' </summary>
    Public Shared Function FillListByPreorden_entrega(preorden_entrega_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of preorden_entrega_linea)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of preorden_entrega_linea)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM preorden_entrega_linea p
"
            _Comando.Parameters.AddWithValue("?preorden_entrega_id", preorden_entrega_id)
            ' Depends on the line break in the literal above in the same way, so keep it if the
            ' text is rewritten.
            _Comando.CommandText &= "WHERE preorden_entrega_id = ?preorden_entrega_id"
            _Comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Builds one new object per row, in the order the rows came back. It appends to the list the
    ''' caller supplies, so any items already in that list remain.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of preorden_entrega_linea))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim o As New preorden_entrega_linea()
                CargarFila(Dr, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull before assignment, so NULL becomes 0 or an empty string.
    ''' The assignments rely on implicit conversion from the column's type: a numeric value outside
    ''' the Int32 range, such as an unsigned id above 2147483647, raises an overflow instead of
    ''' loading. EstadoFila and the cached related objects are left as they were.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As preorden_entrega_linea)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("cod_bar") IsNot DBNull.Value Then O.cod_bar = Fila("cod_bar") Else O.cod_bar = ""
        If Fila("descripcion") IsNot DBNull.Value Then O.descripcion = Fila("descripcion") Else O.descripcion = ""
        If Fila("cantidad") IsNot DBNull.Value Then O.cantidad = Fila("cantidad") Else O.cantidad = 0
        If Fila("tipo_entrega") IsNot DBNull.Value Then O.tipo_entrega = Fila("tipo_entrega") Else O.tipo_entrega = ""
        If Fila("deposito_id") IsNot DBNull.Value Then O.deposito_id = Fila("deposito_id") Else O.deposito_id = 0
        If Fila("preorden_entrega_id") IsNot DBNull.Value Then O.preorden_entrega_id = Fila("preorden_entrega_id") Else O.preorden_entrega_id = 0
        If Fila("producto_id") IsNot DBNull.Value Then O.producto_id = Fila("producto_id") Else O.producto_id = 0
        If Fila("prefactura_linea_id") IsNot DBNull.Value Then O.prefactura_linea_id = Fila("prefactura_linea_id") Else O.prefactura_linea_id = 0

    End Sub

    ''' <summary>
    ''' Fills this instance in place from the row with the given id. When no row matches, nothing is
    ''' changed, so a fresh object still has id 0 afterwards.
    ''' </summary>
    Public Sub FillBypreorden_entrega_linea(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM preorden_entrega_linea p WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds a new row without sending id, lets the database assign the key, then stores that key in
    ''' id and returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim p As New MySqlParameter()
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            ' The connection is opened only when it is Closed, and it is left open on return;
            ' BeginTransaction below needs it open.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With no transaction from the caller, the method owns one and commits or rolls it
            ' back itself. With a caller's transaction it does neither, so the caller decides the
            ' outcome of the whole batch.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO preorden_entrega_linea (cod_bar,descripcion,cantidad,tipo_entrega,deposito_id,preorden_entrega_id,prefactura_linea_id,producto_id) VALUES (?cod_bar,?descripcion,?cantidad,?tipo_entrega,?deposito_id,?preorden_entrega_id,?prefactura_linea_id,?producto_id)"
                p = _Comando.Parameters.Add("?cod_bar", MySqlDbType.VarChar, 30) : p.Value = cod_bar
                p = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : p.Value = descripcion
                p = _Comando.Parameters.Add("?cantidad", MySqlDbType.Decimal, 9) : p.Value = cantidad
                p = _Comando.Parameters.Add("?tipo_entrega", MySqlDbType.Enum, 0) : p.Value = tipo_entrega
                p = _Comando.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5) : p.Value = deposito_id
                p = _Comando.Parameters.Add("?preorden_entrega_id", MySqlDbType.UInt32, 10) : p.Value = preorden_entrega_id
                ' For an Int32, Nothing equals 0, so a prefactura_linea_id of 15 is sent as 15
                ' while 0 is stored as NULL.
                p = _Comando.Parameters.Add("?prefactura_linea_id", MySqlDbType.UInt32, 10) : If prefactura_linea_id = Nothing Then p.Value = DBNull.Value Else p.Value = prefactura_linea_id
                p = _Comando.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10) : p.Value = producto_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Transaccion.Commit()
            Catch ex As Exception
                ' Only a transaction begun here is rolled back. The error then reaches callers as
                ' a general Exception carrying the original message, not as the driver's exception
                ' type.
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long; storing it in id and returning it converts it to Int32.
            id = _Comando.LastInsertedId()
            Return _Comando.LastInsertedId()
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose key equals id. It returns True whenever no exception
    ''' occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter()
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE preorden_entrega_linea SET cod_bar=?cod_bar,descripcion=?descripcion,cantidad=?cantidad,tipo_entrega=?tipo_entrega,deposito_id=?deposito_id,preorden_entrega_id=?preorden_entrega_id,prefactura_linea_id=?prefactura_linea_id,producto_id=?producto_id WHERE id=?id"
                ' Parameters are bound by name, so adding ?id first need not match its place at
                ' the end of the statement.
                p = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10) : p.Value = id
                p = _Comando.Parameters.Add("?cod_bar", MySqlDbType.VarChar, 30) : p.Value = cod_bar
                p = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : p.Value = descripcion
                p = _Comando.Parameters.Add("?cantidad", MySqlDbType.Decimal, 9) : p.Value = cantidad
                p = _Comando.Parameters.Add("?tipo_entrega", MySqlDbType.Enum, 0) : p.Value = tipo_entrega
                p = _Comando.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5) : p.Value = deposito_id
                p = _Comando.Parameters.Add("?preorden_entrega_id", MySqlDbType.UInt32, 10) : p.Value = preorden_entrega_id
                p = _Comando.Parameters.Add("?prefactura_linea_id", MySqlDbType.UInt32, 10) : If prefactura_linea_id = Nothing Then p.Value = DBNull.Value Else p.Value = prefactura_linea_id
                p = _Comando.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10) : p.Value = producto_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts, or updates when the key already exists, in one statement. An id of 0 is sent as
    ''' NULL, so the database supplies the key as it does in Insert. A positive id that already
    ''' exists updates that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim p As New MySqlParameter()
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO preorden_entrega_linea (id,cod_bar,descripcion,cantidad,tipo_entrega,deposito_id,preorden_entrega_id,prefactura_linea_id,producto_id) VALUES (?id,?cod_bar,?descripcion,?cantidad,?tipo_entrega,?deposito_id,?preorden_entrega_id,?prefactura_linea_id,?producto_id)
 ON DUPLICATE KEY UPDATE cod_bar=?cod_bar,descripcion=?descripcion,cantidad=?cantidad,tipo_entrega=?tipo_entrega,deposito_id=?deposito_id,preorden_entrega_id=?preorden_entrega_id,prefactura_linea_id=?prefactura_linea_id,producto_id=?producto_id"
                ' Nothing compares equal to 0 here, so the zero id of a new object becomes NULL.
                p = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10) : If id = Nothing Then p.Value = DBNull.Value Else p.Value = id
                p = _Comando.Parameters.Add("?cod_bar", MySqlDbType.VarChar, 30) : p.Value = cod_bar
                p = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : p.Value = descripcion
                p = _Comando.Parameters.Add("?cantidad", MySqlDbType.Decimal, 9) : p.Value = cantidad
                p = _Comando.Parameters.Add("?tipo_entrega", MySqlDbType.Enum, 0) : p.Value = tipo_entrega
                p = _Comando.Parameters.Add("?deposito_id", MySqlDbType.UInt24, 5) : p.Value = deposito_id
                p = _Comando.Parameters.Add("?preorden_entrega_id", MySqlDbType.UInt32, 10) : p.Value = preorden_entrega_id
                p = _Comando.Parameters.Add("?prefactura_linea_id", MySqlDbType.UInt32, 10) : If prefactura_linea_id = Nothing Then p.Value = DBNull.Value Else p.Value = prefactura_linea_id
                p = _Comando.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10) : p.Value = producto_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the server reports a positive inserted id, so a reported
            ' 0 keeps the current id. The raw value is still returned, so read id rather than the
            ' return value to learn the row key.
            If _Comando.LastInsertedId > 0 Then id = _Comando.LastInsertedId()
            Return _Comando.LastInsertedId()
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose key equals id. Like Update, it returns True on any run that does not
    ''' throw, including when no row matched, and it leaves the object in memory and its id
    ''' unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter()
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM preorden_entrega_linea WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class

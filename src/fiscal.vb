' Maps rows of the MySQL table fiscal to fiscal objects and writes them back. Reads build a SELECT
' from CAMPOS, fill a DataTable and pass it through CargarLista and CargarFila, which turn DBNull
' into the same defaults the constructor uses. Insert, Update, InsertUpdate and Delete share one
' pattern: open the connection if it is closed, use the caller's transaction or start their own,
' and commit or roll back only a transaction they started. sucursal_id is never loaded from a row;
' it is derived from the point of sale, which is resolved lazily from pto_vta_id, so pto_vta_id
' must be set before a write.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' Definición de una caja impresora fiscal
''' </summary>
Public Class fiscal


    Private _sucursal_id As Integer
    ''' <summary>
    ''' Cache behind Pto_vta; Nothing means not resolved yet. The pto_vta_id setter resets it when
    ''' the id changes.
    ''' </summary>
    Private _Pto_vta As modEntities.pto_vta
    Private _Sucursal As modEntities.sucursal

    Public Property id() As Integer

    Public Property nombre() As String

    Public Property numero() As Integer

    Public Property baja() As Boolean

    ''' <summary>
    ''' Derived on every read from Pto_vta rather than stored, and CargarFila does not fill it.
    ''' Insert, Update and InsertUpdate write it to the sucursal_id column, which is the column
    ''' FillListBySucursal filters on.
    ''' </summary>
    ReadOnly Property sucursal_id() As Integer
        Get
            sucursal_id = Pto_vta.sucursal_id
        End Get
    End Property

    Public Property marca() As String

    Public Property modelo() As Integer

    Public Property baudios() As Integer

    Public Property puerto() As Integer

    ''' <summary>
    ''' Punto de venta
    ''' </summary>
    Private _pto_vta_id As Integer
    Public Property pto_vta_id() As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal value As Integer)
            ' The cache is cleared only on a real change, so assigning the same id again, as
            ' CargarFila may do, keeps the resolved object.
            If value <> _pto_vta_id Then _Pto_vta = Nothing
            _pto_vta_id = value
        End Set
    End Property

    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, and no write sends it to the database;
    ''' Clone is the only method here that copies it.
    ''' </summary>
    Public Property EstadoFila() As Char

    ''' <summary>
    ''' Punto de venta
    ''' </summary>
    Public Property Pto_vta() As pto_vta
        Get
            ' The point of sale is resolved once from the shared ClsEnumerados list and cached. If
            ' no entry matches pto_vta_id, an empty pto_vta is cached instead of Nothing, so
            ' dependent properties still get an object. Changing pto_vta_id clears this cache, so
            ' the next read resolves it again.
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta
                ' Ids of 0 or less skip the lookup and keep the empty pto_vta.
                If _pto_vta_id > 0 Then
                    ' The query is deferred, so Count and First each enumerate the list; if
                    ' several entries share the id, the first one wins.
                    Dim r = From p In ClsEnumerados.Instancia.lstPtoVta
                            Where p.id = pto_vta_id
                    If r.Count > 0 Then
                        _Pto_vta = r.First
                    End If
                End If
            End If
            Return _Pto_vta
        End Get
        Set(ByVal value As pto_vta)
            ' Storing an object here does not change _pto_vta_id, so pto_vta_id and Pto_vta can
            ' disagree until pto_vta_id is changed, which discards this object.
            _Pto_vta = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this triggers the lazy resolution in Pto_vta, since VB names are case-insensitive
    ''' and Pto_Vta is the same property.
    ''' </summary>
    ReadOnly Property Sucursal As sucursal
        Get
            sucursal = Pto_Vta.Sucursal


        End Get
    End Property

    Private _lstFiscalLote As List(Of fiscal_lote)
    Public Property lstFiscalLote As List(Of fiscal_lote)
        Get
            ' Created empty on first read and never loaded from the database in this class. Clone
            ' does not copy it.
            If _lstFiscalLote Is Nothing Then _lstFiscalLote = New List(Of fiscal_lote)
            Return _lstFiscalLote
        End Get
        Set(value As List(Of fiscal_lote))
            _lstFiscalLote = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here uses this list with the alias f. CargarFila reads each of these columns by
    ''' name, so a column added here also needs handling there; sucursal_id is deliberately absent.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "f.id,f.nombre,f.numero,f.baja,f.marca,f.modelo,f.baudios,f.puerto,f.pto_vta_id"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match the values CargarFila uses for DBNull. Setting pto_vta_id to 0 goes
    ''' through its setter, but since _pto_vta_id already holds 0 the cache is left alone.
    ''' </summary>
    Public Sub New()

        Me.id = 0
        Me.nombre = ""
        Me.numero = 0
        Me.baja = False
        Me.marca = ""
        Me.modelo = 0
        Me.baudios = 0
        Me.puerto = 0
        Me.pto_vta_id = 0

    End Sub

    ''' <summary>
    ''' Only scalar values are copied. The Pto_vta cache and both lot lists are not, so the clone
    ''' resolves its point of sale again from pto_vta_id on first access.
    ''' </summary>
    Public Function Clone() As fiscal

        Clone = New fiscal
        Clone.id = Me.id
        Clone.nombre = Me.nombre
        Clone.numero = Me.numero
        Clone.baja = Me.baja
        Clone.marca = Me.marca
        Clone.modelo = Me.modelo
        Clone.baudios = Me.baudios
        Clone.puerto = Me.puerto
        Clone.pto_vta_id = Me.pto_vta_id
        Clone.EstadoFila = Me.EstadoFila

    End Function

    ''' <summary>
    ''' Returns every row, including those with baja set. DataAdapter.Fill opens a closed connection
    ''' and closes it again, so no explicit Open is needed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fiscal)

        Using Comando = New MySqlCommand
            Dim Lista = New List(Of fiscal)
            Dim Dt = New DataTable
            Dim Da As MySqlDataAdapter
            Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal f"
            Comando.Connection = _Conexion
            Da = New MySqlDataAdapter(Comando)
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            FillList = Lista
        End Using

    End Function

    ''' <summary>
    ''' Devuelve los fiscales filtrando por su punto de venta
    ''' </summary>
    Public Shared Function FillListByPto_vta(ByVal pto_vta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal)


        Using Comando = New MySqlCommand
            Dim Lista = New List(Of fiscal)
            Dim Dt As DataTable
            Dim Da As MySqlDataAdapter
            Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal f" & vbCrLf
            Comando.CommandText &= "WHERE pto_vta_id = ?pto_vta_id"
            ' The placeholder name matches the one in the WHERE clause, so the value is sent as a
            ' parameter instead of being concatenated into the SQL.
            Comando.Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
            Comando.Connection = _Conexion
            Da = New MySqlDataAdapter(Comando)
            Dt = New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using


    End Function
    ''' <summary>
    ''' Filters on the stored sucursal_id column. That column holds whatever the derived sucursal_id
    ''' property returned at the last write.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal)


        Using Comando = New MySqlCommand
            Dim Lista = New List(Of fiscal)
            Dim Dt As DataTable
            Dim Da As MySqlDataAdapter
            Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal f" & vbCrLf
            Comando.CommandText &= "WHERE sucursal_id = ?sucursal_id"
            Comando.Parameters.AddWithValue("?sucursal_id", sucursal_id)
            Comando.Connection = _Conexion
            Da = New MySqlDataAdapter(Comando)
            Dt = New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using


    End Function


    ''' <summary>
    ''' Appends to the list the caller passes in. An empty table leaves that list unchanged.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fiscal))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O = New fiscal
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull and given the constructor default in that case, e.g. a
    ''' NULL marca becomes "". Because Insert and Update write "" as NULL, empty strings survive a
    ''' round trip. Values are assigned from Object, relying on implicit conversion.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fiscal)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("numero") IsNot DBNull.Value Then
            O.numero = Fila("numero")
        Else
            O.numero = 0
        End If
        If Fila("baja") IsNot DBNull.Value Then
            O.baja = Fila("baja")
        Else
            O.baja = False
        End If

        If Fila("marca") IsNot DBNull.Value Then
            O.marca = Fila("marca")
        Else
            O.marca = ""
        End If
        If Fila("modelo") IsNot DBNull.Value Then
            O.modelo = Fila("modelo")
        Else
            O.modelo = 0
        End If
        If Fila("baudios") IsNot DBNull.Value Then
            O.baudios = Fila("baudios")
        Else
            O.baudios = 0
        End If
        If Fila("puerto") IsNot DBNull.Value Then
            O.puerto = Fila("puerto")
        Else
            O.puerto = 0
        End If

        If Fila("pto_vta_id") IsNot DBNull.Value Then
            ' This goes through the property setter, so a different id drops any cached Pto_vta.
            O.pto_vta_id = Fila("pto_vta_id")
        Else
            O.pto_vta_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads into this instance. If no row matches, every property keeps its current value, so
    ''' callers cannot tell a miss from a hit without checking id.
    ''' </summary>
    Public Sub FillByfiscal(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using Comando = New MySqlCommand
            Dim Dt = New DataTable
            Dim Da As MySqlDataAdapter
            Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal f WHERE id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Da = New MySqlDataAdapter(Comando)
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' id is left out of the column list so the table assigns it. The new key is then stored in id
    ''' and returned. With a caller's transaction, this method neither commits nor rolls back. Any
    ''' failure is rethrown as a plain Exception that carries only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            ' A connection opened here is not closed by this method.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO fiscal (nombre,numero,baja,sucursal_id,marca,modelo,baudios,puerto,pto_vta_id) VALUES (?nombre,?numero,?baja,?sucursal_id,?marca,?modelo,?baudios,?puerto,?pto_vta_id)"
                _Parametro = _Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                ' An empty name is sent as NULL, and CargarFila maps it back to "".
                If nombre = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = nombre
                End If
                _Parametro = _Comando.Parameters.Add("?numero", MySqlDbType.UInt16, 3)
                _Parametro.Value = numero
                _Parametro = _Comando.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                _Parametro.Value = baja
                _Parametro = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                ' Reading sucursal_id resolves Pto_vta, which may search
                ' ClsEnumerados.Instancia.lstPtoVta at this point.
                _Parametro.Value = sucursal_id
                _Parametro = _Comando.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                If marca = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = marca
                End If
                _Parametro = _Comando.Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                _Parametro.Value = modelo
                _Parametro = _Comando.Parameters.Add("?baudios", MySqlDbType.UInt24, 5)
                _Parametro.Value = baudios
                _Parametro = _Comando.Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                _Parametro.Value = puerto
                _Parametro = _Comando.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                _Parametro.Value = pto_vta_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' This is reached only if no exception was thrown, because the Catch block always
            ' rethrows.
            Me.id = _Comando.LastInsertedId
            Insert = _Comando.LastInsertedId

        End Using

    End Function

    ''' <summary>
    ''' Matches the row by id and overwrites all stored columns. It returns True whenever no
    ''' exception occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction

        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE fiscal SET nombre=?nombre,numero=?numero,baja=?baja,sucursal_id=?sucursal_id,marca=?marca,modelo=?modelo,baudios=?baudios,puerto=?puerto,pto_vta_id=?pto_vta_id WHERE id=?id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt16, 3)
                _Parametro.Value = id
                _Parametro = _Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                If nombre = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = nombre
                End If
                _Parametro = _Comando.Parameters.Add("?numero", MySqlDbType.UInt16, 3)
                _Parametro.Value = numero
                _Parametro = _Comando.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                _Parametro.Value = baja
                _Parametro = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Parametro.Value = sucursal_id
                _Parametro = _Comando.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                If marca = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = marca
                End If
                _Parametro = _Comando.Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                _Parametro.Value = modelo
                _Parametro = _Comando.Parameters.Add("?baudios", MySqlDbType.UInt24, 5)
                _Parametro.Value = baudios
                _Parametro = _Comando.Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                _Parametro.Value = puerto
                _Parametro = _Comando.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                _Parametro.Value = pto_vta_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Update = True

        End Using

    End Function

    ''' <summary>
    ''' An id of 0 is sent as NULL, so the table assigns a new key. A non-zero id inserts a row with
    ''' that key, or, if the key already exists, updates that row through ON DUPLICATE KEY UPDATE.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction

        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO fiscal (id,nombre,numero,baja,sucursal_id,marca,modelo,baudios,puerto,pto_vta_id) VALUES (?id,?nombre,?numero,?baja,?sucursal_id,?marca,?modelo,?baudios,?puerto,?pto_vta_id)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,numero=?numero,baja=?baja,sucursal_id=?sucursal_id,marca=?marca,modelo=?modelo,baudios=?baudios,puerto=?puerto,pto_vta_id=?pto_vta_id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt16, 3)
                If id = 0 Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = id
                End If
                _Parametro = _Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                If nombre = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = nombre
                End If
                _Parametro = _Comando.Parameters.Add("?numero", MySqlDbType.UInt16, 3)
                _Parametro.Value = numero
                _Parametro = _Comando.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                _Parametro.Value = baja
                _Parametro = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Parametro.Value = sucursal_id
                _Parametro = _Comando.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                If marca = "" Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = marca
                End If
                _Parametro = _Comando.Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                _Parametro.Value = modelo
                _Parametro = _Comando.Parameters.Add("?baudios", MySqlDbType.UInt24, 5)
                _Parametro.Value = baudios
                _Parametro = _Comando.Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                _Parametro.Value = puerto
                _Parametro = _Comando.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                _Parametro.Value = pto_vta_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            If _Comando.LastInsertedId > 0 Then  'Si se inserto el registro
                Me.id = _Comando.LastInsertedId 'Actualizo el valor de id del objeto
            End If
            ' The returned value is LastInsertedId as reported by the connector; id is overwritten
            ' only when it is positive.
            InsertUpdate = _Comando.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Deletes by id and returns True whenever no exception occurs, even if nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySqlParameter
        Dim _Transaccion As MySqlTransaction

        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM fiscal WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then _Transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _Transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True

        End Using

    End Function


#Region "Propiedades de Sólo Lectura"

    ''' <summary>
    ''' Verifica que la definición del fiscal esté completada.
    ''' No comparar solo por marca sino todo lo que considera el fiscal con nuestro sistema.
    ''' En un futuro este método va a ayudar a sincronizar información entre las distintas marcas.
    ''' </summary>
    ReadOnly Property vEsFiscal() As Boolean
        Get
            ' All four conditions must hold, e.g. marca "X", modelo 1, baudios 9600 and puerto 0
            ' gives False. And does not short-circuit, so every operand is evaluated; marca is ""
            ' rather than Nothing after the constructor or CargarFila.
            vEsFiscal = (marca.Length > 0 And _
                        modelo > 0 And _
                        puerto > 0 And baudios > 0)
        End Get
    End Property

    ReadOnly Property v_Sucursal() As String
        Get
            ' Goes through Sucursal and therefore through Pto_vta, which follows pto_vta_id.
            v_Sucursal = Sucursal.nombre
        End Get
    End Property

    ''' <summary>
    ''' Delegates through Sucursal, and so through Pto_vta and pto_vta_id.
    ''' </summary>
    ReadOnly Property v_EmpresaSucursal As String
        Get
            v_EmpresaSucursal = Sucursal.v_EmpresaSucursal
        End Get
    End Property

#End Region

    Private _LotesAbiertos As List(Of modEntities.fiscal_lote)
    ''' <summary>
    ''' Loaded on first read by fiscal_lote.FillListAbierto using the current id, so id should be
    ''' set first. The setter ignores the value it is given and only clears the cache, so the next
    ''' read queries again.
    ''' </summary>
    Public Property LotesAbiertos As List(Of modEntities.fiscal_lote)
        Get
            If _LotesAbiertos Is Nothing Then
                _LotesAbiertos = fiscal_lote.FillListAbierto(Me.id)
            End If
            Return _LotesAbiertos
        End Get
        Set(value As List(Of fiscal_lote))
            _LotesAbiertos = Nothing
        End Set
    End Property

End Class

' Maps rows of the nota_contenido MySQL table to objects of this class and writes them back. The
' shared Fill functions build a SELECT, load it into a DataTable through a MySqlDataAdapter and
' hand the table to CargarLista, which makes one object per row and lets CargarFila copy each
' column, turning DBNull into a default value. The instance methods Insert, Update, InsertUpdate
' and Delete send the current field values, open the connection if it is closed, and either run
' inside a transaction the caller passes in or start, commit and roll back one of their own.
' Sucursal_Origen and Sucursal_Destino resolve the two branch ids lazily against
' ClsEnumerados.Instancia.lst_Sucursal. ReturnLastNro and FillListBySucursalOrigen_Parameters take
' their branch and connection from the session held in ClsVariablesSesion.Instancia instead of
' from arguments.
Imports MySql.Data.MySqlClient 'Libreria MySql
Imports System.Windows.Forms 'Libreria para los Mensajes, Cuadros de dialogo
Imports modRecursos.StringDB

Public Class nota_contenido
    ''' <summary>
    ''' Cached origin branch, filled on the first read of Sucursal_Origen; once filled, later
    ''' changes to sucursal_origen_id do not refresh it unless Nothing is assigned through the
    ''' setter.
    ''' </summary>
    Private _Sucursal_Origen As sucursal
    Public Property Sucursal_Origen() As sucursal
        Get
            If _Sucursal_Origen Is Nothing Then
                _Sucursal_Origen = New sucursal
                ' First throws InvalidOperationException when no branch in the shared list has
                ' this id, for example while sucursal_origen_id still holds its default of 0, so
                ' read this property only after the id is set.
                _Sucursal_Origen = (From s As sucursal In ClsEnumerados.Instancia.lst_Sucursal Where s.id = sucursal_origen_id).ToList.First
            End If
            Return _Sucursal_Origen
        End Get
        Set(ByVal value As sucursal)
            _Sucursal_Origen = value
        End Set
    End Property
    ''' <summary>
    ''' Cached destination branch, filled on the first read of Sucursal_Destino and kept even if
    ''' sucursal_destino_id changes later.
    ''' </summary>
    Private _Sucursal_Destino As sucursal
    Public Property Sucursal_Destino() As sucursal
        Get
            If _Sucursal_Destino Is Nothing Then
                _Sucursal_Destino = New sucursal
                ' Same lookup as the origin branch, matched on sucursal_destino_id; First throws
                ' when no branch has that id.
                _Sucursal_Destino = (From s As sucursal In ClsEnumerados.Instancia.lst_Sucursal Where s.id = sucursal_destino_id).ToList.First
            End If
            Return _Sucursal_Destino
        End Get
        Set(ByVal value As sucursal)
            _Sucursal_Destino = value
        End Set
    End Property
    Public ReadOnly Property EmpresaSucursalOrigen() As String
        Get
            ' An id of 0 means no origin branch: the property returns Nothing without touching
            ' Sucursal_Origen, so the lookup cannot throw for an unset id.
            If sucursal_origen_id <> 0 Then
                Return Sucursal_Origen.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property EmpresaSucursalDestino() As String
        Get
            ' Same guard for the destination: an id of 0 returns Nothing and skips the lookup.
            If sucursal_destino_id <> 0 Then
                Return Sucursal_Destino.v_EmpresaSucursal
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns every note whose origin branch is the given id, using the caller's connection; Fill
    ''' opens a closed connection itself and leaves it closed again, so the connection may be passed
    ''' in either state.
    ''' </summary>
    Public Shared Function FillListBySucursalOrigen(ByVal sucursal_origen_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.nota_contenido)
        Using _Comando As New MySqlCommand
            'Creamos la lista de objetos a retornar
            Dim _Lista_nota_contenido As New List(Of modEntities.nota_contenido)

            With _Comando
                'Asignamos la consulta
                .CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido" & vbCrLf

                'Agregamos los parámetros de búsqueda
                .CommandText &= "WHERE sucursal_origen_id = ?sucursal_origen_id"
                ' The vbCrLf added to the SELECT keeps the table name and WHERE apart; without it
                ' the text would read nota_contenidoWHERE and fail.
                .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)

                'Asociamos la conexion
                .Connection = _Conexion

                'Creamos el adaptador
                Dim _Adap As New MySqlDataAdapter(_Comando)
                'Creamos la tabla
                Dim _Tabla As New DataTable

                'Llenamos la tabla
                _Adap.Fill(_Tabla)
                'Recorremos la tabla y asignamos los objetos
                modEntities.nota_contenido.CargarLista(_Tabla, _Lista_nota_contenido)
            End With
            'Retornamos la lista
            Return _Lista_nota_contenido
        End Using
    End Function
    ''' <summary>
    ''' Mirror of FillListBySucursalOrigen that filters on the destination branch; an id with no
    ''' notes gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListBySucursalDestino(ByVal sucursal_destino_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.nota_contenido)
        Using _Comando As New MySqlCommand
            'Creamos la lista de objetos a retornar
            Dim _Lista_nota_contenido As New List(Of modEntities.nota_contenido)

            With _Comando
                'Asignamos la consulta
                .CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido" & vbCrLf

                'Agregamos los parámetros de búsqueda
                .CommandText &= "WHERE sucursal_destino_id = ?sucursal_destino_id"
                .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)

                'Asociamos la conexion
                .Connection = _Conexion

                'Creamos el adaptador
                Dim _Adap As New MySqlDataAdapter(_Comando)
                'Creamos la tabla
                Dim _Tabla As New DataTable

                'Llenamos la tabla
                _Adap.Fill(_Tabla)
                'Recorremos la tabla y asignamos los objetos
                modEntities.nota_contenido.CargarLista(_Tabla, _Lista_nota_contenido)
            End With
            'Retornamos la lista
            Return _Lista_nota_contenido
        End Using
    End Function

    ''' <summary>
    ''' Computes the next sequence number for the session's branch from numero values, where the
    ''' first four characters are read as the branch id and the part after the first '-' as the
    ''' sequence; the instance itself is not used.
    ''' </summary>
    Public Function ReturnLastNro() As Integer
        Using cmd As New MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' Worked example: numero '0003-000125' has LENGTH 11 and LOCATE('-') 5, so RIGHT
                ' takes 6 characters, '000125', which converts to 125; with that as the highest,
                ' the result is 126. When the branch has no rows MAX is NULL and IFNULL returns 1.
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(numero, LENGTH(numero) - LOCATE('-', numero)),UNSIGNED INTEGER))+1,1) AS nuevo" & vbCrLf &
                    " FROM nota_contenido" & vbCrLf &
                    " WHERE (CONVERT(LEFT(numero, 4), unsigned integer) =?IdSuc)"
                ' The branch filter compares LEFT(numero, 4) converted to a number, so '0003'
                ' matches a session branch id of 3.
                .Parameters.AddWithValue("?IdSuc", ClsVariablesSesion.Instancia.Sucursal.id)
                ' ExecuteScalar does not open the connection, so the session connection must
                ' already be open when this runs.
                Return CType(.ExecuteScalar, Integer)

            End With
        End Using
    End Function

    ''' <summary>
    ''' Lists notes whose origin is the session's branch, optionally narrowed by a date window and
    ''' an exact numero; with no arguments it returns all of that branch's notes.
    ''' </summary>
    Public Shared Function FillListBySucursalOrigen_Parameters(Optional ByVal fecha_desde As Date = Nothing, Optional ByVal fecha_hasta As Date = Nothing, Optional num As String = "") As List(Of modEntities.nota_contenido)
        Using cmd As New MySqlCommand
            'Creamos la lista de objetos a retornar
            Dim _Lista_nota_contenido As New List(Of modEntities.nota_contenido)

            With cmd
                'Asignamos la consulta
                .CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido" & vbCrLf

                'Agregamos los parámetros de búsqueda
                .CommandText &= "WHERE sucursal_origen_id = ?sucursal_origen_id"
                .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)

                ' A Date left as Nothing equals Date.MinValue, so the window applies only when
                ' both bounds are given; a single bound on its own is ignored.
                If fecha_desde <> Nothing And fecha_hasta <> Nothing Then
                    ' Only month and day are compared, as text such as '03 02', so the year of
                    ' fechahora is ignored. A window like '03 02' to '03 15' matches that span in
                    ' every year, while one running from '12 20' to '01 05' matches nothing
                    ' because BETWEEN needs the lower text first.
                    .CommandText &= " AND DATE_FORMAT(fechahora, '%m %d') BETWEEN DATE_FORMAT(?desde, '%m %d') AND DATE_FORMAT(?hasta, '%m %d') "
                    .Parameters.AddWithValue("?desde", fecha_desde.Date)
                    .Parameters.AddWithValue("?hasta", fecha_hasta.Date)
                End If

                ' An empty num skips the filter; otherwise numero must match the whole string.
                If num <> "" Then
                    .CommandText &= " AND numero = ?numero "
                    .Parameters.AddWithValue("?numero", num)
                End If

                'Asociamos la conexion
                .Connection = ClsVariablesSesion.Instancia.getConn

                'Creamos el adaptador
                Dim _Adap As New MySqlDataAdapter(cmd)
                'Creamos la tabla
                Dim _Tabla As New DataTable

                'Llenamos la tabla
                _Adap.Fill(_Tabla)
                'Recorremos la tabla y asignamos los objetos
                modEntities.nota_contenido.CargarLista(_Tabla, _Lista_nota_contenido)
            End With
            'Retornamos la lista
            Return _Lista_nota_contenido
        End Using
    End Function

    'Propiedades-Campos de la Tabla nota_contenido 
    Public Property id() As Integer
        Get
            ' id, numero, fechahora, contenido and the two branch ids mirror the table's columns
            ' one to one and are the only fields the SQL reads or writes.
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _id As Integer
    Public Property numero() As String
        Get
            Return _numero
        End Get
        Set(ByVal value As String)
            _numero = value
        End Set
    End Property
    Private _numero As String
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property
    Private _fechahora As Date
    Public Property contenido() As String
        Get
            Return _contenido
        End Get
        Set(ByVal value As String)
            _contenido = value
        End Set
    End Property
    Private _contenido As String
    Public Property sucursal_origen_id() As Integer
        Get
            Return _sucursal_origen_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_origen_id = value
        End Set
    End Property
    Private _sucursal_origen_id As Integer
    Public Property sucursal_destino_id() As Integer
        Get
            Return _sucursal_destino_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_destino_id = value
        End Set
    End Property
    Private _sucursal_destino_id As Integer
    ''' <summary>
    ''' EstadoFila has no column in the table: CargarFila never sets it and no SQL sends it, and
    ''' only Clone copies it.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _EstadoFila As Char

    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for DBNull columns, so a new object and a row
    ''' full of nulls look alike.
    ''' </summary>
    Public Sub New()
        'Inicializamos los campos de la tabla
        With Me
            .id = 0
            .numero = ""
            ' The string is converted to Date at run time; 1900-01-01 00:00:00 is the value this
            ' class uses for a missing fechahora.
            .fechahora = "1900-01-01 00:00:00"
            .contenido = ""
            .sucursal_origen_id = 0
            .sucursal_destino_id = 0
        End With
    End Sub
    ''' <summary>
    ''' Loads the whole table with no filter, through the same DataTable and CargarLista path as the
    ''' other Fill functions.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntities.nota_contenido)
        Using _Comando As New MySqlCommand
            'Creamos la lista de objetos a retornar
            Dim _Lista_nota_contenido As New List(Of modEntities.nota_contenido)

            With _Comando
                'Asignamos la consulta
                .CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido"
                'Asociamos la conexion
                .Connection = _Conexion

                'Creamos el adaptador
                Dim _Adap As New MySqlDataAdapter(_Comando)
                'Creamos la tabla
                Dim _Tabla As New DataTable

                'Llenamos la tabla
                _Adap.Fill(_Tabla)
                'Recorremos la tabla y asignamos los objetos
                modEntities.nota_contenido.CargarLista(_Tabla, _Lista_nota_contenido)
            End With
            'Retornamos la lista
            Return _Lista_nota_contenido
        End Using
    End Function
    ''' <summary>
    ''' Appends one object per row to the list it receives and does not clear it first; an empty
    ''' table leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.nota_contenido))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In (Dt.Rows)
                ' A new object per row, so no two list entries share state.
                Dim nuevo_nota_contenido As New modEntities.nota_contenido
                'Pasamos la fila
                modEntities.nota_contenido.CargarFila(Fila, nuevo_nota_contenido)
                'Agregamos el objeto a la lista
                Lista.Add(nuevo_nota_contenido)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one row into an existing object, column by column; each DBNull becomes 0, an empty
    ''' string or 1900-01-01, the same values the constructor sets.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.nota_contenido)
        'Determino el campo id
        If Not Fila.Item("id") Is System.DBNull.Value Then
            O.id = CType(Fila.Item("id"), Integer)
        Else
            O.id = 0
        End If
        'Determino el campo numero
        If Not Fila.Item("numero") Is System.DBNull.Value Then
            O.numero = CType(Fila.Item("numero"), String)
        Else
            O.numero = ""
        End If
        'Determino el campo fechahora
        If Not Fila.Item("fechahora") Is System.DBNull.Value Then
            ' The value is turned into text and parsed back with Date.Parse, so it depends on the
            ' current culture reading the format that ToString produced.
            O.fechahora = Date.Parse(Fila.Item("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        'Determino el campo contenido
        If Not Fila.Item("contenido") Is System.DBNull.Value Then
            O.contenido = CType(Fila.Item("contenido"), String)
        Else
            O.contenido = ""
        End If
        'Determino el campo sucursal_origen_id
        If Not Fila.Item("sucursal_origen_id") Is System.DBNull.Value Then
            O.sucursal_origen_id = CType(Fila.Item("sucursal_origen_id"), Integer)
        Else
            O.sucursal_origen_id = 0
        End If
        'Determino el campo sucursal_destino_id
        If Not Fila.Item("sucursal_destino_id") Is System.DBNull.Value Then
            O.sucursal_destino_id = CType(Fila.Item("sucursal_destino_id"), Integer)
        Else
            O.sucursal_destino_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads the row with the given id into this object; when no row matches, the object keeps the
    ''' values it already had and no error is raised.
    ''' </summary>
    Public Sub FillBynota_contenido(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                'Asignamos la consulta
                .CommandText = "SELECT id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id FROM nota_contenido WHERE id=?id"
                .Connection = _Conexion
                'Pasamos el parámetro
                .Parameters.AddWithValue("id", Id)
                'Instanciamos el adaptador
                Dim _Adap As New MySqlDataAdapter(_Comando)
                'Creamos la tabla
                Dim _Tabla As New DataTable
                ' Fill opens the connection if needed; with a primary-key match there is at most
                ' one row, and only Rows(0) is used.
                _Adap.Fill(_Tabla)

                If _Tabla.Rows.Count > 0 Then
                    'Si la tabla devuelve al menos un registro, lo carga
                    nota_contenido.CargarFila(_Tabla.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Makes a field-by-field copy that includes EstadoFila; the cached branch objects are not
    ''' copied, so the copy looks them up again when first read.
    ''' </summary>
    Public Function Clone() As modEntities.nota_contenido
        'Instanciamos la clase
        Dim _Cl As New modEntities.nota_contenido
        With _Cl
            .id = Me.id
            .numero = Me.numero
            .fechahora = Me.fechahora
            .contenido = Me.contenido
            .sucursal_origen_id = Me.sucursal_origen_id
            .sucursal_destino_id = Me.sucursal_destino_id
            .EstadoFila = Me.EstadoFila
        End With
        'Retornamos el objeto clonado
        Return _Cl
    End Function
    ''' <summary>
    ''' Inserts this object as a new row and lets the database create the id, since id is not in the
    ''' column list; the new id is stored in Me.id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        'Creamos los parámetros
        Dim _Parametro As New MySqlParameter
        Dim _TranActual As MySqlTransaction
        'Creamos el comando
        Using _Comando As New MySqlCommand
            'Comprobamos el estado de la conexión
            If _Conexion.State = ConnectionState.Closed Then
                'ESTABLECEMOS CONEXION
                Call _Conexion.Open()
            End If
            ' Ownership of the transaction: when _tran is Nothing this method starts its own and
            ' later commits or rolls it back; when the caller passes one, it is only joined, and
            ' committing it stays with the caller.
            If _tran Is Nothing Then
                'Iniciamos la transacción
                _TranActual = _Conexion.BeginTransaction
            Else
                'Traemos la transacción desde el formulario
                _TranActual = _tran
            End If
            With _Comando
                'Siempre Asociamos la transacción que estemos usando (sino da error)
                .Transaction = _TranActual
                ' Asociamos la conexión que recibimos como parametro en la funcion con el Command
                .Connection = _Conexion
                ' On any failure the method rolls back only the transaction it owns, then throws a
                ' plain Exception carrying just the original message, so callers cannot catch
                ' MySqlException by type here.
                Try
                    'Asignamos la consulta
                    .CommandText = "INSERT INTO nota_contenido (numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id) VALUES (?numero,?fechahora,?contenido,?sucursal_origen_id,?sucursal_destino_id)"

                    ' Each parameter is declared with its MySQL type before its value is set; the
                    ' names match the ?name markers in the INSERT text.
                    _Parametro = .Parameters.Add("?numero", MySqlDbType.VarChar, 20)
                    _Parametro.Value = Me.numero

                    _Parametro = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _Parametro.Value = Me.fechahora

                    _Parametro = .Parameters.Add("?contenido", MySqlDbType.VarChar, 250)
                    _Parametro.Value = Me.contenido

                    _Parametro = .Parameters.Add("?sucursal_origen_id", MySqlDbType.Int32, 5)
                    _Parametro.Value = Me.sucursal_origen_id

                    _Parametro = .Parameters.Add("?sucursal_destino_id", MySqlDbType.Int32, 5)
                    _Parametro.Value = Me.sucursal_destino_id

                    'Ejecutamos la consulta
                    .ExecuteNonQuery()

                    ' Committing only the transaction it owns lets a caller group several inserts
                    ' into one commit.
                    If _tran Is Nothing Then
                        _TranActual.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        _TranActual.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try


                ' LastInsertedId stays on the command after the commit, so reading it here still
                ' gives the id the database generated.
                Me.id = CType(.LastInsertedId, Integer)

            End With

            'Retornamos el valor
            Return CType(_Comando.LastInsertedId, Integer)
        End Using
    End Function


    ''' <summary>
    ''' Overwrites every column of the row whose id equals Me.id; it returns True whenever no
    ''' exception is raised, even if no row had that id, because the count from ExecuteNonQuery is
    ''' not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        'Creamos los parámetros
        Dim _Parametro As New MySqlParameter
        Dim _TranActual As MySqlTransaction
        'Creamos el comando
        Using _Comando As New MySqlCommand
            'Comprobamos el estado de la conexión
            If _Conexion.State = ConnectionState.Closed Then
                'ESTABLECEMOS CONEXION
                Call _Conexion.Open()
            End If
            ' Same transaction ownership as Insert: start and finish one when none is given,
            ' otherwise only join the caller's.
            If _tran Is Nothing Then
                'Iniciamos la transacción
                _TranActual = _Conexion.BeginTransaction
            Else
                'Traemos la transacción desde el formulario
                _TranActual = _tran
            End If
            With _Comando
                'Siempre Asociamos la transacción que estemos usando (sino da error)
                .Transaction = _TranActual
                ' Asociamos la conexión que recibimos como parametro en la funcion con el Command
                .Connection = _Conexion
                Try
                    'Asignamos la consulta
                    .CommandText = "UPDATE nota_contenido SET numero=?numero,fechahora=?fechahora,contenido=?contenido,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id WHERE id=?id"

                    ' ?id is added first, but the markers are matched by name, so its place in the
                    ' collection does not matter.
                    _Parametro = .Parameters.Add("?id", MySqlDbType.Int32, 10)
                    _Parametro.Value = Me.id

                    _Parametro = .Parameters.Add("?numero", MySqlDbType.VarChar, 20)
                    _Parametro.Value = Me.numero

                    _Parametro = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _Parametro.Value = Me.fechahora

                    _Parametro = .Parameters.Add("?contenido", MySqlDbType.VarChar, 250)
                    _Parametro.Value = Me.contenido

                    _Parametro = .Parameters.Add("?sucursal_origen_id", MySqlDbType.Int32, 5)
                    _Parametro.Value = Me.sucursal_origen_id

                    _Parametro = .Parameters.Add("?sucursal_destino_id", MySqlDbType.Int32, 5)
                    _Parametro.Value = Me.sucursal_destino_id

                    'Ejecutamos la consulta
                    .ExecuteNonQuery()

                    ' Commits only when this method began the transaction.
                    If _tran Is Nothing Then
                        _TranActual.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        _TranActual.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True

            End With
        End Using
    End Function
    ''' <summary>
    ''' Inserts or updates in one statement: an id of 0 is sent as NULL so MySQL generates one,
    ''' while any other id inserts with that key or, if the key already exists, updates the other
    ''' columns of that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        'Creamos los parámetros
        Dim _Parametro As New MySqlParameter
        Dim _TranActual As MySqlTransaction
        'Creamos el comando
        Using _Comando As New MySqlCommand
            'Comprobamos el estado de la conexión
            If _Conexion.State = ConnectionState.Closed Then
                'ESTABLECEMOS CONEXION
                Call _Conexion.Open()
            End If
            ' Same transaction ownership as Insert and Update.
            If _tran Is Nothing Then
                'Iniciamos la transacción
                _TranActual = _Conexion.BeginTransaction
            Else
                'Traemos la transacción desde el formulario
                _TranActual = _tran
            End If
            With _Comando
                'Siempre Asociamos la transacción que estemos usando (sino da error)
                .Transaction = _TranActual
                ' Asociamos la conexión que recibimos como parametro en la funcion con el Command
                .Connection = _Conexion
                Try
                    'Asignamos la consulta
                    .CommandText = "INSERT INTO nota_contenido (id,numero,fechahora,contenido,sucursal_origen_id,sucursal_destino_id) VALUES (?id,?numero,?fechahora,?contenido,?sucursal_origen_id,?sucursal_destino_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE numero=?numero,fechahora=?fechahora,contenido=?contenido,sucursal_origen_id=?sucursal_origen_id,sucursal_destino_id=?sucursal_destino_id"

                    _Parametro = .Parameters.Add("?id", MySqlDbType.Int32, 10)
                    If Me.id = 0 Then
                        _Parametro.Value = System.DBNull.Value
                    Else
                        _Parametro.Value = Me.id
                    End If

                    _Parametro = .Parameters.Add("?numero", MySqlDbType.VarChar, 20)
                    _Parametro.Value = Me.numero

                    _Parametro = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _Parametro.Value = Me.fechahora

                    _Parametro = .Parameters.Add("?contenido", MySqlDbType.VarChar, 250)
                    _Parametro.Value = Me.contenido

                    _Parametro = .Parameters.Add("?sucursal_origen_id", MySqlDbType.Int32, 5)
                    _Parametro.Value = Me.sucursal_origen_id

                    _Parametro = .Parameters.Add("?sucursal_destino_id", MySqlDbType.Int32, 5)
                    _Parametro.Value = Me.sucursal_destino_id

                    'Ejecutamos la consulta
                    .ExecuteNonQuery()

                    ' Commits only when this method began the transaction.
                    If _tran Is Nothing Then
                        _TranActual.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        _TranActual.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try


                ' Only an object that started with id 0 takes the generated id; an existing id is
                ' kept, because after an update LastInsertedId does not carry that row's id.
                If Me.id = 0 Then Me.id = CType(.LastInsertedId, Integer)

            End With

            'Retornamos el valor
            Return Me.id
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose id equals Me.id; it returns True even when no row had that id, and the
    ''' object's own fields stay unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        'Creamos los parámetros
        Dim _Parametro As New MySqlParameter
        Dim _TranActual As MySqlTransaction
        'Creamos el comando
        Using _Comando As New MySqlCommand
            'Comprobamos el estado de la conexión
            If _Conexion.State = ConnectionState.Closed Then
                'ESTABLECEMOS CONEXION
                Call _Conexion.Open()
            End If
            ' Same transaction ownership as the other write methods.
            If _tran Is Nothing Then
                'Iniciamos la transacción
                _TranActual = _Conexion.BeginTransaction
            Else
                'Traemos la transacción desde el formulario
                _TranActual = _tran
            End If
            With _Comando
                'Siempre Asociamos la transacción que estemos usando (sino da error)
                .Transaction = _TranActual
                ' Asociamos la conexión que recibimos como parametro en la funcion con el Command
                .Connection = _Conexion

                Try
                    'Asignamos la consulta
                    .CommandText = "DELETE FROM nota_contenido WHERE id=?id"
                    _Parametro = .Parameters.Add("?id", MySqlDbType.Int32, 10)
                    _Parametro.Value = Me.id
                    'Ejecutamos la actualización
                    .ExecuteNonQuery()

                    ' Commits only when this method began the transaction; otherwise the delete
                    ' waits for the caller's commit.
                    If _tran Is Nothing Then
                        _TranActual.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        _TranActual.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
End Class

' Maps rows of the MySQL caso table to objects and back. The shared Fill methods build a SELECT
' over the CAMPOS column list and fill a DataTable. CargarLista then turns each row into a new
' caso through CargarFila, and FillBycaso reuses CargarFila to load into the current instance.
' Insert, Update, InsertUpdate and Delete send the scalar properties as typed parameters, inside
' either a transaction the caller passes in or one they open and finish themselves. Related
' entidad, category and via objects load on first read through the session connection, and a
' missing date is held as the 1900-01-01 sentinel in the constructor, when reading NULL and when
' filtering.
Imports MySql.Data.MySqlClient
Public Class caso
     ''' <summary>
     ''' Database key. A value of 0 means the object is not saved yet: InsertUpdate sends it as NULL
     ''' so the server assigns a key, and Insert overwrites it with the generated key.
     ''' </summary>
     Public Property id As Integer  
  Public Property descripcion As String  
  Public Property nro As Integer  
  Public Property fechahora As DateTime  
  Public Property fecha_resolucion As DateTime  
  Public Property prioridad As String  
  Public Property caso_categoria_id As Integer  
  Public Property via_ingreso_id As Integer  
  Public Property entidad_id As Integer  
  ''' <summary>
  ''' No query here reads or writes this value. Only Clone copies it, and the constructor leaves it
  ''' at the Char default.
  ''' </summary>
  Public Property EstadoFila As Char  
     ''' <summary>
     ''' Sets the same defaults CargarFila uses for NULL columns, so a fresh object and a row of
     ''' NULLs look alike. The date strings convert implicitly to DateTime and act as the no-date
     ''' sentinel.
     ''' </summary>
     Public Sub New()
        id = 0
        descripcion = ""
        nro = 0
        fechahora = "1900-01-01 00:00:00"
        fecha_resolucion = "1900-01-01 00:00:00"
        prioridad = ""
        caso_categoria_id = 0
        via_ingreso_id = 0
        entidad_id = 0
     End Sub
     ''' <summary>
     ''' Caches the related entidad. The getter builds it on first read and queries the session
     ''' connection only when entidad_id is positive; otherwise it returns an empty entidad, never
     ''' Nothing. Once cached, it is not reloaded if entidad_id changes later unless the setter
     ''' replaces it.
     ''' </summary>
     Private _Entidad As entidad 
Public Property Entidad() As entidad
   Get
      If _Entidad Is Nothing Then 
         _Entidad = New entidad
         ' _entidad_id is the backing field of the auto property entidad_id, matched
         ' case-insensitively.
         If _entidad_id > 0 Then 
         _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
         End If 
      End If
      Return _Entidad
   End Get
   Set(value As entidad)
      _Entidad = value
   End Set
End Property

''' <summary>
''' Uses the same on-first-read pattern as Entidad, keyed on caso_categoria_id. A zero id yields a
''' blank caso_categoria.
''' </summary>
Private _Caso_categoria As caso_categoria 
Public Property Caso_categoria() As caso_categoria
   Get
      If _Caso_categoria Is Nothing Then 
         _Caso_categoria = New caso_categoria
         If _caso_categoria_id > 0 Then 
         _Caso_categoria.FillBycaso_categoria(_caso_categoria_id, ClsVariablesSesion.Instancia.getConn)
         End If 
      End If
      Return _Caso_categoria
   End Get
   Set(value As caso_categoria)
      _Caso_categoria = value
   End Set
End Property

''' <summary>
''' Loads the via pointed to by via_ingreso_id on first read, with the same caching and blank-object
''' fallback as Entidad.
''' </summary>
Private _Via As via 
Public Property Via() As via
   Get
      If _Via Is Nothing Then 
         _Via = New via
         If _via_ingreso_id > 0 Then 
         _Via.FillByvia(_via_ingreso_id, ClsVariablesSesion.Instancia.getConn)
         End If 
      End If
      Return _Via
   End Get
   Set(value As via)
      _Via = value
   End Set
End Property

     ''' <summary>
     ''' Lines of the case. The getter creates an empty list on first read so callers can Add
     ''' without a null check. No method in this class fills it from the database.
     ''' </summary>
     Private _lstCasoLinea As List(Of caso_linea)
Public Property lstCasoLinea() As List(Of caso_linea)
    Get
       If _lstCasoLinea Is Nothing Then
            _lstCasoLinea = New List(Of caso_linea)
       End If
       Return _lstCasoLinea
    End Get
    Set(value As List(Of caso_linea))
        _lstCasoLinea = value
    End Set
End Property

    ''' <summary>
    ''' Column list prefixed with the c alias. Every SELECT here uses it, which ensures CargarFila
    ''' finds each column it reads, and FillListByFilter also groups on it. Adding a column means
    ''' changing this string and CargarFila together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.descripcion,c.nro,c.fechahora,c.fecha_resolucion,c.prioridad,c.caso_categoria_id,c.via_ingreso_id,c.entidad_id"
        End Get
    End Property

     ''' <summary>
     ''' Returns every row of caso, with no filter and no ordering. An empty table yields an empty
     ''' list, not Nothing.
     ''' </summary>
     Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c"
            
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            ' _ListExp is returned even when no row matched, so callers get an empty list rather
            ' than Nothing.
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function
    ''' <summary>
    ''' Cases that belong to one entidad. The id is passed as a parameter, so it needs no quoting.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            ' vbCrLf separates the FROM and WHERE clauses so the concatenated SQL stays valid.
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
            _Comando.CommandText &= "WHERE entidad_id = ?entidad_id"
            _Comando.Parameters.AddWithValue("?entidad_id", entidad_id )
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function
     ''' <summary>
     ''' Same query shape, filtered on caso_categoria_id.
     ''' </summary>
     Public Shared Function FillListByCaso_categoria(caso_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
            _Comando.CommandText &= "WHERE caso_categoria_id = ?caso_categoria_id"
            _Comando.Parameters.AddWithValue("?caso_categoria_id", caso_categoria_id )
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function
     ''' <summary>
     ''' Same query shape, filtered on via_ingreso_id.
     ''' </summary>
     Public Shared Function FillListByVia(via_ingreso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
            _Comando.CommandText &= "WHERE via_ingreso_id = ?via_ingreso_id"
            _Comando.Parameters.AddWithValue("?via_ingreso_id", via_ingreso_id )
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in rather than replacing it, so new rows join whatever the list
    ''' already holds. The count check only skips the loop on an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of caso))
        If (Dt.Rows.Count > 0) Then
            For Each _Fila As DataRow In Dt.Rows
                Dim Obj As New caso
                CargarFila(_Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one row into O and maps each DBNull to the constructor's default: 0 for numbers, an
    ''' empty string for text and the 1900-01-01 sentinel for dates. Numeric and text values are
    ''' assigned through implicit conversion.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As caso)
    If (Fila("id") IsNot DBNull.Value) Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If (Fila("descripcion") IsNot DBNull.Value) Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If (Fila("nro") IsNot DBNull.Value) Then
            O.nro = Fila("nro")
        Else
            O.nro = 0
        End If
        If (Fila("fechahora") IsNot DBNull.Value) Then
            ' The value passes through ToString and then DateTime.Parse, so it must round-trip
            ' under the current culture's date format.
            O.fechahora = DateTime.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If (Fila("fecha_resolucion") IsNot DBNull.Value) Then
            O.fecha_resolucion = DateTime.Parse(Fila("fecha_resolucion").ToString)
        Else
            O.fecha_resolucion = "1900-01-01 00:00:00"
        End If
        If (Fila("prioridad") IsNot DBNull.Value) Then
            O.prioridad = Fila("prioridad")
        Else
            O.prioridad = ""
        End If
        If (Fila("caso_categoria_id") IsNot DBNull.Value) Then
            O.caso_categoria_id = Fila("caso_categoria_id")
        Else
            O.caso_categoria_id = 0
        End If
        If (Fila("via_ingreso_id") IsNot DBNull.Value) Then
            O.via_ingreso_id = Fila("via_ingreso_id")
        Else
            O.via_ingreso_id = 0
        End If
        If (Fila("entidad_id") IsNot DBNull.Value) Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
    End Sub
     ''' <summary>
     ''' Loads into the current instance. If no row has this id, the object keeps its existing
     ''' values rather than being reset.
     ''' </summary>
     Public Sub FillBycaso(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            If (_DataTable.Rows.Count > 0) Then
                CargarFila(_DataTable.Rows(0), Me)
            End If
        End Using
    End Sub
     ''' <summary>
     ''' Copies only the scalar fields and EstadoFila. The cached Entidad, Caso_categoria, Via and
     ''' lstCasoLinea are not carried over, so the clone reloads related objects on first read and
     ''' starts with an empty line list.
     ''' </summary>
     Public Function Clone() As caso
        Dim NewO As New caso
        NewO.id = Me.id
        NewO.descripcion = Me.descripcion
        NewO.nro = Me.nro
        NewO.fechahora = Me.fechahora
        NewO.fecha_resolucion = Me.fecha_resolucion
        NewO.prioridad = Me.prioridad
        NewO.caso_categoria_id = Me.caso_categoria_id
        NewO.via_ingreso_id = Me.via_ingreso_id
        NewO.entidad_id = Me.entidad_id
        NewO.EstadoFila = Me.EstadoFila
        Return NewO
    End Function

    ''' <summary>
    ''' Adds a new row and returns the key the server generated, also storing it in id. The current
    ''' id is not part of the INSERT, so whatever it holds is ignored.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            ' A closed connection is opened here and left open afterwards for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Without a caller transaction, a local one is started and then committed or rolled
            ' back in this method. With one, commit and rollback are left to the caller, so
            ' several writes can share it.
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO caso (descripcion,nro,fechahora,fecha_resolucion,prioridad,caso_categoria_id,via_ingreso_id,entidad_id) VALUES (?descripcion,?nro,?fechahora,?fecha_resolucion,?prioridad,?caso_categoria_id,?via_ingreso_id,?entidad_id)"
            _Param = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                ' An empty descripcion is stored as NULL. CargarFila turns NULL back into an empty
                ' string, so the value round-trips.
                If descripcion = "" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = descripcion
                End If
                _Param = _Comando.Parameters.Add("?nro", MySqlDbType.Int32, 11)
                _Param.Value = nro
                _Param = _Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Param.Value = fechahora
                _Param = _Comando.Parameters.Add("?fecha_resolucion", MySqlDbType.DateTime, 0)
                _Param.Value = fecha_resolucion
                _Param = _Comando.Parameters.Add("?prioridad", MySqlDbType.Enum, 0)
                _Param.Value = prioridad
                _Param = _Comando.Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                _Param.Value = caso_categoria_id
                _Param = _Comando.Parameters.Add("?via_ingreso_id", MySqlDbType.UInt24, 5)
                _Param.Value = via_ingreso_id
                _Param = _Comando.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                _Param.Value = entidad_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                ' After any local transaction is rolled back, the error is rethrown as a plain
                ' Exception that carries only the original message.
                Throw New Exception(ex.Message())
            End Try
            ' Sits after the Try block, so it is reached only when the insert succeeded.
            id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes every scalar column of the row whose key equals id. Returns True whenever no
    ''' exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE caso SET descripcion=?descripcion,nro=?nro,fechahora=?fechahora,fecha_resolucion=?fecha_resolucion,prioridad=?prioridad,caso_categoria_id=?caso_categoria_id,via_ingreso_id=?via_ingreso_id,entidad_id=?entidad_id WHERE id=?id"
            ' Parameters are matched by name, so binding id first does not clash with its position
            ' at the end of the WHERE clause.
            _Param = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Param.Value = id
            _Param = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                If descripcion = "" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = descripcion
                End If
                _Param = _Comando.Parameters.Add("?nro", MySqlDbType.Int32, 11)
                _Param.Value = nro
                _Param = _Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Param.Value = fechahora
                _Param = _Comando.Parameters.Add("?fecha_resolucion", MySqlDbType.DateTime, 0)
                _Param.Value = fecha_resolucion
                _Param = _Comando.Parameters.Add("?prioridad", MySqlDbType.Enum, 0)
                _Param.Value = prioridad
                _Param = _Comando.Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                _Param.Value = caso_categoria_id
                _Param = _Comando.Parameters.Add("?via_ingreso_id", MySqlDbType.UInt24, 5)
                _Param.Value = via_ingreso_id
                _Param = _Comando.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                _Param.Value = entidad_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message())
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the row or, when id already exists, updates it in a single statement. Follows the
    ''' same transaction rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO caso (id,descripcion,nro,fechahora,fecha_resolucion,prioridad,caso_categoria_id,via_ingreso_id,entidad_id) VALUES (?id,?descripcion,?nro,?fechahora,?fecha_resolucion,?prioridad,?caso_categoria_id,?via_ingreso_id,?entidad_id)" &vbCrLf
                _Comando.CommandText += " ON DUPLICATE KEY UPDATE descripcion=?descripcion,nro=?nro,fechahora=?fechahora,fecha_resolucion=?fecha_resolucion,prioridad=?prioridad,caso_categoria_id=?caso_categoria_id,via_ingreso_id=?via_ingreso_id,entidad_id=?entidad_id"
            _Param = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the server generates a key and the statement
                ' inserts. A nonzero id that matches an existing row takes the ON DUPLICATE KEY
                ' UPDATE branch instead.
                If id = 0 Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = id
                End If
                _Param = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
                If descripcion = "" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = descripcion
                End If
                _Param = _Comando.Parameters.Add("?nro", MySqlDbType.Int32, 11)
                _Param.Value = nro
                _Param = _Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Param.Value = fechahora
                _Param = _Comando.Parameters.Add("?fecha_resolucion", MySqlDbType.DateTime, 0)
                _Param.Value = fecha_resolucion
                _Param = _Comando.Parameters.Add("?prioridad", MySqlDbType.Enum, 0)
                _Param.Value = prioridad
                _Param = _Comando.Parameters.Add("?caso_categoria_id", MySqlDbType.UInt24, 5)
                _Param.Value = caso_categoria_id
                _Param = _Comando.Parameters.Add("?via_ingreso_id", MySqlDbType.UInt24, 5)
                _Param.Value = via_ingreso_id
                _Param = _Comando.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                _Param.Value = entidad_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message())
            End Try
            ' id is replaced only by a positive reported key, so an id that is already set is kept
            ' when the server reports 0.
            If _Comando.LastInsertedId > 0 Then
                id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key is id. Returns True when no exception occurs, whether or not a row
    ''' was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction()
            Else
                _Transaccion = _tran
            End If
            _Comando.Transaction = _Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM caso WHERE id=?id"
            _Param = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Param.Value = id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message())
            End Try
            Return True
        End Using
    End Function
    
    ''' <summary>
    ''' Reads Entidad, which may trigger a database query on first access.
    ''' </summary>
    Public ReadOnly Property v_AyNCliente As String
        Get
            Return Entidad.vAyN 
        End Get
    End Property 

    ''' <summary>
    ''' Returns an empty string for the sentinel date; otherwise returns the date converted to text
    ''' in the current culture's format.
    ''' </summary>
    Public ReadOnly Property v_fechaResol As String
        Get
            If fecha_resolucion = "1900-01-01 00:00:00" Then 
                return ""
            End If
            Return fecha_resolucion 
        End Get
    End Property 

   
    ''' <summary>
    ''' Picks the line with the latest fechahora from lstCasoLinea. An empty list yields a new blank
    ''' caso_linea instead of Nothing. When lines share the same fechahora, the first in list order
    ''' wins, because the LINQ sort is stable.
    ''' </summary>
    Public ReadOnly Property UltimaLineaCaso As caso_linea
        Get
            If Me.lstCasoLinea.Count > 0 then 
                Return Me.lstCasoLinea.OrderByDescending(Function(l) l.fechahora ).First 
            Else
                Return new caso_linea
            End If 
        End Get
    End Property 

       
    ''' <summary>
    ''' Reads Via, loading it on first access. A zero via_ingreso_id gives the name of a blank via.
    ''' </summary>
    Public ReadOnly Property v_Via As String
        Get
            Return Via.nombre 
        End Get
    End Property 

        ''' <summary>
        ''' Reads Caso_categoria, loading it on first access. A zero caso_categoria_id gives the
        ''' description of a blank category.
        ''' </summary>
        Public ReadOnly Property v_Categoria As String
        Get
            Return Caso_categoria.descripcion 
        End Get
    End Property 

 ''' <summary>
 ''' Runs the same filtered query as FillListByVia and returns a new list of matching cases.
 ''' </summary>
 Public Shared Function FillListByVia2(via_ingreso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
            _Comando.CommandText &= "WHERE via_ingreso_id = ?via_ingreso_id"
            _Comando.Parameters.AddWithValue("?via_ingreso_id", via_ingreso_id )
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function

     ''' <summary>
     ''' Returns cases where plazo_resolucion is NULL. The condition is written directly into the
     ''' SQL and takes no parameter.
     ''' </summary>
     Public Shared Function FillListByAbiertos(ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
            _Comando.CommandText &= "WHERE ISNULL(plazo_resolucion) "
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function

     ''' <summary>
     ''' Substring search: the term is wrapped in % on both sides, so abc matches any descripcion
     ''' that contains abc. An empty term becomes %%, which matches every row whose descripcion is
     ''' not NULL. A % or _ inside the term acts as a wildcard.
     ''' </summary>
     Public Shared Function FillListByDescrip(descripcion As String, ByRef _Conexion As MySqlConnection) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM caso c" & vbCrLf
            _Comando.CommandText &= "WHERE descripcion like ?descripcion"
            _Comando.Parameters.AddWithValue("?descripcion", "%" & descripcion & "%" )
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function

    ''' <summary>
    ''' Next case number: the largest nro converted to unsigned, plus one, or 1 when the table is
    ''' empty. For example, existing nros 3 and 7 give 8. It runs on the session connection, which
    ''' must already be open because this method does not open it, and the scalar converts
    ''' implicitly to Integer.
    ''' </summary>
    Public Function ReturnLastNro() As Integer
        Using com As New MySqlCommand
            com.Connection = ClsVariablesSesion.Instancia.getConn 
            com.CommandText = "SELECT IFNULL(MAX(CONVERT(nro,UNSIGNED INTEGER))+1,1) AS nuevo FROM caso"
            Return com.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Dates are compared by day only, both ends inclusive, so when desde and hasta fall on the
    ''' same day the whole day is returned. A categoria_id of 0 or less applies no category filter.
    ''' Grouping on the selected columns folds the one row per case line back to one row per case, and at most 100 cases
    ''' come back.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection,desde As DateTime,hasta As DateTime,categoria_id As integer,resuelto As String) As List(Of caso)
        Using _Comando As New MySqlCommand
            Dim _ListExp As New List(Of caso)
            With _Comando
                 .CommandText = "SELECT " & CAMPOS & vbCrLf
                .CommandText &= " FROM caso c " & vbCrLf
                ' The LEFT JOIN keeps cases that have no lines. Their MAX(cl.fechahora) is NULL,
                ' which MySQL places last in a descending sort.
                .CommandText &= " LEFT JOIN caso_linea cl ON cl.caso_id=c.id" & vbCrLf
                .CommandText &= " WHERE DATE(c.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta) "
                ' The category parameter is added only when the clause that uses it is appended.
                if ( categoria_id > 0 ) then 
                    .CommandText &= "AND c.caso_categoria_id = ?categoria_id "
                    .Parameters.AddWithValue("categoria_id", categoria_id )
                End If
                ' A resuelto of Si keeps cases whose fecha_resolucion differs from the sentinel.
                ' No keeps cases with a NULL or sentinel date. Any other value adds no resolution
                ' filter.
                if ( resuelto = "Si" ) then 
                    .CommandText &= "AND c.fecha_resolucion <> ?sin_resolucion "
                ElseIf ( resuelto = "No" ) then 
                    .CommandText &= "AND (ISNULL(c.fecha_resolucion) OR c.fecha_resolucion = ?sin_resolucion) "
                End If
                .CommandText &= " GROUP BY " & CAMPOS & " ORDER BY MAX(cl.fechahora)  desc LIMIT 100 "
                ' DATE() on both bounds drops the time part, so a desde at 18:00 still includes
                ' cases from that morning.
                .Parameters.AddWithValue("desde", desde )
                .Parameters.AddWithValue("hasta", hasta )
                ' The sentinel is bound in every call, even when neither resolution clause uses
                ' it.
                .Parameters.AddWithValue("sin_resolucion", "1900-01-01 00:00:00" )
                .Connection = _Conexion
            End With
           
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _DataTable As New DataTable
            _Adaptador.Fill(_DataTable)
            CargarLista(_DataTable, _ListExp)
            Return _ListExp
        End Using
    End Function
End Class

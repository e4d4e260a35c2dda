' Maps rows of the factura_linea_orden table, which tie an invoice line (keyed by factura_linea_id
' plus id) to a work order and/or an order material, to objects of this class and back through
' MySQL. Static FillList methods run a SELECT built from CAMPOS, fill a DataTable and turn each
' row into an object through CargarLista and CargarFila. The instance FillBy methods copy the
' first matching row into the current object instead. Insert, Update, InsertUpdate and Delete
' write the current fields and commit their own transaction only when the caller passes none. A
' zero foreign key is written as NULL, and a NULL read back becomes zero.
Imports MySql.Data.MySqlClient
Public Class factura_linea_orden

	''' <summary>
	''' With _id this forms the row key that Update, Delete and FillByfactura_linea_orden match on.
	''' </summary>
	Private _factura_linea_id as Integer 
	Private _id as Integer 
	Private _orden_trabajo_id as Integer 
	Private _orden_material_id as Integer 

	''' <summary>
	''' No SQL in this class reads or writes this value; Clone copies it together with the ids.
	''' </summary>
	Private _EstadoFila As Char
	''' <summary>
	''' Cached related objects stay Nothing until their property is first read, and are then kept
	''' for the life of this instance.
	''' </summary>
	Private _Orden_material As orden_material
	Private _Factura_linea As factura_linea
	Private _Orden_trabajo As orden_trabajo

    Public Property factura_linea_id As Integer
        Get
            Return _factura_linea_id
        End Get
        Set(value As Integer)
            _factura_linea_id = value
        End Set
    End Property
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property orden_trabajo_id As Integer
        Get
            Return _orden_trabajo_id
        End Get
        Set(value As Integer)
            _orden_trabajo_id = value
        End Set
    End Property
    Public Property orden_material_id As Integer
        Get
            Return _orden_material_id
        End Get
        Set(value As Integer)
            _orden_material_id = value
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

    ''' <summary>
    ''' The first read creates an orden_material and loads it through the session connection only
    ''' when _orden_material_id is positive, so an id of 0 yields an empty instance. The result is
    ''' cached, so changing orden_material_id afterwards does not reload it. Assigning Nothing makes
    ''' the next read build and load it again.
    ''' </summary>
    Public Property Orden_material As orden_material
        Get
            If _Orden_material Is Nothing Then
                _Orden_material = New orden_material
                If _orden_material_id > 0 Then
                    _Orden_material.FillByorden_material(_orden_material_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_material
        End Get
        Set(value As orden_material)
            _Orden_material = value
        End Set
    End Property
    ''' <summary>
    ''' Lazy load like Orden_material, keyed on factura_linea_id; a value of 0 returns an unloaded
    ''' factura_linea.
    ''' </summary>
    Public Property Factura_linea As factura_linea
        Get
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property
    ''' <summary>
    ''' Lazy load like Orden_material, keyed on _orden_trabajo_id and cached after the first read.
    ''' </summary>
    Public Property Orden_trabajo As orden_trabajo
        Get
            If _Orden_trabajo Is Nothing Then
                _Orden_trabajo = New orden_trabajo
                If _orden_trabajo_id > 0 Then
                    _Orden_trabajo.FillByOrden_trabajo(_orden_trabajo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden_trabajo
        End Get
        Set(value As orden_trabajo)
            _Orden_trabajo = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias f, so each SELECT that uses this list must name the table as
    ''' f. CargarFila reads the same four column names back from the result.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.factura_linea_id,f.id,f.orden_trabajo_id,f.orden_material_id"
        End Get
    End Property

    ''' <summary>
    ''' Zero stands for "no value" across the class: the write methods send NULL for zero foreign
    ''' keys, and the lazy properties skip the database load.
    ''' </summary>
    Public Sub New()
        factura_linea_id  = 0
        id  = 0
        orden_trabajo_id  = 0
        orden_material_id  = 0
    End Sub

    ''' <summary>
    ''' Only the scalar fields are copied, not the cached related objects, so the clone loads its
    ''' own on first access.
    ''' </summary>
    Public Function Clone() As factura_linea_orden
        Dim A As factura_linea_orden = New factura_linea_orden
        A.factura_linea_id = Me.factura_linea_id
        A.id = Me.id
        A.orden_trabajo_id = Me.orden_trabajo_id
        A.orden_material_id = Me.orden_material_id
        A.EstadoFila = Me.EstadoFila
        Return A
    End Function

    ''' <summary>
    ''' Returns every row of the table with no filter or ordering. An empty table gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_linea_orden)
    	Using command As MySqlCommand  = New MySqlCommand ()
            Dim Items As List(Of factura_linea_orden ) = New List(Of factura_linea_orden )
            command.CommandText  = "SELECT " & factura_linea_orden .CAMPOS & " FROM factura_linea_orden f"
        	command.Connection = _Conexion           
        	Dim da As MySqlDataAdapter = New MySqlDataAdapter (command)
        	Dim Dt As DataTable = New DataTable
        	da.Fill(Dt)
            CargarLista(Dt,Items)
            Return Items
        End Using 
    End Function
    Public Shared Function FillListByFactura_linea(factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_linea_orden)
    	Using command As MySqlCommand = New MySqlCommand ()
            Dim Items As List(Of factura_linea_orden ) = New List(Of factura_linea_orden )
            ' The CR/LF keeps whitespace between the alias f and the WHERE clause that is appended
            ' next.
            command.CommandText  = "SELECT " & factura_linea_orden .CAMPOS & " FROM factura_linea_orden f" & Chr(13) & Chr(10)
            command.CommandText = command.CommandText & "WHERE factura_linea_id = ?factura_linea_id"
            command.Parameters.AddWithValue("?factura_linea_id",factura_linea_id)

        	command.Connection = _Conexion           
        	Dim da As MySqlDataAdapter = New MySqlDataAdapter (command)
        	Dim Dt As DataTable = New DataTable
        	da.Fill(Dt)
            CargarLista(Dt,Items)
            Return Items
        End Using 
    End Function

    ''' <summary>
    ''' Only the first returned row is copied, and the query has no ORDER BY, so if several rows
    ''' share the work order, which one is loaded is not fixed. With no match the object keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillByOrdenTrabajo(OrdenTrabajoId As Integer, ByRef _Conexion As MySqlConnection)
        Using command As MySqlCommand = New MySqlCommand
        	command.CommandText  = "SELECT " & CAMPOS & " FROM factura_linea_orden f WHERE orden_trabajo_id=?OrdenTrabajoId"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("OrdenTrabajoId",OrdenTrabajoId)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0),Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Same single-row behaviour as FillByOrdenTrabajo, matched on orden_material_id.
    ''' </summary>
    Public Sub FillByOrdenMaterial(OrdenMaterialId As Integer, ByRef _Conexion As MySqlConnection)
        Using command As MySqlCommand = New MySqlCommand
            command.CommandText  = "SELECT " & CAMPOS & " FROM factura_linea_orden f WHERE orden_material_id=?OrdenMaterialId"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("OrdenMaterialId",OrdenMaterialId)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0),Me)
            End If
        End Using
    End Sub
    
    ''' <summary>
    ''' Rows are appended to the list the caller passed in, and the list is never cleared first. An
    ''' empty table leaves it unchanged.
    ''' </summary>
    Private shared Sub CargarLista(ByRef Dt As DataTable,ByRef Lista As List(Of factura_linea_orden))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim c As factura_linea_orden = New factura_linea_orden
                CargarFila(Fila,c)
                Lista.Add(c)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is read by name, and a DBNull becomes 0, so a row whose orden_material_id is
    ''' NULL loads as orden_material_id = 0. Values are assigned to Integer properties through
    ''' implicit conversion. The cached related objects are not reset, so after a refill they may
    ''' still hold objects for the previous ids.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow,ByRef O As factura_linea_orden)
        If Fila("factura_linea_id") IsNot System.DBNull.Value Then
            O.factura_linea_id = Fila("factura_linea_id")
        Else
            O.factura_linea_id = 0
        End If
        If Fila("id") IsNot System.DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("orden_trabajo_id") IsNot System.DBNull.Value Then
            O.orden_trabajo_id = Fila("orden_trabajo_id")
        Else
            O.orden_trabajo_id = 0
        End If
        If Fila("orden_material_id") IsNot System.DBNull.Value Then
            O.orden_material_id = Fila("orden_material_id")
        Else
            O.orden_material_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads the row for the full key (invoice line id and line id). With no match, the object
    ''' keeps its current values.
    ''' </summary>
    Public Sub FillByfactura_linea_orden(FacturaLineaId As Integer, Id As Integer, ByRef _Conexion As MySqlConnection)
        Using command As MySqlCommand = New MySqlCommand
            command.CommandText = "SELECT " & CAMPOS & " FROM factura_linea_orden f WHERE factura_linea_id=?FacturaLineaId AND id=?id"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("FacturaLineaId",FacturaLineaId)
            command.Parameters.AddWithValue("id",Id)
            Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
            Dim Dt As DataTable = New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0),Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The INSERT leaves out id, so the database supplies it. LastInsertedId is then stored in id
    ''' and returned. When _tran is Nothing, the method opens and commits its own transaction;
    ''' otherwise it only enlists in the caller's, and the caller commits or rolls back.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oRetorno As Integer
        Dim dbParam As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using command As MySqlCommand = New MySqlCommand()
            ' BeginTransaction needs an open connection. The method never closes the connection it
            ' opened, so it stays open for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                 command.CommandText = "INSERT INTO factura_linea_orden (factura_linea_id,orden_trabajo_id,orden_material_id) VALUES (?factura_linea_id,?orden_trabajo_id,?orden_material_id)"
                ' factura_linea_id is sent as is, even when it is 0; only the two optional foreign
                ' keys map 0 to NULL.
                dbParam = command.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
                dbParam.Value = factura_linea_id
                dbParam = command.Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                ' For example, orden_trabajo_id = 0 stores NULL, and CargarFila later reads that
                ' NULL back as 0.
                If orden_trabajo_id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = orden_trabajo_id
                End If
                dbParam = command.Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                If orden_material_id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = orden_material_id
                End If
                command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                ' A caller-supplied transaction is never rolled back here, so after a failure the
                ' caller decides its fate.
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The rethrown exception is a plain Exception that carries only the original
                ' message text.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit and converted to Integer when it is assigned
            ' to id.
            oRetorno = command.LastInsertedId
            id = oRetorno
            Return oRetorno
        End Using
    End Function
    ''' <summary>
    ''' Matches the row on both key parts and rewrites only the two foreign keys, mapping zero to
    ''' NULL. It returns True whenever no exception occurs, even if no row matched the key.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim dbParam As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                command.CommandText = "UPDATE factura_linea_orden SET orden_trabajo_id=?orden_trabajo_id,orden_material_id=?orden_material_id WHERE factura_linea_id=?factura_linea_id AND id=?id"
                dbParam = command.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
                dbParam.Value = factura_linea_id
                ' The id parameter is typed as an unsigned 16-bit value, narrower than the Integer
                ' property that feeds it.
                dbParam = command.Parameters.Add("?id", MySqlDbType.UInt16, 3)
                dbParam.Value = id
                dbParam = command.Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                If orden_trabajo_id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = orden_trabajo_id
                End If
                dbParam = command.Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                If orden_material_id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = orden_material_id
                End If
                command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert: it tries an INSERT with all four columns, and when the key already exists, ON
    ''' DUPLICATE KEY UPDATE changes only the two foreign keys. It returns the resulting id.
    ''' Transaction handling matches Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim dbParam As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                 command.CommandText = "INSERT INTO factura_linea_orden (factura_linea_id,id,orden_trabajo_id,orden_material_id) VALUES (?factura_linea_id,?id,?orden_trabajo_id,?orden_material_id)" & Chr(13) & Chr(10)
                ' The update clause reuses the named parameters bound below, so the updated values
                ' are the same ones the INSERT would have written.
                command.CommandText = command.CommandText & " ON DUPLICATE KEY UPDATE orden_trabajo_id=?orden_trabajo_id,orden_material_id=?orden_material_id"
                dbParam = command.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
                dbParam.Value = factura_linea_id
                dbParam = command.Parameters.Add("?id", MySqlDbType.UInt16, 3)
                ' When id is 0, NULL is sent for id rather than 0.
                If id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = id
                End If
                dbParam = command.Parameters.Add("?orden_trabajo_id", MySqlDbType.UInt32, 10)
                If orden_trabajo_id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = orden_trabajo_id
                End If
                dbParam = command.Parameters.Add("?orden_material_id", MySqlDbType.Int32, 11)
                If orden_material_id = 0 then 
                    dbParam.Value = System.DBNull.Value
                Else
                    dbParam.Value = orden_material_id
                End If
                command.ExecuteNonQuery()
                If _tran Is Nothing Then
                tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' A positive LastInsertedId is the generated id. A value of 0 leaves it unchanged.
            If command.LastInsertedId > 0 Then
                id = command.LastInsertedId
            End If
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the full key. It returns True whenever no exception occurs, including when no row
    ''' matched. The cached related objects are left untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim dbParam As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using command As MySqlCommand = New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            command.Transaction = tran
            command.Connection = _Conexion
            
            Try
                command.CommandText = "DELETE FROM factura_linea_orden WHERE factura_linea_id=?factura_linea_id AND id=?id"
                command.Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10).Value = factura_linea_id
                command.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = id
                command.ExecuteNonQuery()
                If _tran Is Nothing Then
                     tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Finds the rows whose linked work order or linked order material belongs to any of the given
    ''' orden ids. An empty list skips the query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer),ByRef _Conexion As MySqlConnection) As List(Of factura_linea_orden)
        Using command As MySqlCommand = New MySqlCommand
            Dim Lista As List(Of factura_linea_orden ) = New List(Of factura_linea_orden )
            If OrdenIDs.Count > 0 Then
                With command
                    Dim ids As String = ""
                    ' The ids are joined into SQL text instead of being bound as parameters; they
                    ' are Integers, so only digits and minus signs reach the query. For example,
                    ' [4, 7] becomes "4,7," and then "4,7" after the trim below.
                    For Each t In OrdenIDs
                        ids= ids & t & ","
                    Next
                    ' Drops the trailing comma; the Count check above keeps this from running on
                    ' an empty string.
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText  = "SELECT " & CAMPOS & " FROM factura_linea_orden f" & Chr(13) & Chr(10)
                    ' LEFT JOIN keeps rows where one of the two foreign keys is NULL, so a row
                    ' linked only to a work order can still match through the ot condition, and
                    ' one linked only to an order material through om.
                    .CommandText  = .CommandText & " LEFT JOIN orden_trabajo ot ON ot.id=f.orden_trabajo_id" & _
                    " LEFT JOIN orden_material om ON om.id=f.orden_material_id WHERE ot.orden_id IN (" & ids & ")"
                    .CommandText = .CommandText & " OR om.orden_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim da As MySqlDataAdapter = New MySqlDataAdapter(command)
                    Dim dt As DataTable = New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class

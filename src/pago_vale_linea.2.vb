''' <summary>
''' Maps rows of the MySQL table pago_vale_linea to objects and writes them back. Reads build a
''' SELECT from CAMPOS and fill a DataTable through a data adapter. CargarLista then hands each row
''' to CargarFila, which turns nulls into defaults. Insert, Update, InsertUpdate and Delete share
''' one pattern: open the connection if it is closed, run inside the caller's transaction or a local
''' one, and commit or roll back only a local one. The Pago_vale property loads the parent pago_vale
''' lazily through the session connection rather than through a connection passed to these methods.
''' </summary>
Public Class pago_vale_linea
    private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    private _nro_comprobante As String
    Public Property nro_comprobante() As String
        Get
            Return _nro_comprobante
        End Get
        Set(ByVal Value As String)
            _nro_comprobante = Value
        End Set
    End Property

    private _cuota As Integer
    Public Property cuota() As Integer
        Get
            Return _cuota
        End Get
        Set(ByVal Value As Integer)
            _cuota = Value
        End Set
    End Property

    private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property

    private _vencimiento As Date
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal Value As Date)
            _vencimiento = Value
        End Set
    End Property

    private _pago_vale_id As Integer
    Public Property pago_vale_id() As Integer
        Get
            Return _pago_vale_id
        End Get
        Set(ByVal Value As Integer)
            _pago_vale_id = Value
        End Set
    End Property

    private _cobrado As Boolean
    Public Property cobrado() As Boolean
        Get
            Return _cobrado
        End Get
        Set(ByVal Value As Boolean)
            _cobrado = Value
        End Set
    End Property

    ''' <summary>
    ''' Row-state marker copied by Clone. No code here sets or reads it otherwise, and the
    ''' constructor leaves it at the Char default.
    ''' </summary>
    private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property


    ''' <summary>
    ''' Cache for the parent record. The getter fills it on first access and never again, so
    ''' changing pago_vale_id afterwards does not reload it. Setting the property to Nothing makes
    ''' the next read reload it.
    ''' </summary>
    private _Pago_vale As pago_vale
    Public Property Pago_vale() As pago_vale
        Get
            ' On first read a blank pago_vale is created and cached even when pago_vale_id is 0.
            ' Only an id above 0 triggers FillBypago_vale, which uses the connection from
            ' ClsVariablesSesion, not one supplied by the caller.
            If _Pago_vale is nothing then
                _Pago_vale = new pago_vale
                If _pago_vale_id > 0 Then
					_Pago_vale.FillBypago_vale(_pago_vale_id, ClsVariablesSesion.Instancia.getConn)
				End if
			End If
         Return _Pago_vale
        End Get
        Set(ByVal Value As pago_vale)
            _Pago_vale = Value
        End Set
    End Property


    

    ''' <summary>
    ''' Column list shared by every SELECT here. The p. prefix requires the table to be aliased p.
    ''' CargarFila reads these same column names, so a column added here must also be mapped there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.nro_comprobante,p.cuota,p.importe,p.vencimiento,p.pago_vale_id,p.cobrado"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match the values CargarFila substitutes for NULL columns, so a fresh object
    ''' and one loaded from an all-NULL row look alike. An id of 0 marks an unsaved line, which
    ''' InsertUpdate sends as NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        nro_comprobante = ""
        cuota = 0
        importe = 0.0
        ' The string is converted implicitly to Date. 1900-01-01 serves as the no-date value here
        ' and in CargarFila.
        vencimiento = "1900-01-01 00:00:00"
        pago_vale_id = 0
        cobrado = false
    End Sub

    ''' <summary>
    ''' Copies the seven column values and EstadoFila. The cached parent in _Pago_vale is not
    ''' copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As pago_vale_linea
        Dim T As New pago_vale_linea
        With T
            .id=ID
            .nro_comprobante=nro_comprobante
            .cuota=cuota
            .importe=importe
            .vencimiento=vencimiento
            .pago_vale_id=pago_vale_id
            .cobrado=cobrado
            .EstadoFila=EstadoFila
        End With
        Return T
    End Function

    ''' <summary>
    ''' Loads every row of the table with no filter or ordering. An empty table yields an empty
    ''' list, never Nothing. The connection is not opened here: the data adapter opens a closed
    ''' connection itself and closes it again after the fill.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_vale_linea)
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of pago_vale_linea)
            With MyCommand
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale_linea p"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(MyCommand)
                Dim _Dt_tmp As New DataTable
                da.Fill(_Dt_tmp)
                CargarLista(_Dt_tmp, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    Shared Function FillListByPago_vale(pago_vale_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_vale_linea)
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of pago_vale_linea)
            With MyCommand
                ' vbCrLf puts the WHERE clause on its own line so the concatenation does not fuse
                ' the alias p with WHERE.
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale_linea p" & vbCrLf
                ' Restricts the result to the lines of one parent. The value is bound as a
                ' parameter rather than concatenated into the SQL text.
                .CommandText += "WHERE pago_vale_id = ?pago_vale_id"
                .Parameters.AddWithValue("?pago_vale_id", pago_vale_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(MyCommand)
                Dim _Dt_tmp As New DataTable
                da.Fill(_Dt_tmp)
                CargarLista(_Dt_tmp, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in, so a reused list gets the new rows after its existing items.
    ''' The row-count check only skips the loop; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_vale_linea))
        If Dt.Rows.Count > 0 Then
            Dim oT As pago_vale_linea
            For Each Dr As DataRow In Dt.Rows
                oT = New pago_vale_linea
                CargarFila(Dr, oT)
                Lista.Add(oT)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked against DBNull and replaced with the same default the constructor
    ''' uses. Non-null values are assigned through implicit conversion, which throws if a column
    ''' value cannot convert to the property type. EstadoFila is not touched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_vale_linea)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("nro_comprobante") IsNot DBNull.Value Then O.nro_comprobante = Fila("nro_comprobante") Else O.nro_comprobante = ""
        If Fila("cuota") IsNot DBNull.Value Then O.cuota = Fila("cuota") Else O.cuota = 0
        If Fila("importe") IsNot DBNull.Value Then O.importe = Fila("importe") Else O.importe = 0.0
        ' The date goes through ToString and back through DateTime.Parse, and both steps use the
        ' current culture's date format. A NULL falls back to 1900-01-01.
        If Fila("vencimiento") IsNot DBNull.Value Then O.vencimiento = DateTime.Parse( Fila("vencimiento").ToString()) Else O.vencimiento = "1900-01-01 00:00:00"
        If Fila("pago_vale_id") IsNot DBNull.Value Then O.pago_vale_id = Fila("pago_vale_id") Else O.pago_vale_id = 0
        If Fila("cobrado") IsNot DBNull.Value Then O.cobrado = Fila("cobrado") Else O.cobrado = false

    End Sub

    ''' <summary>
    ''' Fills this instance in place from the row with the given id. If no row matches, every
    ''' property keeps its previous value and nothing signals the miss; on a fresh instance, id
    ''' stays 0.
    ''' </summary>
    Public Sub FillBypago_vale_linea(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand
            With MyCommand
                .CommandText = "SELECT " & CAMPOS & " FROM pago_vale_linea p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(MyCommand)
                Dim _Dt_tmp As New DataTable
                da.Fill(_Dt_tmp)
                ' Only the first row is used, since a lookup by id is expected to match at most
                ' one row.
                If _Dt_tmp.Rows.Count > 0 Then CargarFila(_Dt_tmp.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
	''' Agrega un(a) pago_vale_linea a la base de datos.
	''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos - MySql.Data.MySqlClient.MySqlConnection</param>
    ''' <param name="_tran">opcional: Si la transacción se maneja desde fuera de la Clase. - MySql.Data.MySqlClient.MySqlTransaction.</param>     
    ''' <returns>Integer con el último ID insertado, en caso de error se genera una excepción.</returns>   
    Public Function Insert( ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Insert omits id from the column list, so the key is left to the database, and then
        ' copies LastInsertedId into Me.id. A transaction passed in is used as is and left for the
        ' caller to commit; without one, the insert commits on its own.
        Dim MyParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened when closed but never closed here, so the caller owns
            ' closing it.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' This choice decides who finishes the transaction. The _tran checks after
            ' ExecuteNonQuery and in the Catch commit or roll back only a local transaction.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With MyCommand
                .Transaction = Tran
                .Connection = _Conexion
                Try
					.CommandText = "INSERT INTO pago_vale_linea (nro_comprobante,cuota,importe,vencimiento,pago_vale_id,cobrado) VALUES (?nro_comprobante,?cuota,?importe,?vencimiento,?pago_vale_id,?cobrado)"
						
					MyParam = .Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar,20)
                    MyParam.Value = nro_comprobante
						
					MyParam = .Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.UInt16,3)
                    MyParam.Value = cuota
						
					MyParam = .Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal,9)
                    MyParam.Value = importe
						
					MyParam = .Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date,0)
                    MyParam.Value = vencimiento
						
					MyParam = .Parameters.Add("?pago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
                    MyParam.Value = pago_vale_id
						
					MyParam = .Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit,1)
                    MyParam.Value = cobrado
						
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
				' Reached only after a successful execute, because the Catch rethrows. For
				' example, a new row numbered 57 sets Me.id to 57 and returns 57.
				Me.id=.LastInsertedId
				Return .LastInsertedId
            End With
		End Using
	End Function
    ''' <summary>
    ''' Actualiza el (la) pago_vale_linea en la base de datos.
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos - MySql.Data.MySqlClient.MySqlConnection</param>
    ''' <param name="_tran">opcional: Si la transacción se maneja desde fuera de la Clase. - MySql.Data.MySqlClient.MySqlTransaction.</param>     
    ''' <returns>True en caso de que se realice el update, en caso de error se genera una excepción.</returns>   
    Public Function Update( ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Writes all six columns to the row whose key equals id. True only means no exception
        ' occurred: an id with no matching row, such as 0 on an unsaved line, updates nothing and
        ' still returns True.
        Dim MyParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With MyCommand
				.Transaction = Tran
                .Connection = _Conexion
                Try
					.CommandText = "UPDATE pago_vale_linea SET nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,pago_vale_id=?pago_vale_id,cobrado=?cobrado WHERE id=?id"
						
					MyParam = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
                    MyParam.Value = id
						
					MyParam = .Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar,20)
                    MyParam.Value = nro_comprobante
						
					MyParam = .Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.UInt16,3)
                    MyParam.Value = cuota
						
					MyParam = .Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal,9)
                    MyParam.Value = importe
						
					MyParam = .Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date,0)
                    MyParam.Value = vencimiento
						
					MyParam = .Parameters.Add("?pago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
                    MyParam.Value = pago_vale_id
						
					MyParam = .Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit,1)
                    MyParam.Value = cobrado
						
					.ExecuteNonQuery()
					If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
					If _tran Is Nothing Then Tran.Rollback()
					Throw New Exception(ex.Message)
				End Try
				Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' Agrega o actualiza un(a) pago_vale_linea a la base de datos.
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos - MySql.Data.MySqlClient.MySqlConnection</param>
    ''' <param name="_tran">opcional: Si la transacción se maneja desde fuera de la Clase. - MySql.Data.MySqlClient.MySqlTransaction.</param>     
    ''' <returns>Integer con el último ID insertado, en caso de error se genera una excepción.</returns>   
    Public Function InsertUpdate( ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Saves by upsert. An id of 0 is sent as NULL, so the key is left to the database. Any
        ' other id inserts that key or, when it already exists, updates the remaining columns of
        ' that row.
        Dim MyParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction        
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand            
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            With MyCommand
                .Transaction = Tran
                .Connection = _Conexion
                Try
					' Each named value parameter appears twice, in VALUES and in the UPDATE
					' clause, and is bound once below.
					.CommandText = "INSERT INTO pago_vale_linea (id,nro_comprobante,cuota,importe,vencimiento,pago_vale_id,cobrado) VALUES (?id,?nro_comprobante,?cuota,?importe,?vencimiento,?pago_vale_id,?cobrado)" & vbCrLf & " ON DUPLICATE KEY UPDATE nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,pago_vale_id=?pago_vale_id,cobrado=?cobrado"
					MyParam = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
                    If id =	0	Then
							MyParam.Value = DBNull.Value
					Else
							MyParam.Value = id
					End If

						
					MyParam = .Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar,20)
                    MyParam.Value = nro_comprobante
						
					MyParam = .Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.UInt16,3)
                    MyParam.Value = cuota
						
					MyParam = .Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal,9)
                    MyParam.Value = importe
						
					MyParam = .Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date,0)
                    MyParam.Value = vencimiento
						
					MyParam = .Parameters.Add("?pago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
                    MyParam.Value = pago_vale_id
						
					MyParam = .Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit,1)
                    MyParam.Value = cobrado
						
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Me.id changes only when the command reports an id above 0. When it reports 0,
                ' the current id is kept but 0 is still returned, so the id property is the
                ' dependable result.
                If .LastInsertedId > 0 Then Me.id=.LastInsertedId                
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Borra el (la) pago_vale_linea de la base de datos.
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de datos - MySql.Data.MySqlClient.MySqlConnection.</param>
    ''' <param name="_tran">opcional: Si la transacción se maneja desde fuera de la Clase. - MySql.Data.MySqlClient.MySqlTransaction.</param> 
    ''' <returns>True en caso de realizar el Delete, en caso de error se genera una excepción.</returns>
    Public Function Delete( ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Removes the row whose key equals id and leaves the in-memory object, including its id,
        ' unchanged. Like Update, it returns True whenever no exception occurs, even if no row
        ' matched.
        Dim MyParam As New MySql.Data.MySqlClient.MySqlParameter
		Dim Tran as MySql.Data.MySqlClient.MySqlTransaction
        Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
			End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
			With MyCommand                
                .Transaction = Tran
                .Connection = _Conexion
                Try
					.CommandText = "DELETE FROM pago_vale_linea WHERE id=?id"
					MyParam = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32,10)
					MyParam.Value = id
					.ExecuteNonQuery()
					If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
					If _tran Is Nothing Then Tran.Rollback()
					Throw New Exception(ex.Message)    
                End Try
				Return True
           End With
        End Using
	End Function
End Class

' Maps one row of the MySQL table fiscal to an object and back. The shared Fill methods run a
' SELECT, copy the result into a DataTable and turn each row into an object through CargarLista
' and CargarFila, and FillByfiscal loads a single row into an existing instance. Insert, Update,
' InsertUpdate and Delete write the instance's current property values, either inside the caller's
' transaction or inside one they open and finish themselves. The point of sale and branch are not
' loaded from the database here; they are resolved lazily from ClsEnumerados.Instancia.lstPtoVta
' using pto_vta_id.
Imports MySql.Data.MySqlClient

Public Class fiscal
	Private _id As Integer
	Public Property id() As Integer
		Get
            Return _id
        End Get
		Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

	Private _nombre As String
	Public Property nombre() As String
		Get
			Return _nombre
		End Get
		Set(ByVal value As String)
			_nombre = value
		End Set
	End Property

	Private _numero As Integer
	Public Property numero() As Integer
		Get
			Return _numero
		End Get
		Set(ByVal value As Integer)
			_numero = value
		End Set
	End Property

	Private _baja As Boolean
	Public Property baja() As Boolean
		Get
			Return _baja
		End Get
		Set(ByVal value As Boolean)
			_baja = value
		End Set
	End Property

    Private _sucursal_id As Integer
    ''' <summary>
    ''' Computed from the resolved point of sale rather than stored, so Insert, Update and
    ''' InsertUpdate write whatever branch the point of sale given by pto_vta_id belongs to.
    ''' </summary>
    Public ReadOnly Property sucursal_id() As Integer
        Get
            Return Pto_vta.sucursal_id
        End Get
    End Property


    Private _marca As String
    Public Property marca() As String
		Get
			Return _marca
		End Get
		Set(ByVal value As String)
			_marca = value
		End Set
	End Property

	Private _modelo As Integer
	Public Property modelo() As Integer
		Get
			Return _modelo
		End Get
		Set(ByVal value As Integer)
			_modelo = value
		End Set
	End Property

	Private _baudios As Integer
	Public Property baudios() As Integer
		Get
			Return _baudios
		End Get
		Set(ByVal value As Integer)
			_baudios = value
		End Set
	End Property

	Private _puerto As Integer
	Public Property puerto() As Integer
		Get
			Return _puerto
		End Get
		Set(ByVal value As Integer)
			_puerto = value
		End Set
	End Property

	Private _pto_vta_id As Integer
	Public Property pto_vta_id() As Integer
		Get
			Return _pto_vta_id
		End Get
		Set(ByVal value As Integer)
			' Clearing the cached object only when the id really changes keeps a resolved point of
			' sale across repeated assignments of the same id, for example 5 then 5 again.
			If value <> _pto_vta_id Then _Pto_vta = Nothing
			_pto_vta_id = value
		End Set
	End Property

	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal value As Char)
			_EstadoFila = value
		End Set
	End Property


	Private _Pto_vta As pto_vta
	Public Property Pto_vta() As pto_vta
        Get
            ' The lookup runs once per pto_vta_id: changing pto_vta_id clears this object, so the
            ' next read resolves it again.
            If _Pto_vta Is Nothing Then
                ' Starts with an empty object so the getter does not return Nothing. When
                ' pto_vta_id is 0, or no entry in lstPtoVta matches, that empty object stays
                ' cached until pto_vta_id changes.
                _Pto_vta = New pto_vta
                If _pto_vta_id > 0 Then
                    Dim dr = From p In ClsEnumerados.Instancia.lstPtoVta Where p.id = pto_vta_id
                    If dr.Count > 0 Then _Pto_vta = dr.First
                End If
            End If
            Return _Pto_vta
        End Get
        Set(ByVal value As pto_vta)
            _Pto_vta = value
        End Set
    End Property

    Private _Sucursal As sucursal
    ''' <summary>
    ''' Goes through Pto_vta, so it follows pto_vta_id the same way.
    ''' </summary>
    Public ReadOnly Property Sucursal() As sucursal
        Get
            Return Pto_vta.Sucursal
        End Get
    End Property

	Private _lstFiscalLote As List(Of fiscal_lote)
    Public Property lstFiscalLote() As List(Of fiscal_lote)
        Get
            ' Created empty on first read; nothing in this class fills it from the database.
            If _lstFiscalLote Is Nothing Then _lstFiscalLote = New List(Of fiscal_lote)
            Return _lstFiscalLote
        End Get
        Set(ByVal value As List(Of fiscal_lote))
            _lstFiscalLote = value
        End Set
    End Property

#Region "MIEMBROS"
    ''' <summary>
    ''' Column list with the alias f. Every SELECT here uses "fiscal f", and CargarFila reads these
    ''' exact column names, so a column added here must also be read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "f.id,f.nombre,f.numero,f.baja,f.marca,f.modelo,f.baudios,f.puerto,f.pto_vta_id"
		End Get
	End Property

    ''' <summary>
    ''' Defaults match the values CargarFila uses for NULL columns, so a new object and a row full
    ''' of NULLs look the same.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        numero = 0
        baja = False
        marca = ""
        modelo = 0
        baudios = 0
        puerto = 0
        pto_vta_id = 0
	End Sub

	''' <summary>
	''' Copies the stored fields and EstadoFila only. The cached point of sale and the lot lists are
	''' not copied; the clone resolves or loads its own on first read.
	''' </summary>
	Public Function Clone() As fiscal
        Dim Obj As New fiscal()
        With Obj
            .id = id
            .nombre = nombre
            .numero = numero
            .baja = baja
            .marca = marca
            .modelo = modelo
            .baudios = baudios
            .puerto = puerto
            .pto_vta_id = pto_vta_id
            .EstadoFila = EstadoFila
        End With
        Return Obj
    End Function

    ''' <summary>
    ''' Returns every row of the table, with no filter on baja. The list is empty, never Nothing,
    ''' when the table has no rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fiscal)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of fiscal)
            With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM fiscal f"
                .Connection = _Conexion
                ' The data adapter opens the connection for the Fill if it is closed and leaves it
                ' in its previous state, so callers may pass a closed connection to the read
                ' methods.
                Dim Da As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByPto_vta(ByVal pto_vta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of fiscal)
            With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM fiscal f" & vbNewLine
                ' Filters on the stored pto_vta_id column; the ?-prefixed name is the parameter
                ' syntax the MySQL connector uses.
                .CommandText &= "WHERE pto_vta_id = ?pto_vta_id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListBySucursal(ByVal sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal)
        Using _Comando As New MySqlCommand
            Dim lst As New List(Of fiscal)
            With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM fiscal f" & vbNewLine
                ' Filters on the sucursal_id column of the table, which is written by the insert
                ' and update methods but is not part of CAMPOS.
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and keeps whatever that list already holds.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fiscal))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New fiscal
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull before assignment, because assigning DBNull to an Integer,
    ''' String or Boolean property would throw. Text columns written as NULL for an empty string
    ''' come back as "".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fiscal)
		If Not Fila.Item("id") Is DBNull.Value Then
            ' Fila.Item returns Object; the assignment relies on implicit conversion to the
            ' property type.
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
		If Not Fila.Item("nombre") Is DBNull.Value Then
            O.nombre = Fila.Item("nombre")
        Else
            O.nombre = ""
        End If
		If Not Fila.Item("numero") Is DBNull.Value Then
            O.numero = Fila.Item("numero")
        Else
            O.numero = 0
        End If
		If Not Fila.Item("baja") Is DBNull.Value Then
            O.baja = Fila.Item("baja")
        Else
            O.baja = False
        End If
		If Not Fila.Item("marca") Is DBNull.Value Then
            O.marca = Fila.Item("marca")
        Else
            O.marca = ""
        End If
		If Not Fila.Item("modelo") Is DBNull.Value Then
            O.modelo = Fila.Item("modelo")
        Else
            O.modelo = 0
        End If
		If Not Fila.Item("baudios") Is DBNull.Value Then
            O.baudios = Fila.Item("baudios")
        Else
            O.baudios = 0
        End If
		If Not Fila.Item("puerto") Is DBNull.Value Then
            O.puerto = Fila.Item("puerto")
        Else
            O.puerto = 0
        End If
		If Not Fila.Item("pto_vta_id") Is DBNull.Value Then
            ' Goes through the property setter, so loading a different pto_vta_id drops any point
            ' of sale cached on this object.
            O.pto_vta_id = Fila.Item("pto_vta_id")
        Else
            O.pto_vta_id = 0
        End If

    End Sub

	''' <summary>
	''' Fills the current instance in place. If no row has that id, the properties keep their
	''' previous values and no error is raised.
	''' </summary>
	Public Sub FillByfiscal(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM fiscal f WHERE id=?id"
                .Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub

	''' <summary>
	''' Writes a new row and stores the generated key in id. With a caller transaction the caller
	''' commits or rolls back; without one the method opens, commits or rolls back its own. An
	''' unopened connection is opened here and left open for the caller.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim Transac As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' _tran Is Nothing is tested again after the statement to decide whether this method
            ' owns the commit and rollback.
            If _tran Is Nothing Then Transac = _Conexion.BeginTransaction() Else Transac = _tran
            _Comando.Transaction = Transac
            _Comando.Connection = _Conexion
            Try
                With _Comando
					.CommandText = "INSERT INTO fiscal (nombre,numero,baja,sucursal_id,marca,modelo," &
						"baudios,puerto,pto_vta_id) VALUES " &
						"(?nombre,?numero,?baja,?sucursal_id,?marca,?modelo,?baudios,?puerto,?pto_vta_id)"
					Parametro = .Parameters.Add("?nombre", MySqlDbType.String, 80)
                    ' An empty name is stored as NULL, and CargarFila turns it back into "" on the
                    ' next read.
                    If nombre = "" Then
                        Parametro.Value = DBNull.Value
                    Else
                        Parametro.Value = nombre
                    End If
					Parametro = .Parameters.Add("?numero", MySqlDbType.Int16, 3)
					Parametro.Value = numero
					Parametro = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
					Parametro.Value = baja
					Parametro = .Parameters.Add("?sucursal_id", MySqlDbType.Int24, 5)
					Parametro.Value = sucursal_id
					Parametro = .Parameters.Add("?marca", MySqlDbType.String, 60)
					If marca = "" Then
						Parametro.Value = DBNull.Value
					Else
						Parametro.Value = marca
					End If
					Parametro = .Parameters.Add("?modelo", MySqlDbType.Int16, 3)
					Parametro.Value = modelo
					Parametro = .Parameters.Add("?baudios", MySqlDbType.Int24, 5)
					Parametro.Value = baudios
					Parametro = .Parameters.Add("?puerto", MySqlDbType.Int16, 3)
					Parametro.Value = puerto
					Parametro = .Parameters.Add("?pto_vta_id", MySqlDbType.Int16, 3)
					Parametro.Value = pto_vta_id


                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transac.Commit()

                End With
            Catch ex As Exception
                If _tran Is Nothing Then Transac.Rollback()
                ' Only the message of the original exception reaches the caller; its type and
                ' inner details are not passed on.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read from the command after the commit, so id is set only when the
            ' insert succeeded. For example, a new row given key 42 leaves id = 42 and returns 42.
            id = CInt(_Comando.LastInsertedId)
            Return CInt(_Comando.LastInsertedId)
        End Using
    End Function

	''' <summary>
	''' Rewrites every column of the row whose key equals id. It returns True on success and throws
	''' on any failure, so the result is never False; when no row matches, nothing changes and True
	''' is still returned.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter
        Dim Transac As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Transac = _Conexion.BeginTransaction() Else Transac = _tran
            _Comando.Transaction = Transac
            _Comando.Connection = _Conexion
            Try
				With _Comando
					.CommandText = "UPDATE fiscal SET nombre=?nombre,numero=?numero,baja=?baja," &
						"sucursal_id=?sucursal_id,marca=?marca,modelo=?modelo,baudios=?baudios," &
						"puerto=?puerto,pto_vta_id=?pto_vta_id WHERE id=?id"
					Parametro = .Parameters.Add("?id", MySqlDbType.Int16, 3)
					Parametro.Value = id
					Parametro = .Parameters.Add("?nombre", MySqlDbType.String, 80)
					If nombre = "" Then
						Parametro.Value = DBNull.Value
					Else
						Parametro.Value = nombre
					End If
					Parametro = .Parameters.Add("?numero", MySqlDbType.Int16, 3)
					Parametro.Value = numero
					Parametro = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
					Parametro.Value = baja
					Parametro = .Parameters.Add("?sucursal_id", MySqlDbType.Int24, 5)
					Parametro.Value = sucursal_id
					Parametro = .Parameters.Add("?marca", MySqlDbType.String, 60)
					If marca = "" Then
						Parametro.Value = DBNull.Value
					Else
						Parametro.Value = marca
					End If
					Parametro = .Parameters.Add("?modelo", MySqlDbType.Int16, 3)
					Parametro.Value = modelo
					Parametro = .Parameters.Add("?baudios", MySqlDbType.Int24, 5)
					Parametro.Value = baudios
					Parametro = .Parameters.Add("?puerto", MySqlDbType.Int16, 3)
					Parametro.Value = puerto
					Parametro = .Parameters.Add("?pto_vta_id", MySqlDbType.Int16, 3)
					Parametro.Value = pto_vta_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transac.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Transac.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

	''' <summary>
	''' Inserts the row, or updates every column except the key when a row with the same key already
	''' exists. With id = 0 the key is sent as NULL so the table generates one.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim Transac As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Transac = _Conexion.BeginTransaction() Else Transac = _tran
            _Comando.Transaction = Transac
            _Comando.Connection = _Conexion
            Try
                With _Comando
					.CommandText = "INSERT INTO fiscal (id,nombre,numero,baja,sucursal_id,marca,modelo," &
						"baudios,puerto,pto_vta_id) VALUES (?id,?nombre,?numero,?baja,?sucursal_id,?marca,?modelo,?baudios,?puerto,?pto_vta_id)" & vbNewLine &
						" ON DUPLICATE KEY UPDATE nombre=?nombre,numero=?numero,baja=?baja," &
						"sucursal_id=?sucursal_id,marca=?marca,modelo=?modelo,baudios=?baudios," &
						"puerto=?puerto,pto_vta_id=?pto_vta_id"
					Parametro = .Parameters.Add("?id", MySqlDbType.Int16, 3)
                    ' A zero id is treated as a new record rather than as key 0.
                    If id = 0 Then
                        Parametro.Value = DBNull.Value
                    Else
                        Parametro.Value = id
                    End If
					Parametro = .Parameters.Add("?nombre", MySqlDbType.String, 80)
					If nombre = "" Then
						Parametro.Value = DBNull.Value
					Else
						Parametro.Value = nombre
					End If
					Parametro = .Parameters.Add("?numero", MySqlDbType.Int16, 3)
					Parametro.Value = numero
					Parametro = .Parameters.Add("?baja", MySqlDbType.Bit, 1)
					Parametro.Value = baja
					Parametro = .Parameters.Add("?sucursal_id", MySqlDbType.Int24, 5)
					Parametro.Value = sucursal_id
					Parametro = .Parameters.Add("?marca", MySqlDbType.String, 60)
					If marca = "" Then
						Parametro.Value = DBNull.Value
					Else
						Parametro.Value = marca
					End If
					Parametro = .Parameters.Add("?modelo", MySqlDbType.Int16, 3)
					Parametro.Value = modelo
					Parametro = .Parameters.Add("?baudios", MySqlDbType.Int24, 5)
					Parametro.Value = baudios
					Parametro = .Parameters.Add("?puerto", MySqlDbType.Int16, 3)
					Parametro.Value = puerto
					Parametro = .Parameters.Add("?pto_vta_id", MySqlDbType.Int16, 3)
					Parametro.Value = pto_vta_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transac.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Transac.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id is only overwritten when a positive key is reported, so a result of 0 leaves
            ' the current id as it was.
            If _Comando.LastInsertedId > 0 Then id = CInt(_Comando.LastInsertedId)
            Return CInt(_Comando.LastInsertedId)
        End Using
    End Function

	''' <summary>
	''' Deletes by id only. As in the other writes, the method commits or rolls back only when it
	''' opened the transaction itself.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter
        Dim Transac As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Transac = _Conexion.BeginTransaction() Else Transac = _tran
            _Comando.Transaction = Transac
            _Comando.Connection = _Conexion
            Try
				With _Comando
					.CommandText = "DELETE FROM fiscal WHERE id=?id"
					Parametro = .Parameters.Add("?id", MySqlDbType.Int16, 3)
					Parametro.Value = id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transac.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then Transac.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region

    ''' <summary>
    ''' True only when brand, model, port and baud rate are all set. For example, marca "X", modelo
    ''' 1, puerto 2 and baudios 9600 give True, while baudios 0 gives False. And evaluates every
    ''' operand, so marca must not be Nothing; the constructor and CargarFila set it to at least "".
    ''' </summary>
    Public ReadOnly Property vEsFiscal() As Boolean
        Get
            Return marca.Length > 0 And modelo > 0 And puerto > 0 And baudios > 0
        End Get
    End Property

    ''' <summary>
    ''' Reads through Sucursal and Pto_vta, so it reflects the point of sale of pto_vta_id.
    ''' </summary>
    Public ReadOnly Property v_Sucursal() As String
        Get
            Return Sucursal.nombre
        End Get
    End Property
    ''' <summary>
    ''' Passes through Sucursal and Pto_vta, so it reflects the current pto_vta_id.
    ''' </summary>
    Public ReadOnly Property v_EmpresaSucursal() As String
        Get
            Return Sucursal.v_EmpresaSucursal
        End Get
    End Property
    Private _LotesAbiertos As List(Of fiscal_lote)
    Public Property LotesAbiertos As List(Of fiscal_lote)
        Get
            ' Loaded once through fiscal_lote.FillListAbierto with the current id and then cached;
            ' a later change of id does not reload it.
            If _LotesAbiertos Is Nothing Then
                _LotesAbiertos = New List(Of fiscal_lote)
                _LotesAbiertos = fiscal_lote.FillListAbierto(id)

            End If
            Return _LotesAbiertos
        End Get
        Set(value As List(Of fiscal_lote))
            ' Any assignment discards the cached list regardless of the value given, so the next
            ' read reloads it from FillListAbierto.
            _LotesAbiertos = Nothing
        End Set
    End Property

End Class

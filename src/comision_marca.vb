' Maps the comision_marca table, which links a commission to a brand through the pair comision_id
' and marca_id. Reads go through shared Fill functions that select CAMPOS under the alias c and
' convert rows with CargarLista and CargarFila, turning NULL keys into 0. Writes build their own
' SQL and share one transaction pattern: open the connection if it is closed, and start a local
' transaction only when none is passed. Only that local transaction is committed or rolled back,
' and failures are rethrown as a plain Exception carrying the message. Marca and Comision are
' looked up lazily in the in-memory lists of ClsEnumerados.
Imports MySql.Data.MySqlClient

Public Class comision_marca

    Private _comision_id As Integer

    Public Property comision_id() As Integer
        Get
            Return _comision_id
        End Get
        Set(Value As Integer)
            _comision_id = Value
        End Set
    End Property


    Private _marca_id As Integer

    Public Property marca_id() As Integer
        Get
            Return _marca_id
        End Get
        Set(Value As Integer)
            _marca_id = Value
        End Set
    End Property
    Private _EstadoFila As Char

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(Value As Char)
            _EstadoFila = Value
        End Set
    End Property


    ''' <summary>
    ''' Cached after the first read. An id of 0 or less, or one missing from lstMarca, leaves an
    ''' empty marca, so the getter never returns Nothing.
    ''' </summary>
    Private _Marca As marca
    Public Property Marca As marca
        Get
            If _Marca Is Nothing Then
                _Marca = New marca
                If marca_id > 0 Then
                    ' List.Find returns Nothing when no brand matches, and the check below then
                    ' keeps the empty instance.
                    Dim oMarca As marca = ClsEnumerados.Instancia.lstMarca.Find(Function(x) x.id = marca_id)
                    If Not oMarca Is Nothing Then
                        _Marca = oMarca
                    End If
                End If
            End If
            Return _Marca
        End Get
        Set(value As marca)
            _Marca = value
        End Set
    End Property

    Private _Comision As comision
    Public Property Comision As comision
        Get
            ' Same lookup rules as Marca, against lstComision. The cache is not refreshed if
            ' comision_id changes later.
            If _Comision Is Nothing Then
                _Comision = New comision
                If comision_id > 0 Then
                    Dim oComision As comision = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If Not oComision Is Nothing Then
                        _Comision = oComision
                    End If
                End If
            End If
            Return _Comision
        End Get
        Set(value As comision)
            _Comision = value
        End Set
    End Property

    ''' <summary>
    ''' Columns are qualified with the alias c used in every SELECT here, while CargarFila reads
    ''' them by their bare names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.comision_id,c.marca_id"
        End Get
    End Property

    Public Sub New()
        ' Both keys start at 0, which the lazy Marca and Comision properties treat as no
        ' reference.
        comision_id = 0
        marca_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the two keys and EstadoFila. The cached Marca and Comision are not copied, so
    ''' the clone resolves them again on its first read.
    ''' </summary>
    Public Function Clone() As comision_marca
        Dim NewObj As New comision_marca
        NewObj.comision_id = comision_id
        NewObj.marca_id = marca_id
        NewObj.EstadoFila = EstadoFila
        Return NewObj
    End Function

    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_marca)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_marca)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_marca c"
            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the caller's list. Because it is private, outside code loads rows only through
    ''' the Fill functions.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_marca))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New comision_marca
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_marca)
        ' A NULL key becomes 0, the same value the constructor uses, so the lazy properties return
        ' empty objects for it.
        If Fila.Item("comision_id") IsNot DBNull.Value Then
            O.comision_id = Fila.Item("comision_id")
        Else
            O.comision_id = 0
        End If
        If Fila.Item("marca_id") IsNot DBNull.Value Then
            O.marca_id = Fila.Item("marca_id")
        Else
            O.marca_id = 0
        End If
    End Sub

    ''' <summary>
    ''' The WHERE clause uses this object's current comision_id and marca_id, so both must be set
    ''' before the call. A matching row is loaded over them, and no match leaves the object as it
    ''' was.
    ''' </summary>
    Public Overloads Sub FillBycomision_marca(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_marca c WHERE comision_id=?comision_id AND marca_id=?marca_id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("comision_id", comision_id)
            Comando.Parameters.AddWithValue("marca_id", marca_id)

            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Returns every commission link of one brand. No match gives an empty list.
    ''' </summary>
    Public Shared Overloads Function FillListByMarca(marca_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_marca)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_marca)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_marca c" & vbCrLf &
                                    "WHERE marca_id=?marca_id"
            Comando.Parameters.AddWithValue("?marca_id", marca_id)

            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every brand link of one commission. No match gives an empty list.
    ''' </summary>
    Public Shared Overloads Function FillListByComision(comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_marca)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_marca)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_marca c" & vbCrLf &
                                    "WHERE  comision_id=?comision_id"
            Comando.Parameters.AddWithValue("?comision_id", comision_id)

            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Item As New MySqlParameter
        ' Using disposes only the command. A connection that is opened here stays open after the
        ' method returns.
        Using Comando As New MySqlCommand
            'Abre la conexion que viene por parametro
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            'Indica si comienza la transaccion
            Dim Transaccion As MySqlTransaction
            ' When a transaction is supplied, this method neither commits nor rolls it back. That
            ' stays with the caller who began it.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            With Comando
                .Transaction = Transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO comision_marca (comision_id,marca_id) VALUES " & _
                        "(?comision_id,?marca_id)"

                    .Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                    .Parameters.Add("?marca_id", MySqlDbType.UInt32, 10).Value = marca_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    'si la sentencia falla hace RollBack para que no se ejecute en la DB
                    If _tran Is Nothing Then Transaccion.Rollback()
                    ' The new Exception keeps only the message, so callers do not get the original
                    ' exception type or its inner details.
                    Throw New Exception(ex.Message)
                End Try


                ' Returns the LastInsertedId that the command reports after the insert has run
                ' and, when local, been committed.
                Return .LastInsertedId
            End With
        End Using
    End Function


    ''' <summary>
    ''' Runs under the same transaction rules as Insert and returns True whenever no exception
    ''' occurs, whatever number of rows is affected.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Item As New MySqlParameter
        Using Comando As New MySqlCommand
            'Abre la conexion que viene por parametro
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            'Indica si comienza la transaccion
            Dim Transaccion As MySqlTransaction
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            With Comando
                .Transaction = Transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE comision_marca SET comision_id=?comision_id, marca_id=?marca_id" &
 " WHERE comision_id=?comision_id AND marca_id=?marca_id"

                    .Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                    .Parameters.Add("?marca_id", MySqlDbType.UInt32, 10).Value = marca_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    'si la sentencia falla hace RollBack para que no se ejecute en la DB
                    If _tran Is Nothing Then Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
    End Function

    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Item As New MySqlParameter

        Using Comando As New MySqlCommand
            'Abre la conexion que viene por parametro
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            'Indica si comienza la transaccion
            Dim Transaccion As MySqlTransaction
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            With Comando
                .Transaction = Transaccion
                .Connection = _Conexion
                Try
                    ' ON DUPLICATE KEY UPDATE turns a key conflict into an update of marca_id
                    ' instead of an error, so the same call serves both new and existing pairs.
                    .CommandText = "INSERT INTO comision_marca (comision_id,marca_id) VALUES " & _
                        "(?comision_id,?marca_id)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE marca_id=VALUES(marca_id)"

                    .Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                    .Parameters.Add("?marca_id", MySqlDbType.UInt32, 10).Value = marca_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    'si la sentencia falla hace RollBack para que no se ejecute en la DB
                    If _tran Is Nothing Then Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' A positive LastInsertedId is written into comision_id, and the same value is
                ' returned. Otherwise both keys are left as they were.
                If .LastInsertedId > 0 Then
                    comision_id = .LastInsertedId
                End If

                Return .LastInsertedId
            End With
        End Using
    End Function


    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Item As New MySqlParameter
        Using Comando As New MySqlCommand
            'Abre la conexion que viene por parametro
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            'Indica si comienza la transaccion
            Dim Transaccion As MySqlTransaction
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            With Comando
                .Transaction = Transaccion
                .Connection = _Conexion
                Try
                    ' Deletes the row matching both keys. The method returns True when no
                    ' exception occurs, even if no row matched.
                    .CommandText = "DELETE FROM comision_marca WHERE comision_id=?comision_id AND marca_id=?marca_id"

                    .Parameters.Add("?comision_id", MySqlDbType.UInt16, 3).Value = comision_id
                    .Parameters.Add("?marca_id", MySqlDbType.UInt32, 10).Value = marca_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    'si la sentencia falla hace RollBack para que no se ejecute en la DB
                    If _tran Is Nothing Then Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
    End Function

#Region "Funciones Adicionales"

    Public ReadOnly Property v_MarcaNombre As String
        Get
            ' Reads through the lazy Marca, so an unknown marca_id gives the descripcion of an
            ' empty marca.
            Return Marca.descripcion
        End Get
    End Property

#End Region


End Class

' Maps two MySQL tables to objects. The first is a link table that pairs a bank card id with a
' card promotion id. The second is a card merchant record tied to a card and a bank branch
' account. Each class builds a SELECT, fills a DataTable through MySqlDataAdapter and turns the
' rows into objects through CargarLista and CargarFila, while the single-record loaders fill the
' current instance in place. Related objects and lists are loaded lazily on first property access,
' from the database over the session connection or from the shared ClsEnumerados lists, and are
' then kept. The link class writes its own SQL and accepts an optional caller transaction, whereas
' the merchant class hands column lists, loading, cloning and writes to dbTABLAS, keyed by its
' table name.
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports Newtonsoft.Json

''' <summary>
''' Row of the tarjeta_banco_promocion link table; both ids are marked primary, so a row is
''' identified by the pair. EstadoFila and v_seleccionado live only in memory and are never read
''' from or written to the table.
''' </summary>
Public Class tarjeta_banco_promocion
    Private _tarjeta_banco_id As Integer
    Private _tarjeta_promocion_id As Integer
    Private _EstadoFila As Char
    ''' <summary>
    ''' Both keys start at 0, which the lazy getters and the loaders treat as having no related
    ''' record; EstadoFila keeps the default Char value.
    ''' </summary>
    Public Sub New()
        tarjeta_banco_id = 0
        tarjeta_promocion_id = 0
    End Sub
    ''' <summary>
    ''' Primary
    ''' </summary>
    Public Property tarjeta_banco_id() As Integer
        Get
            Return _tarjeta_banco_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_banco_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Primary
    ''' </summary>
    Public Property tarjeta_promocion_id() As Integer
        Get
            Return _tarjeta_promocion_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_promocion_id = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property
    Private _Tarjeta_promocion As tarjeta_promocion
    Public Property Tarjeta_promocion() As tarjeta_promocion
        Get
            ' First access creates an empty tarjeta_promocion and fills it only when the id is
            ' positive, using the session connection. The object is then cached, so changing
            ' tarjeta_promocion_id later does not reload it until this property is set to Nothing.
            If _Tarjeta_promocion Is Nothing Then
                _Tarjeta_promocion = New tarjeta_promocion
                If _tarjeta_promocion_id > 0 Then _Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_promocion
        End Get
        Set(ByVal value As tarjeta_promocion)
            Me._Tarjeta_promocion = value
        End Set
    End Property
    Private _Tarjeta_banco As tarjeta_banco
    Public Property Tarjeta_banco() As tarjeta_banco
        Get
            ' Same lazy rule as Tarjeta_promocion: an id of 0 or less yields a blank
            ' tarjeta_banco, and the cached object ignores later id changes.
            If _Tarjeta_banco Is Nothing Then
                _Tarjeta_banco = New tarjeta_banco
                If _tarjeta_banco_id > 0 Then _Tarjeta_banco.FillBytarjeta_banco(_tarjeta_banco_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_banco
        End Get
        Set(ByVal value As tarjeta_banco)
            Me._Tarjeta_banco = value
        End Set
    End Property

    ''' <summary>
    ''' Columns are prefixed with the alias t, so every SELECT built from this list must name the
    ''' table with alias t or the columns will not resolve.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.tarjeta_banco_id,t.tarjeta_promocion_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns every row of the table; an empty table gives an empty list, never Nothing.
    ''' MySqlDataAdapter.Fill opens a closed connection itself and restores its state afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_banco_promocion)
        Using _Command As New MySqlCommand
            Dim _Result As New List(Of tarjeta_banco_promocion)
            _Command.CommandText = "SELECT " & tarjeta_banco_promocion.CAMPOS & " FROM tarjeta_banco_promocion t"
            _Command.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, _Result)

            Return _Result
        End Using
    End Function

    ''' <summary>
    ''' Parameterised filter on tarjeta_promocion_id; for example, id 7 returns one object per bank
    ''' card linked to promotion 7, or an empty list when there are none.
    ''' </summary>
    Public Shared Function FillListByTarjeta_promocion(ByVal tarjeta_promocion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_banco_promocion)
        Using _Command As New MySqlCommand
            Dim _Result As New List(Of tarjeta_banco_promocion)
            _Command.CommandText = "SELECT " & tarjeta_banco_promocion.CAMPOS & " FROM " & "tarjeta_banco_promocion t" & vbCrLf
            _Command.CommandText += "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
            _Command.Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
            _Command.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, _Result)

            Return _Result
        End Using
    End Function

    ''' <summary>
    ''' Mirror of FillListByTarjeta_promocion filtered on the bank card id instead, giving one
    ''' object per promotion linked to that card.
    ''' </summary>
    Public Shared Function FillListByTarjeta_banco(ByVal tarjeta_banco_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_banco_promocion)
        Using _Command As New MySqlCommand
            Dim _Result As New List(Of tarjeta_banco_promocion)
            _Command.CommandText = "SELECT " & tarjeta_banco_promocion.CAMPOS & " FROM " & "tarjeta_banco_promocion t" & vbCrLf
            _Command.CommandText += "WHERE tarjeta_banco_id = ?tarjeta_banco_id"
            _Command.Parameters.AddWithValue("?tarjeta_banco_id", tarjeta_banco_id)
            _Command.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, _Result)

            Return _Result
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the caller's list without clearing it first, so reusing a
    ''' list across calls accumulates entries. The Count check only skips the loop when there are no
    ''' rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_banco_promocion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_banco_promocion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the two key columns and maps DBNull to 0, so a missing key reads the same as an unset
    ''' one; the DataRow values are converted implicitly to Integer.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_banco_promocion)

        If Not IsDBNull(Fila("tarjeta_banco_id")) Then
            O.tarjeta_banco_id = Fila("tarjeta_banco_id")
        Else
            O.tarjeta_banco_id = 0
        End If

        If Not IsDBNull(Fila("tarjeta_promocion_id")) Then
            O.tarjeta_promocion_id = Fila("tarjeta_promocion_id")
        Else
            O.tarjeta_promocion_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Filters on tarjeta_banco_id alone and copies only the first row the server returns into this
    ''' instance. When nothing matches, the current field values are left untouched.
    ''' </summary>
    Public Sub FillBytarjeta_banco_promocion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            _Command.CommandText = "SELECT " & tarjeta_banco_promocion.CAMPOS & " FROM " & "tarjeta_banco_promocion" & " t WHERE tarjeta_banco_id=?id"
            _Command.Connection = _Conexion
            _Command.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(_Command)
            Dim dt As New DataTable
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the two keys and EstadoFila into a new instance. v_seleccionado and the cached
    ''' related objects are not copied, so the clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_banco_promocion
        Dim Res As New tarjeta_banco_promocion
        Res.tarjeta_banco_id = Me.tarjeta_banco_id
        Res.tarjeta_promocion_id = Me.tarjeta_promocion_id
        Res.EstadoFila = Me.EstadoFila
        Return Res
    End Function

    ''' <summary>
    ''' Opens the connection if it is closed and leaves it open afterwards. Without a caller
    ''' transaction it starts its own and commits or rolls it back; with one, it only enlists the
    ''' command and leaves commit and rollback to the caller. Failures surface as a plain Exception
    ''' carrying the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Using _Command As New MySqlCommand
            Dim locTran As MySqlTransaction
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then locTran = _Conexion.BeginTransaction() Else locTran = _tran
                _Command.Transaction = locTran
                _Command.Connection = _Conexion
                Try
                    _Command.CommandText = "INSERT INTO tarjeta_banco_promocion (tarjeta_banco_id,tarjeta_promocion_id) VALUES (?tarjeta_banco_id,?tarjeta_promocion_id)"

                    _Command.Parameters.Add("?tarjeta_banco_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_banco_id
                    _Command.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_promocion_id
                    _Command.ExecuteNonQuery()
                    ' Commits only the transaction this method created itself.
                    If _tran Is Nothing Then locTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then locTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' A positive LastInsertedId from the driver replaces tarjeta_banco_id, and the
                ' same value, which may be 0, is what the method returns.
                If _Command.LastInsertedId > 0 Then
                    Me.tarjeta_banco_id = _Command.LastInsertedId
                End If
                Return _Command.LastInsertedId
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Uses the same connection and transaction rules as Insert and returns True whenever
    ''' ExecuteNonQuery does not throw, whatever the number of affected rows.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Using _Command As New MySqlCommand
            Dim locTran As MySqlTransaction
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then locTran = _Conexion.BeginTransaction() Else locTran = _tran
                _Command.Transaction = locTran
                _Command.Connection = _Conexion
                Try
                    _Command.CommandText = "UPDATE tarjeta_banco_promocion SET tarjeta_banco_id=?tarjeta_banco_id WHERE tarjeta_banco_id=?tarjeta_banco_id"

                    _Command.Parameters.Add("?tarjeta_banco_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_banco_id
                    _Command.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_promocion_id
                    _Command.ExecuteNonQuery()
                    If _tran Is Nothing Then locTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then locTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Uses the same transaction handling as Insert. The statement inserts the pair, or on a
    ''' duplicate key sets tarjeta_promocion_id from the parameter. The return value and
    ''' tarjeta_banco_id follow the same LastInsertedId rule as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Using _Command As New MySqlCommand
            Dim locTran As MySqlTransaction
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then locTran = _Conexion.BeginTransaction() Else locTran = _tran
                _Command.Transaction = locTran
                _Command.Connection = _Conexion
                Try
                    _Command.CommandText = "INSERT INTO tarjeta_banco_promocion (tarjeta_banco_id,tarjeta_promocion_id) VALUES (?tarjeta_banco_id,?tarjeta_promocion_id)" & vbCrLf
                    _Command.CommandText += " ON DUPLICATE KEY UPDATE tarjeta_promocion_id=?tarjeta_promocion_id"

                    _Command.Parameters.Add("?tarjeta_banco_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_banco_id
                    _Command.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_promocion_id
                    _Command.ExecuteNonQuery()
                    If _tran Is Nothing Then locTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then locTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                If _Command.LastInsertedId > 0 Then
                    Me.tarjeta_banco_id = _Command.LastInsertedId
                End If
                Return _Command.LastInsertedId
            Finally
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Removes the row that matches both keys of this instance. It returns True even when no row
    ''' matched and raises the wrapped exception on failure.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _param As New MySqlParameter

        Using _Command As New MySqlCommand
            Dim locTran As MySqlTransaction
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then locTran = _Conexion.BeginTransaction() Else locTran = _tran
                _Command.Transaction = locTran
                _Command.Connection = _Conexion
                Try
                    _Command.CommandText = "DELETE FROM tarjeta_banco_promocion WHERE tarjeta_banco_id=?tarjeta_banco_id AND tarjeta_promocion_id=?tarjeta_promocion_id"

                    _Command.Parameters.Add("?tarjeta_banco_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_banco_id
                    _Command.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = Me.tarjeta_promocion_id
                    _Command.ExecuteNonQuery()
                    If _tran Is Nothing Then locTran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then locTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function


    ''' <summary>
    ''' In-memory flag only; it is neither stored in the table nor copied by Clone.
    ''' </summary>
    Private _v_seleccionado As Boolean
    Public Property v_seleccionado() As Boolean
        Get
            Return _v_seleccionado
        End Get
        Set(ByVal Value As Boolean)
            _v_seleccionado = Value
        End Set
    End Property

End Class

''' <summary>
''' Merchant record for a card. All database mapping goes through dbTABLAS, keyed by the name that
''' tabla returns, so column lists, the alias and field loading come from that helper rather than
''' from code in this class.
''' </summary>
Public Class tarjeta_comercio

#Region "DB mapping"

    Private _id As Integer
    Private _nro_comercio As String
    Private _tarjeta_id As Integer
    Private _banco_sucursal_cuenta_id As Integer
    Private _EstadoFila As Char

    ''' <summary>
    ''' Table name passed to every dbTABLAS call, so changing it changes which metadata and SQL the
    ''' whole class uses.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Dim mytabla As String = "tarjeta_comercio"
            Return mytabla
        End Get
    End Property
    ''' <summary>
    ''' Written after the table name in every FROM clause here, where SQL treats it as the table
    ''' alias.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Forwards both optional nullable filters unchanged to dbTABLAS.misColumnas, together with a
    ''' fixed True as the fourth argument.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' PrimaryAuto
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property nro_comercio() As String
        Get
            Return _nro_comercio
        End Get
        Set(ByVal Value As String)
            _nro_comercio = Value
        End Set
    End Property
    Public Property tarjeta_id() As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_id = Value
        End Set
    End Property
    Public Property banco_sucursal_cuenta_id() As Integer
        Get
            Return _banco_sucursal_cuenta_id
        End Get
        Set(ByVal Value As Integer)
            _banco_sucursal_cuenta_id = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property
    Private _Tarjeta As tarjeta
    Public Property Tarjeta() As tarjeta
        Get
            ' Loaded lazily from the database through the session connection, and only when
            ' tarjeta_id is positive. Otherwise a blank tarjeta is cached and returned.
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If _tarjeta_id > 0 Then _Tarjeta.FillBytarjeta(_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta
        End Get
        Set(ByVal value As tarjeta)
            Me._Tarjeta = value
        End Set
    End Property
	Private _BancoSucursalCuenta As banco_sucursal_cuenta
    Public Property BancoSucursalCuenta() As banco_sucursal_cuenta
        Get
            ' Looks the account up in the shared ClsEnumerados list instead of the database. When
            ' the id is 0 or is not found, a blank banco_sucursal_cuenta is cached, so the getter
            ' never returns Nothing and later id changes are not picked up.
            If _BancoSucursalCuenta Is Nothing Then
                _BancoSucursalCuenta = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_id > 0 Then
                    Dim O As banco_sucursal_cuenta = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = banco_sucursal_cuenta_id)
                    If O IsNot Nothing Then _BancoSucursalCuenta = O
                End If
            End If
            Return _BancoSucursalCuenta
        End Get
        Set(ByVal value As banco_sucursal_cuenta)
            Me._BancoSucursalCuenta = value
        End Set
    End Property
    Private _lst_TarjetacomercioPosnet As List(Of tarjeta_comercio_posnet)
    Public Property lst_TarjetacomercioPosnet() As List(Of tarjeta_comercio_posnet)
        Get
            ' FindAll builds a new list holding the shared cached entries whose
            ' tarjeta_comercio_id equals id at first access. Later changes to id are not reflected
            ' until the property is set to Nothing.
            If _lst_TarjetacomercioPosnet Is Nothing Then
                _lst_TarjetacomercioPosnet = ClsEnumerados.Instancia.lst_tarjeta_comercio_posnet.FindAll(Function(x) x.tarjeta_comercio_id = id)

            End If
            Return _lst_TarjetacomercioPosnet
        End Get
        Set(value As List(Of tarjeta_comercio_posnet))
            _lst_TarjetacomercioPosnet = value
        End Set
    End Property
    Private _lst_TarjetaPromocionComercio As List(Of tarjeta_promocion_comercio)
    Public Property lst_TarjetaPromocionComercio() As List(Of tarjeta_promocion_comercio)
        Get
            ' Queries the database on first access through the session connection, filtered by the
            ' current id; with id 0 it caches whatever rows match 0.
            If _lst_TarjetaPromocionComercio Is Nothing Then
                _lst_TarjetaPromocionComercio = tarjeta_promocion_comercio.FillListByTarjeta_comercio(id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _lst_TarjetaPromocionComercio
        End Get
        Set(value As List(Of tarjeta_promocion_comercio))
            _lst_TarjetaPromocionComercio = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Passes the new instance and the table name to dbTABLAS.Nuevo, so any per-table
    ''' initialisation happens there rather than in this constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' Builds the SELECT from the dbTABLAS column list and alias and returns one object per row, or
    ''' an empty list when the table has no rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio)
        Using _Command As New MySqlCommand
            Dim _Result As New List(Of tarjeta_comercio)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, _Result)
            End With

            Return _Result
        End Using
    End Function

    ''' <summary>
    ''' Same as FillList but restricted by a parameterised tarjeta_id, giving every merchant record
    ''' of one card.
    ''' </summary>
    Public Shared Function FillListByTarjeta(ByVal tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_comercio)
        Using _Command As New MySqlCommand
            Dim _Result As New List(Of tarjeta_comercio)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, _Result)
            End With
            Return _Result
        End Using
    End Function

    ''' <summary>
    ''' Appends to the caller's list without clearing it, in the same way as the link class.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_comercio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_comercio
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Field-by-field loading, including any DBNull handling, is left to dbTABLAS.CargarFila for
    ''' this table.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_comercio)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the row whose id matches into this instance. When no row matches, the instance keeps
    ''' the values it already had.
    ''' </summary>
    Public Sub FillBytarjeta_comercio(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE id=?id"

                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#Region "Instancias"
    ''' <summary>
    ''' Copying is done by dbTABLAS.Clone into a fresh instance that has already gone through
    ''' dbTABLAS.Nuevo in its constructor.
    ''' </summary>
    Public Function Clone() As tarjeta_comercio
        Dim Res As New tarjeta_comercio
        dbTABLAS.Clone(Me, tabla, Res)
        Return Res
    End Function
#End Region

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS.Insert overwrites id unconditionally, so a 0 from the
        ' helper clears the existing key.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Only a positive result replaces id. For example, res 42 sets id to 42, while res 0 keeps the
    ''' existing id and returns it, so callers always get the current key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If res > 0 Then Me.id = res
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Dim _v_seleccionado As Boolean
    Public Property v_seleccionado() As Boolean
        Get
            Return _v_seleccionado
        End Get
        Set(ByVal Value As Boolean)
            _v_seleccionado = Value
        End Set
    End Property

	''' <summary>
	''' Joins the Posnet descriptions with ", " and adds a separator only once the text so far is
	''' non-blank. Descriptions "A" and "B" give "A, B", while a blank first description followed by
	''' "B" gives just "B".
	''' </summary>
	Public ReadOnly Property v_Posnets() As String
        Get
            Dim strRes As String = ""
            For Each tcp In lst_TarjetacomercioPosnet
                If strRes.Trim.Length > 0 Then strRes += ", "
                strRes += tcp.Posnet.descripcion
            Next
            Return strRes
        End Get
    End Property
	''' <summary>
	''' Returns an empty string for an id of 0 or less without touching BancoSucursalCuenta.
	''' Otherwise it returns the looked-up account's v_Descripcion, which comes from the blank
	''' object when the id is not in the shared list.
	''' </summary>
	Public ReadOnly Property vBancoSucursalCuenta() As String
        Get
            Dim strRes As String
            If banco_sucursal_cuenta_id > 0 Then
                strRes = BancoSucursalCuenta.v_Descripcion
            Else
                strRes = ""
            End If
            Return strRes
        End Get
    End Property
End Class

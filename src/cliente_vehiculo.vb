' Maps rows of the cliente_vehiculo table, which links a client id to a vehicle id with an alta
' and a baja date, to objects and back over MySQL. Reads go through FillBycliente_vehiculo and the
' shared FillList variants: each selects CAMPOS into a DataTable and hands every row to
' CargarFila. Writes go through Insert, Update, InsertUpdate and Delete, which share one
' connection and transaction pattern. The date 1900-01-01 00:00:00 is the "no value" marker for
' alta and baja: NULL columns are read as that date, and a baja holding it is written as NULL. The
' related client, vehicle and order list load lazily on first access through the session
' connection and stay cached on the instance.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos
Public Class cliente_vehiculo

    Public Property id As Integer
    Public Property vehiculo_id As Integer
    Public Property cliente_id As Integer
    Public Property alta As Date
    Public Property baja As Date


    ''' <summary>
    ''' Cache for the Vehiculo property; it stays Nothing until the first read or an explicit set.
    ''' </summary>
    Dim _Vehiculo As vehiculo
    ''' <summary>
    ''' Dato no persistente.
    ''' </summary>
    Property Vehiculo As vehiculo
        Get
            ' The vehicle is loaded once. Later changes to vehiculo_id do not refresh a cached
            ' vehiculo unless the property is set again, for example to Nothing. With vehiculo_id
            ' 0 an empty vehiculo is returned and no query runs. The lookup uses the session
            ' connection, not any connection passed to this object's methods.
            If _Vehiculo Is Nothing Then
                _Vehiculo = New vehiculo
                If _vehiculo_id > 0 Then _Vehiculo.FillByvehiculo(_vehiculo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Vehiculo
        End Get
        Set(value As vehiculo)
            _Vehiculo = value
        End Set
    End Property

    Dim _Cliente As cliente
    ''' <summary>
    ''' Dato no persistente.
    ''' </summary>
    Property Cliente As cliente
        Get
            ' Same lazy, cached load as Vehiculo, keyed on cliente_id; with cliente_id 0 an empty
            ' cliente is returned without a query.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _cliente_id > 0 Then _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias c, so every SELECT built from this list must alias the table
    ''' as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.vehiculo_id,c.cliente_id,c.alta,c.baja"
        End Get
    End Property

    ''' <summary>
    ''' Zero ids and the 1900-01-01 date mark a new, unsaved link; the write methods send a baja
    ''' with that value as NULL.
    ''' </summary>
    Sub New()
        id = 0
        vehiculo_id = 0
        cliente_id = 0
        alta = "1900-01-01 00:00:00"
        baja = "1900-01-01 00:00:00"

    End Sub

    ''' <summary>
    ''' Copies the stored columns and EstadoFila only. The cached Vehiculo, Cliente and order list
    ''' are not carried over, so the copy loads them again on first access.
    ''' </summary>
    Public Function Clone() As cliente_vehiculo
        Dim x As New cliente_vehiculo
        x.id = id
        x.vehiculo_id = vehiculo_id
        x.cliente_id = cliente_id
        x.alta = alta
        x.baja = baja

        x.EstadoFila = EstadoFila
        Return x
    End Function

    ''' <summary>
    ''' Rellena una lista de cliente_vehiculo a partir de un DataTable.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_vehiculo))
        ' An empty table leaves Lista untouched; rows are appended, so items already in Lista are
        ' kept.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim itm As New cliente_vehiculo
                CargarFila(Fila, itm)
                Lista.Add(itm)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rellena la propiedades de un objeto cliente_vehiculo desde un DataRow.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_vehiculo)

        ' Assigning Nothing to an Integer gives 0 in VB, so a NULL id, vehiculo_id or cliente_id
        ' reads back as 0, the same value the constructor uses.
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = Nothing

        End If
        If Fila.Item("vehiculo_id") IsNot DBNull.Value Then
            O.vehiculo_id = Fila.Item("vehiculo_id")
        Else
            O.vehiculo_id = Nothing

        End If
        If Fila.Item("cliente_id") IsNot DBNull.Value Then
            O.cliente_id = Fila.Item("cliente_id")
        Else
            O.cliente_id = Nothing

        End If
        ' Dates go through ToString and then Date.Parse, so both steps follow the current culture.
        ' A NULL date becomes the 1900-01-01 marker, the same value the write methods turn back
        ' into NULL for baja.
        If Fila.Item("alta") IsNot DBNull.Value Then
            O.alta = Date.Parse(Fila.Item("alta").ToString)
        Else
            O.alta = "1900-01-01 00:00:00"
        End If
        If Fila.Item("baja") IsNot DBNull.Value Then
            O.baja = Date.Parse(Fila.Item("baja").ToString)
        Else
            O.baja = "1900-01-01 00:00:00"
        End If
    End Sub

    ''' <summary>
    ''' Busca una cliente_vehiculo por el campo id.
    ''' </summary>
    Public Sub FillBycliente_vehiculo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmm As New MySqlCommand
            ' Only the first matching row is loaded. If none matches, the object keeps its current
            ' values, and nothing tells the caller the lookup missed.
            cmm.CommandText = "SELECT " + CAMPOS + " FROM cliente_vehiculo c WHERE id=?id"
            cmm.Connection = _Conexion
            cmm.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)

        End Using
    End Sub
    ''' <summary>
    ''' Inserta un nuevo cliente_vehiculo en la base de datos.
    ''' </summary>
    ''' <returns>Id asignado</returns>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using cmm As New MySqlCommand
            ' The connection is opened when needed but never closed here; the caller keeps
            ' ownership of it.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            ' Without a passed transaction, the method starts, commits or rolls back its own. With
            ' one passed, it only enlists the command and leaves commit and rollback to the
            ' caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmm.Transaction = tran
            cmm.Connection = _Conexion

            Try

                ' alta is never taken from the object: the server's NOW() is stored, and the
                ' object's alta is not updated to match.
                cmm.CommandText = "INSERT INTO cliente_vehiculo (vehiculo_id,cliente_id,alta,baja) VALUES (?vehiculo_id,?cliente_id,NOW(),?baja)"

                param = cmm.Parameters.Add("?vehiculo_id", MySqlDbType.UInt32, 10)
                param.Value = vehiculo_id
                param = cmm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = cliente_id

                param = cmm.Parameters.Add("?baja", MySqlDbType.DateTime, 0)
                ' The string is converted to Date for the comparison. A baja left at the
                ' constructor's value is sent as NULL, while any real date is sent as is.
                If baja = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = baja

                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The caller receives a plain Exception carrying only the original message; the
                ' original exception type and stack trace are not kept.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit and written back to id, so a later Update or
            ' Delete on this object targets the new row.
            id = cmm.LastInsertedId
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Actualiza los datos de la cliente_vehiculo en la Base de Datos.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmm.Transaction = tran
            cmm.Connection = _Conexion

            Try

                ' Unlike Insert, alta is written from the object, so the 1900-01-01 marker is
                ' stored as a real date if alta was never filled.
                cmm.CommandText = "UPDATE cliente_vehiculo SET vehiculo_id=?vehiculo_id,cliente_id=?cliente_id,alta=?alta,baja=?baja WHERE id=?id"

                param = cmm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = id
                param = cmm.Parameters.Add("?vehiculo_id", MySqlDbType.UInt32, 10)
                param.Value = vehiculo_id
                param = cmm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = cliente_id
                param = cmm.Parameters.Add("?alta", MySqlDbType.DateTime, 0)
                param.Value = alta

                param = cmm.Parameters.Add("?baja", MySqlDbType.DateTime, 0)
                If baja = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = baja


                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' True is returned whenever no exception is raised, including when no row has this id.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserta o actualiza un(a) cliente_vehiculo en la base de datos.
    ''' </summary>
    ''' <returns>Id asignado</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using cmm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmm.Transaction = tran
            cmm.Connection = _Conexion

            Try

                ' With id 0, the id is sent as NULL, the server assigns one, and the row is
                ' inserted with alta set to NOW(). With an existing id, the duplicate key turns
                ' the statement into an update in which alta comes from the object instead.
                cmm.CommandText = "INSERT INTO cliente_vehiculo (id,vehiculo_id,cliente_id,alta,baja) VALUES (?id,?vehiculo_id,?cliente_id,NOW(),?baja)
 ON DUPLICATE KEY UPDATE vehiculo_id=?vehiculo_id,cliente_id=?cliente_id,alta=?alta,baja=?baja"

                param = cmm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then param.Value = DBNull.Value Else param.Value = id
                param = cmm.Parameters.Add("?vehiculo_id", MySqlDbType.UInt32, 10)
                param.Value = vehiculo_id
                param = cmm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
                param.Value = cliente_id
                param = cmm.Parameters.Add("?alta", MySqlDbType.DateTime, 0)
                param.Value = alta

                param = cmm.Parameters.Add("?baja", MySqlDbType.DateTime, 0)
                If baja = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = baja


                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is adopted only when positive; otherwise the current id is kept and
            ' returned.
            If (cmm.LastInsertedId > 0) Then id = cmm.LastInsertedId
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Borra la cliente_vehiculo de la base de datos.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmm.Transaction = tran
            cmm.Connection = _Conexion

            Try
                ' Removes the row outright, unlike the logical baja that vDadoDeBaja reports.
                cmm.CommandText = "DELETE FROM cliente_vehiculo WHERE id=?id"

                param = cmm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = id
                cmm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Trae los datos de la tabla "cliente_vehiculo".
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_vehiculo)
        Using cmm As New MySqlCommand
            Dim lista As New List(Of cliente_vehiculo)
            ' No filter, so every link is returned, including those that have a baja date.
            cmm.CommandText = "SELECT " + CAMPOS + " FROM cliente_vehiculo c"
            cmm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
    Public Shared Function FillListByVehiculo(vehiculo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_vehiculo)
        Using cmm As New MySqlCommand
            Dim lista As New List(Of cliente_vehiculo)
            ' The literal ends in a line break, which separates the table alias from the WHERE
            ' clause appended next.
            cmm.CommandText = "SELECT " + CAMPOS + " FROM cliente_vehiculo c
"
            cmm.CommandText &= "WHERE vehiculo_id = ?vehiculo_id"
            cmm.Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
            cmm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_vehiculo)
        Using cmm As New MySqlCommand
            Dim lista As New List(Of cliente_vehiculo)
            cmm.CommandText = "SELECT " + CAMPOS + " FROM cliente_vehiculo c
"
            ' Same query shape as FillListByVehiculo, filtered on cliente_id; links with a baja
            ' date are included.
            cmm.CommandText &= "WHERE cliente_id = ?cliente_id"
            cmm.Parameters.AddWithValue("?cliente_id", cliente_id)
            cmm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

#Region "Datos relacionados"
    ''' <summary>
    ''' Cache for vLstOrdenes; Nothing means the list has not been loaded yet.
    ''' </summary>
    Dim _v_lstOrdenes As List(Of orden)
    Property vLstOrdenes() As List(Of orden)
        Get
            If _v_lstOrdenes Is Nothing Then
                _v_lstOrdenes = New List(Of orden)
                ' Both ids must be positive, or the list stays empty. Orders are fetched for the
                ' vehicle and then narrowed in memory to this client. For example, vehicle 7 with
                ' orders for clients 3 and 5 yields only client 3's orders when cliente_id is 3.
                If cliente_id > 0 AndAlso vehiculo_id > 0 Then
                    _v_lstOrdenes = orden.FillListByVehiculo(vehiculo_id, ClsVariablesSesion.Instancia.getConn, Nothing, Nothing, False)
                    _v_lstOrdenes = _v_lstOrdenes.FindAll(Function(x) x.cliente_id = cliente_id)
                End If
            End If
            Return _v_lstOrdenes
        End Get
        Set(value As List(Of orden))
            _v_lstOrdenes = value
        End Set
    End Property

#End Region

#Region "Propiedades extendidas"
    ''' <summary>
    ''' Copied by Clone but never read or written by the database methods of this class.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Indica que el registro ha sido dado de baja.
    ''' </summary>
    ''' <value>
    ''' Si devuelve True, la baja en la BD es lógica.
    ''' </value>
    Public ReadOnly Property vDadoDeBaja As Boolean
        Get
            ' The link counts as dropped whenever baja differs from the default that dbCOLUMNS
            ' gives for the Date type.
            If baja = dbCOLUMNS.getDefaultValue(baja.GetType) Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' DNI predeterminado de este cliente.
    ''' </summary>
    Public ReadOnly Property vDNI() As String

        Get
            ' Reading this triggers the lazy Cliente load, which runs a database query on first
            ' use.
            Return Cliente.nro_documento
        End Get

    End Property

    Public ReadOnly Property vAyN As String
        Get
            Return Cliente.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_FirstTelefonoPredeterminado As String
        Get
            Dim tel As String = ""
            ' A default phone is preferred. It is formatted with its area code in parentheses
            ' unless that code is empty or "0": cod_area "11" with numero "4555" gives "(11)
            ' 4555", while cod_area "0" gives "4555". Without a default phone, the client's
            ' v_FirstTelefono is returned.
            If Cliente.lstTelefono.Where(Function(x) x.vAdicPredeterminado).Count <> 0 Then
                Dim t = Cliente.lstTelefono.Where(Function(x) x.vAdicPredeterminado).First
                If t.cod_area.Length > 0 And t.cod_area <> "0" Then
                    tel &= "(" & t.cod_area & ") " & t.numero
                Else
                    tel &= t.numero
                End If
            Else
                tel = Cliente.v_FirstTelefono
            End If
            Return tel
        End Get
    End Property
    ''' <summary>
    ''' Si ha sido dado de BAJA, muestra la fecha de baja. Sino, muestra que esta "Activo". 
    ''' </summary>
    Public ReadOnly Property vBaja As String
        Get
            ' The date is shown in the current culture's short date format.
            If vDadoDeBaja Then
                Return baja.ToShortDateString
            Else
                Return "Activo"
            End If
        End Get
    End Property
    Public ReadOnly Property vTieneOrdenPendiente As Boolean
        Get
            ' An order counts as pending when its fecha_trabajo equals cDefaultDateTime(). The
            ' first read loads and caches the order list.
            If vLstOrdenes.Exists(Function(x) x.fecha_trabajo = cDefaultDateTime()) Then
                Return True
            End If
            Return False
        End Get
    End Property
#End Region

End Class

Imports System.Data
Imports MySql.Data.MySqlClient


''' <summary>
''' Holds one row of the punto table. Each row is tied to an entity through entidad_id.
''' </summary>
Public Class puntoMarketing
    'Se define una propiedad para cada campo de la tabla
    Private _descripcion As String

    Public Property id As Integer
    Public Property fechahora As DateTime
    Public Property descripcion As String
        Get
            ' Reads are trimmed while the stored value is kept as it was set, so Insert and Update
            ' write the trimmed text. Setting Nothing makes this getter throw.
            Return _descripcion.Trim()
        End Get
        Set(value As String)
            _descripcion = value
        End Set
    End Property
    Public Property lst_Punto As Integer
    Public Property entidad_id As Integer
    'EstadoFila determina que se actualizara en la tabla de la base de datos
    Public Property EstadoFila As Char
    'Constructor, se inicializana las propiedades según el valor de su campo en la tabla
    Public Sub New()
        id = 0
        fechahora = "1900-01-01 00:00:00"
        ' Starting with an empty string keeps the getter from failing on a new object.
        descripcion = ""
        lst_Punto = 0
        entidad_id = 0
    End Sub

    'Funcion para devolver el contenido de la tabla punto
    Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT id,fechahora,descripcion,lst_Punto,cliente_id FROM punto"
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    'Funcion que retorna una lista de objetos, la caul contiene la información de todos registro de la tabla punto
    Public Shared Function FillListByCliente(IdCliente As Integer, ByRef _Conexion As MySqlConnection) As List(Of puntoMarketing)

        Using cmd As New MySqlCommand
            Dim lst As New List(Of puntoMarketing)
            With cmd
                ' Only rows of the given entity are returned. No match gives an empty list.
                .CommandText = "SELECT id,fechahora,descripcion,lst_Punto,entidad_id FROM punto where entidad_id = ?entidad_id "
                .Connection = _Conexion
                .Parameters.AddWithValue("entidad_id", IdCliente)
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each rw As DataRow In dt.Rows
                Dim obj As New puntoMarketing

                If rw.Item("id") IsNot DBNull.Value Then obj.id = rw.Item("id")
                ' The value goes through its text form and back, so it is parsed again under the
                ' current culture and fractions of a second are lost. FillBypunto assigns it
                ' directly instead.
                If rw.Item("fechahora") IsNot DBNull.Value Then obj.fechahora = rw.Item("fechahora").ToString
                If rw.Item("descripcion") IsNot DBNull.Value Then obj.descripcion = rw.Item("descripcion")
                If rw.Item("lst_Punto") IsNot DBNull.Value Then obj.lst_Punto = rw.Item("lst_Punto")
                If rw.Item("entidad_id") IsNot DBNull.Value Then obj.entidad_id = rw.Item("entidad_id")
                lst.Add(obj)
            Next
            Return lst

        End Using

    End Function

    'Funcion que extrae un registro de la tabla punto a partir de su ID
    Public Sub FillBypunto(ID As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT id,fechahora,descripcion,lst_Punto,entidad_id  FROM punto WHERE id=?id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", ID)
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' With no row for this ID, Rows(0) throws before any property is touched. A NULL
            ' column leaves that property as it was before the call.
            Dim rw As DataRow = dt.Rows(0)
            If rw.Item("id") IsNot DBNull.Value Then Me.id = rw.Item("id")
            If rw.Item("fechahora") IsNot DBNull.Value Then fechahora = rw.Item("fechahora")
            If rw.Item("descripcion") IsNot DBNull.Value Then descripcion = rw.Item("descripcion")
            If rw.Item("lst_Punto") IsNot DBNull.Value Then lst_Punto = rw.Item("lst_Punto")
            If rw.Item("entidad_id") IsNot DBNull.Value Then entidad_id = rw.Item("entidad_id")

        End Using
    End Sub

    'Funcion que inserta un registro en la tabla punto
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        'Una instancia de la clase MySqlCommand y de la clase MySqlParameter
        Dim cmd As New MySqlCommand
        Dim prm As New MySqlParameter

        ' BeginTransaction needs an open connection, so the connection is opened first and left
        ' open for the caller.
        If _Conexion.State <> ConnectionState.Open Then
            _Conexion.Open()
        End If

        Dim Transaction As MySqlTransaction

        'Se adjunta el comando a la transacción en curso
        If _tran Is Nothing Then
            Transaction = _Conexion.BeginTransaction
        Else
            Transaction = _tran
        End If

        cmd.Transaction = Transaction

        cmd.Connection = _Conexion

        Try

            cmd.CommandText = "INSERT INTO punto (fechahora,descripcion,lst_Punto,entidad_id ) VALUES (?fechahora,?descripcion,?lst_Punto,?entidad_id )"

            ' DateTime keeps the time of day, unlike the date-only columns written by
            ' promocion_cliente.
            prm = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
            prm.Value = fechahora

            prm = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
            prm.Value = descripcion

            prm = cmd.Parameters.Add("?lst_Punto", MySqlDbType.Int32, 11)
            prm.Value = lst_Punto

            prm = cmd.Parameters.Add("?entidad_id ", MySqlDbType.UInt32, 10)
            prm.Value = entidad_id


            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Transaction.Commit() 'A menos que la conexión sea externa confirmo la transacción
            'Retorno el id de la inserción
            Return cmd.LastInsertedId
        Catch ex As Exception
            If _tran Is Nothing Then Transaction.Rollback()
            ' The caller receives a plain Exception carrying only the message text of the original
            ' error.
            Throw New Exception(ex.Message)
        End Try

    End Function

    'Funcion que actualiza un registro en la tabla punto
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        'Una instancia de la clase MySqlCommand y de la clase MySqlParameter
        Dim cmd As New MySqlCommand
        Dim prm As New MySqlParameter

        If _Conexion.State <> ConnectionState.Open Then
            _Conexion.Open()
        End If

        Dim Transaction As MySqlTransaction

        'Se adjunta el comando a la transacción en curso
        If _tran Is Nothing Then
            Transaction = _Conexion.BeginTransaction
        Else
            Transaction = _tran
        End If

        cmd.Transaction = Transaction

        cmd.Connection = _Conexion

        Try

            cmd.CommandText = "UPDATE punto SET " & _
            " fechahora = ?fechahora," & _
            " descripcion = ?descripcion," & _
            " lst_Punto = ?lst_Punto," & _
            " entidad_id  = ?entidad_id  " & _
            " WHERE  id = ?id "

            prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
            prm.Value = id

            prm = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime)
            prm.Value = fechahora

            prm = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
            prm.Value = descripcion

            prm = cmd.Parameters.Add("?lst_Punto", MySqlDbType.Int32, 11)
            prm.Value = lst_Punto

            prm = cmd.Parameters.Add("?entidad_id ", MySqlDbType.UInt32, 10)
            prm.Value = entidad_id


            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Transaction.Commit()     'A menos que la conexión sea externa confirmo la transacción
            ' Returns True whenever the statement runs, even when no row has this id.
            Return True

        Catch ex As Exception
            If _tran Is Nothing Then Transaction.Rollback()
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class

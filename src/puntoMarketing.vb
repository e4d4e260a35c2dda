' Maps rows of the punto table to objects: each row is a timestamped description with a numeric
' lst_Punto value and an owning entidad_id. Reads either return the whole table raw, list the rows
' for one entidad_id, or load one row by id into the current instance. Insert and Update write the
' current properties. They commit or roll back only a transaction they began themselves, and
' otherwise leave the caller's transaction for the caller to finish.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class puntoMarketing
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property
    Private _descripcion As String
    Public Property descripcion() As String
        Get
            ' Trims on every read, so stored padding never reaches callers. The constructor seeds
            ' an empty string so that Trim has a value on a new object.
            Return _descripcion.Trim
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    Private _lst_Punto As Integer
    Public Property lst_Punto() As Integer
        Get
            Return _lst_Punto
        End Get
        Set(ByVal value As Integer)
            _lst_Punto = value
        End Set
    End Property
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Defaults stay in place for any column read back as NULL. fechahora starts at 1900-01-01
    ''' through implicit string-to-Date conversion.
    ''' </summary>
    Public Sub New()
        id = 0
        fechahora = "1900-01-01 00:00:00"
        descripcion = ""
        lst_Punto = 0
        entidad_id = 0
    End Sub
    ''' <summary>
    ''' Returns all punto rows unfiltered, regardless of the instance's values. Fill opens and
    ''' closes the connection when it is given a closed one.
    ''' </summary>
    Public Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
        Using command As New MySqlCommand
            command.CommandText = "SELECT id,fechahora,descripcion,lst_Punto,entidad_id FROM punto"
            command.Connection = _Conexion
            Dim sqlDa As New MySqlDataAdapter(command)
            Dim dtDatos As New DataTable
            sqlDa.Fill(dtDatos)
            Return dtDatos
        End Using
    End Function
    ''' <summary>
    ''' Filters on entidad_id using the IdCliente argument, so the client id is matched as the
    ''' owning entity. Returns an empty list when nothing matches, and a NULL column leaves that
    ''' property at its default.
    ''' </summary>
    Public Shared Function FillListByCliente(IdCliente As Integer, ByRef _Conexion As MySqlConnection) As List(Of puntoMarketing)
        Using command As New MySqlCommand
            Dim _Lista As New List(Of puntoMarketing)
            command.CommandText = "SELECT id,fechahora,descripcion,lst_Punto,entidad_id FROM punto where entidad_id = ?entidad_id "
            command.Connection = _Conexion
            command.Parameters.AddWithValue("entidad_id", IdCliente)
            Dim sqlDa As New MySqlDataAdapter(command)
            Dim dtDatos As New DataTable
            sqlDa.Fill(dtDatos)
            For Each _Row As DataRow In dtDatos.Rows
                Dim _temp As New puntoMarketing
                If _Row("id") IsNot DBNull.Value Then _temp.id = CType(_Row("id"), Integer)
                ' fechahora passes through ToString before conversion, so it is reparsed as text
                ' under the current culture. FillBypunto, by contrast, casts the stored Date
                ' directly.
                If _Row("fechahora") IsNot DBNull.Value Then _temp.fechahora = CType(_Row("fechahora").ToString, Date)
                If _Row("descripcion") IsNot DBNull.Value Then _temp.descripcion = CType(_Row("descripcion"), String)
                If _Row("lst_Punto") IsNot DBNull.Value Then _temp.lst_Punto = CType(_Row("lst_Punto"), Integer)
                If _Row("entidad_id") IsNot DBNull.Value Then _temp.entidad_id = CType(_Row("entidad_id"), Integer)
                _Lista.Add(_temp)
            Next
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' The ID parameter and the id property are the same name to Visual Basic, which ignores case.
    ''' Inside this method id means the argument, which is why the id assignment below uses Me.id to
    ''' reach the property.
    ''' </summary>
    Public Sub FillBypunto(ID As Integer, ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand
            command.CommandText = "SELECT id,fechahora,descripcion,lst_Punto,entidad_id  FROM punto WHERE id=?id LIMIT 1"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("id", ID)

            Dim sqlDa As New MySqlDataAdapter(command)
            Dim dtDatos As New DataTable
            sqlDa.Fill(dtDatos)
            ' Assumes the id exists: with no matching row the table is empty and Rows(0) throws.
            With dtDatos.Rows(0)
                If .Item("id") IsNot DBNull.Value Then Me.id = CType(.Item("id"), Integer)
                If .Item("fechahora") IsNot DBNull.Value Then fechahora = CType(.Item("fechahora"), Date)
                If .Item("descripcion") IsNot DBNull.Value Then descripcion = CType(.Item("descripcion"), String)
                If .Item("lst_Punto") IsNot DBNull.Value Then lst_Punto = CType(.Item("lst_Punto"), Integer)
                If .Item("entidad_id") IsNot DBNull.Value Then entidad_id = CType(.Item("entidad_id"), Integer)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts every property except the generated id, which is returned from LastInsertedId. The
    ''' trimmed descripcion is what gets stored, sent as VarChar sized 60.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim cmd As New MySqlCommand
        ' BeginTransaction requires an open connection, so a closed one is opened here and left
        ' open afterwards.
        If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
        Dim tran As MySqlTransaction
        If _tran Is Nothing Then
            tran = _Conexion.BeginTransaction()
        Else
            tran = _tran
        End If
        cmd.Transaction = tran
        cmd.Connection = _Conexion
        Try
            cmd.CommandText = "INSERT INTO punto (fechahora,descripcion,lst_Punto,entidad_id ) VALUES (?fechahora,?descripcion,?lst_Punto,?entidad_id )"
            cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime).Value = fechahora
            cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60).Value = descripcion
            cmd.Parameters.Add("?lst_Punto", MySqlDbType.Int32, 11).Value = lst_Punto
            cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = entidad_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then tran.Commit()
        Catch ex As Exception
            If _tran Is Nothing Then tran.Rollback()
            ' Only the message survives into the new Exception. The original type and inner
            ' details are dropped after any rollback of a transaction begun here.
            Throw New Exception(ex.Message)
        End Try
        Return cmd.LastInsertedId
    End Function

    ''' <summary>
    ''' Writes all non-key columns to the row matching the current id. Returns True whenever nothing
    ''' throws, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim cmd As New MySqlCommand
        If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
        Dim tran As MySqlTransaction
        If _tran Is Nothing Then
            tran = _Conexion.BeginTransaction()
        Else
            tran = _tran
        End If
        cmd.Transaction = tran
        cmd.Connection = _Conexion
        Try
            cmd.CommandText = "UPDATE punto SET  fechahora = ?fechahora, descripcion = ?descripcion, lst_Punto = ?lst_Punto, entidad_id  = ?entidad_id  " & _
            " WHERE  id = ?id "
            ' Unlike FillBypunto, no parameter shadows the property here, so id is the instance's
            ' own value.
            cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
            cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime).Value = fechahora
            cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60).Value = descripcion
            cmd.Parameters.Add("?lst_Punto", MySqlDbType.Int32, 11).Value = lst_Punto
            cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = entidad_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then tran.Commit()
        Catch ex As Exception
            If _tran Is Nothing Then tran.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return True
    End Function

End Class

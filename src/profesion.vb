' Maps rows of the MySQL table profesion to objects of this class and writes them back. FillList
' reads all rows into a DataTable, and CargarLista turns each row into an object through
' CargarFila, which FillByprofesion also reuses to load one row into the current instance. The
' date 1900-01-01 marks an absent fecha_celebracion: the constructor and CargarFila set it when
' there is no value, and Insert, Update and InsertUpdate send NULL in its place. Each write method
' opens the connection only if it is closed, and commits or rolls back only a transaction it began
' itself, leaving a caller's transaction for the caller to finish.
Imports MySql.Data.MySqlClient
Public Class profesion
    Private _id As Integer
    Private _profesion As String
    Private _fecha_celebracion As Date
    ''' <summary>
    ''' Only Clone reads or writes this field here; no query loads it and no write method sends it.
    ''' </summary>
    Private _EstadoFila As Char
    Private _lst_Cliente As List(Of cliente)
#Region "Propiedades"
    ''' <summary>
    ''' Returns the trimmed name, followed by the date in the culture's month/day pattern "m" unless
    ''' the date equals what dbCOLUMNS.getDefaultValue returns for Date; for example " Abogado "
    ''' with 27 June gives "Abogado June 27" under an en-US culture.
    ''' </summary>
    Public ReadOnly Property vProfesionFecha As String
        Get
            ' Trim fails if profesion is Nothing; the constructor and CargarFila always leave it
            ' non-null, so only a caller assigning Nothing can cause that.
            Dim Nombre As String = profesion.Trim
            If fecha_celebracion <> dbCOLUMNS.getDefaultValue(fecha_celebracion.GetType) Then
                Nombre &= " " & fecha_celebracion.ToString("m")
            End If
            Return Nombre

        End Get
    End Property
    Public Overloads Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Overloads Property profesion() As String
        Get
            Return _profesion
        End Get
        Set(ByVal value As String)
            _profesion = value
        End Set
    End Property
    Public Overloads Property fecha_celebracion() As Date
        Get
            Return _fecha_celebracion
        End Get
        Set(ByVal value As Date)
            _fecha_celebracion = value
        End Set
    End Property
    Public Overloads Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property lst_Cliente() As List(Of cliente)
        Get
            ' Created on first read, so the getter never returns Nothing, even after the setter
            ' was given Nothing; no method here fills or saves this list.
            If _lst_Cliente Is Nothing Then
                _lst_Cliente = New List(Of cliente)
            End If
            Return _lst_Cliente
        End Get
        Set(ByVal value As List(Of cliente))
            _lst_Cliente = value
        End Set
    End Property
    ''' <summary>
    ''' The columns carry the alias p, so every SELECT using this list must alias the table as p;
    ''' CargarFila reads them back by their unprefixed names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.profesion,p.fecha_celebracion"
        End Get
    End Property
#End Region
    Public Sub New()
        Me.id = 0
        Me.profesion = ""
        ' The string is converted to a Date; this midnight value is the "no date" marker the write
        ' methods compare against.
        Me.fecha_celebracion = "1900-01-01 00:00:00"
    End Sub

#Region "Fill"

    ''' <summary>
    ''' Returns an empty list when the table has no rows; the connection is not opened or closed by
    ''' this method itself.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of profesion)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of profesion)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM profesion p"
            _Comando.Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of profesion))
        ' Rows are appended, so anything already in Lista is kept; an empty table leaves it
        ' unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New profesion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each DBNull column gets the same default the constructor uses, so a loaded object with
    ''' missing data looks like a new one.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As profesion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Integer)
        Else
            O.id = 0
        End If

        If Fila("profesion") IsNot DBNull.Value Then
            O.profesion = CType(Fila("profesion"), String)
        Else
            O.profesion = ""
        End If

        If Fila("fecha_celebracion") IsNot DBNull.Value Then
            ' The value goes through its string form and back, so it must parse under the current
            ' culture.
            O.fecha_celebracion = Date.Parse(Fila("fecha_celebracion").ToString)
        Else
            O.fecha_celebracion = "1900-01-01 00:00:00"
        End If

    End Sub

    ''' <summary>
    ''' If no row has this Id, the instance keeps all its previous values rather than being reset.
    ''' </summary>
    Public Sub FillByprofesion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using _Comando As New MySqlCommand

            _Comando.CommandText = "SELECT " & CAMPOS & " FROM profesion p WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Adaptador.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Row As DataRow = Dt.Rows(0)
                CargarFila(Row, Me)
            End If

        End Using

    End Sub


#End Region

    ''' <summary>
    ''' Copies the four scalar fields only; the clone's lst_Cliente starts empty on first access
    ''' instead of sharing this list.
    ''' </summary>
    Public Function Clone() As profesion
        Dim o As New profesion
        o.id = Me.id
        o.profesion = Me.profesion
        o.fecha_celebracion = Me.fecha_celebracion
        o.EstadoFila = Me.EstadoFila
        Return o
    End Function

    ''' <summary>
    ''' The id is not sent, so the database assigns it; after success it is stored in Me.id and
    ''' returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using oComm As New MySqlCommand
            ' A connection opened here is not closed by this method.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oComm.Transaction = tran
            oComm.Connection = _Conexion
            Try
                oComm.CommandText = "INSERT INTO profesion (profesion,fecha_celebracion) VALUES (?profesion,?fecha_celebracion)"
                oParam = oComm.Parameters.Add("?profesion", MySqlDbType.VarChar, 50)
                oParam.Value = profesion
                oParam = oComm.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                ' The marker date becomes SQL NULL, so a stored NULL and an unset date stay
                ' interchangeable.
                If fecha_celebracion = "1900-01-01 00:00:00" Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = fecha_celebracion
                End If
                oComm.ExecuteNonQuery()
                ' Commits only a transaction this method began; with a caller's transaction
                ' nothing is final until the caller commits.
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception carrying only the original message, not the
                ' original exception type.
                Throw New Exception(ex.Message)
            End Try
            Me.id = oComm.LastInsertedId
            Return oComm.LastInsertedId

        End Using

    End Function

    ''' <summary>
    ''' Returns True after any run without an exception, including when no row has this id, since
    ''' the affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using oComm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oComm.Transaction = tran
            oComm.Connection = _Conexion
            Try
                oComm.CommandText = "UPDATE profesion SET profesion=?profesion,fecha_celebracion=?fecha_celebracion WHERE id=?id"
                oParam = oComm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                oParam.Value = id
                oParam = oComm.Parameters.Add("?profesion", MySqlDbType.VarChar, 50)
                oParam.Value = profesion
                oParam = oComm.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                If fecha_celebracion = "1900-01-01 00:00:00" Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = fecha_celebracion
                End If
                oComm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function

    ''' <summary>
    ''' With id 0 the key is sent as NULL so the database assigns one; with a non-zero id an
    ''' existing row under that key is updated in place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using oComm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oComm.Transaction = tran
            oComm.Connection = _Conexion
            Try
                oComm.CommandText = "INSERT INTO profesion (id,profesion,fecha_celebracion) VALUES (?id,?profesion,?fecha_celebracion)" & vbCrLf &
                " ON DUPLICATE KEY UPDATE profesion=?profesion,fecha_celebracion=?fecha_celebracion"
                oParam = oComm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = id
                End If
                oParam = oComm.Parameters.Add("?profesion", MySqlDbType.VarChar, 50)
                oParam.Value = profesion
                oParam = oComm.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                If fecha_celebracion = "1900-01-01 00:00:00" Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = fecha_celebracion
                End If
                oComm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Me.id changes only when LastInsertedId is positive; for example an insert yielding
            ' 15 sets id to 15, while a result of 0 keeps the current id, and that 0 is still what
            ' is returned.
            If oComm.LastInsertedId > 0 Then
                Me.id = oComm.LastInsertedId
            End If
            Return oComm.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Deletes by the current id and returns True even when no row matched; the object's own fields
    ''' are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using oComm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            oComm.Transaction = tran
            oComm.Connection = _Conexion
            Try
                oComm.CommandText = "DELETE FROM profesion WHERE id=?id"
                oComm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                oComm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function

End Class

' Maps rows of the libro_iva_linea table to objects and back over a MySqlConnection. Every read
' builds a SELECT from the shared CAMPOS column list and fills a DataTable through a
' MySqlDataAdapter. CargarLista then makes one object per row, and CargarFila copies each column,
' turning DB nulls into the same defaults the constructor sets. The four writes open the
' connection if needed and either join the caller's transaction or start, commit and roll back
' their own. The Usuario, Libro_diario and Libro_iva properties load their related object on first
' read from the stored id, through session-wide singletons.
Imports MySql.Data.MySqlClient
Public Class libro_iva_linea

''' <summary>
''' libro_diario_id is the column that Update, Delete and FillBylibro_iva_linea match on, so it acts
''' as the row key for every single-row operation here.
''' </summary>
Public Property libro_diario_id As Integer
Public Property fechahora As Date
Public Property conciliado As Boolean
Public Property excluir As Boolean
Public Property libro_iva_id As Integer
Public Property usuario_id As Integer

''' <summary>
''' EstadoFila lives only in memory. It is not in CAMPOS or in any SQL, and Clone is the only method
''' here that copies it.
''' </summary>
Dim _EstadoFila As Char
Public Property EstadoFila As Char
    Get
        Return _EstadoFila
    End Get
    Set(value As Char)
        _EstadoFila = value
    End Set
End Property
Private _Usuario As usuario
Public Property Usuario As usuario
Get
    ' The getter never returns Nothing. With usuario_id 0, or no match in the cached lst_Usuario,
    ' a blank usuario is kept instead. The result stays in _Usuario, so a later change to
    ' usuario_id is not picked up unless the property is first set to Nothing.
    If _Usuario Is Nothing Then
        _Usuario = New usuario
        If _usuario_id > 0 Then
            Dim W As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
            If W IsNot Nothing Then _Usuario = W
        End If
    End If
    Return _Usuario
End Get
Set(value As usuario)
    _Usuario = value
End Set
End Property

Private _Libro_diario As libro_diario
Public Property Libro_diario As libro_diario
Get
   ' Same lazy pattern as Usuario, but the first read runs a database query on the session
   ' connection through FillBylibro_diario. With id 0 it yields an empty libro_diario, and the
   ' object is cached afterwards.
   if _Libro_diario Is Nothing then
       _Libro_diario = new libro_diario
        If _libro_diario_id > 0 Then
            _Libro_diario.FillBylibro_diario(_libro_diario_id, ClsVariablesSesion.Instancia.getConn)
        End If
   end if
   return _Libro_diario
End Get
Set(value As libro_diario)
   _Libro_diario = value
End Set
End Property
Private _Libro_iva As libro_iva
Public Property Libro_iva As libro_iva
Get
   ' Lazy load of the parent libro_iva with FillBylibro_iva on the session connection. An id of 0
   ' leaves a blank object, and nothing is reloaded once _Libro_iva is set.
   if _Libro_iva Is Nothing then
       _Libro_iva = new libro_iva
        If _libro_iva_id > 0 Then
            _Libro_iva.FillBylibro_iva(_libro_iva_id, ClsVariablesSesion.Instancia.getConn)
        End If
   end if
   return _Libro_iva
End Get
Set(value As libro_iva)
   _Libro_iva = value
End Set
End Property


''' <summary>
''' Every column carries the alias l, so each SELECT built from CAMPOS must name the table as l.
''' This includes the JOIN queries, where libro_iva and libro_diario also have columns such as id.
''' </summary>
Public Shared ReadOnly Property CAMPOS As String
    Get
        Return "l.libro_diario_id,l.fechahora,l.conciliado,l.excluir,l.libro_iva_id,l.usuario_id"
    End Get
End Property

Public Sub New()
    
libro_diario_id = 0
' 1900-01-01 serves as the empty date; CargarFila uses the same value when fechahora is NULL, so
' both paths give identical objects.
fechahora = CDate("1900-01-01 00:00:00")
conciliado = False
excluir = False
libro_iva_id = 0
usuario_id = 0

End Sub

''' <summary>
''' Unfiltered read of the whole table; an empty table yields an empty list, never Nothing.
''' </summary>
Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of libro_iva_linea)

Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l"

        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, L)
    End With
    Return L
End Using
End Function


''' <summary>
''' Same flow as FillList, with a single parameterised WHERE on usuario_id.
''' </summary>
Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of libro_iva_linea)

Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
        .CommandText &= "WHERE usuario_id = ?usuario_id"
        .Parameters.AddWithValue("?usuario_id", usuario_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, L)
    End With
    Return L
End Using
End Function
''' <summary>
''' Returns every line whose libro_diario_id matches, through the same DataTable and CargarLista
''' path.
''' </summary>
Shared Function FillListByLibro_diario(libro_diario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of libro_iva_linea)

Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
        .CommandText &= "WHERE libro_diario_id = ?libro_diario_id"
        .Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, L)
    End With
    Return L
End Using
End Function
''' <summary>
''' Returns the lines of one libro_iva by its id; no company or period filter is applied.
''' </summary>
Shared Function FillListByLibro_iva(libro_iva_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of libro_iva_linea)

Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
        .CommandText &= "WHERE libro_iva_id = ?libro_iva_id"
        .Parameters.AddWithValue("?libro_iva_id", libro_iva_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, L)
    End With
    Return L
End Using
End Function

''' <summary>
''' Rows are appended to the list it is given, which is not cleared first, so any items already
''' present stay ahead of the new ones.
''' </summary>
Private Shared Sub CargarLista(ByRef Dt As DataTable,ByRef Lista As List(Of libro_iva_linea))
    If Dt.Rows.Count > 0 Then
        For Each Fila As DataRow In Dt.Rows
            Dim O As New libro_iva_linea
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End If
End Sub
''' <summary>
''' Each column is tested for DBNull before assignment, and non-null values rely on VB implicit
''' conversion to the property type. For example, a NULL usuario_id becomes 0, which makes the
''' Usuario getter skip the lookup. fechahora goes through its string form and Date.Parse, so it is
''' read back using the current culture's date format.
''' </summary>
Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As libro_iva_linea)
If Fila("libro_diario_id") IsNot DBNull.Value Then
    O.libro_diario_id = Fila("libro_diario_id")
Else
    O.libro_diario_id = 0
End If
If Fila("fechahora") IsNot DBNull.Value Then
    O.fechahora = Date.Parse(Fila("fechahora").ToString)
Else
    O.fechahora = CDate("1900-01-01 00:00:00")
End If
If Fila("conciliado") IsNot DBNull.Value Then
    O.conciliado = Fila("conciliado")
Else
    O.conciliado = False
End If
If Fila("excluir") IsNot DBNull.Value Then
    O.excluir = Fila("excluir")
Else
    O.excluir = False
End If
If Fila("libro_iva_id") IsNot DBNull.Value Then
    O.libro_iva_id = Fila("libro_iva_id")
Else
   O.libro_iva_id = 0
End If
If Fila("usuario_id") IsNot DBNull.Value Then
    O.usuario_id = Fila("usuario_id")
Else
   O.usuario_id = 0
End If
End Sub
''' <summary>
''' Loads into this instance the first row whose libro_diario_id equals Id. If no row matches, every
''' field keeps its previous value and no error is raised.
''' </summary>
Sub FillBylibro_iva_linea(Id As Integer, ByRef _Conexion As MySqlConnection)
Using oCmd As New MySqlCommand
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l WHERE libro_diario_id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        If Dt.Rows.Count > 0 Then
            CargarFila(Dt.Rows(0), Me)
        End If
    End With
End Using
End Sub

''' <summary>
''' Copies the six column values and EstadoFila but not the cached related objects, so the clone
''' loads Usuario, Libro_diario and Libro_iva again on first access.
''' </summary>
Function Clone() As libro_iva_linea
Dim _Nuevo as new libro_iva_linea
With _Nuevo
        .libro_diario_id = libro_diario_id
        .fechahora = fechahora
        .conciliado = conciliado
        .excluir = excluir
        .libro_iva_id = libro_iva_id
        .usuario_id = usuario_id
        .EstadoFila = EstadoFila
End With
return _Nuevo
End Function

''' <summary>
''' Transaction rule shared by all four writes: when _tran is Nothing the method begins, commits or
''' rolls back its own transaction; otherwise it only enlists the command, and commit or rollback
''' stays with the caller. After a successful insert, libro_diario_id is overwritten with
''' LastInsertedId, which is also returned, narrowed to Integer.
''' </summary>
Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim oParam As New MySqlParameter
    Dim SQLtransacction As MySqlTransaction
    Dim Comm As New MySqlCommand
        Try
            ' The connection is opened when needed but never closed by these methods, so its
            ' lifetime belongs to the caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                SQLtransacction = _Conexion.BeginTransaction
            Else
                SQLtransacction = _tran
            End If
            Comm.Transaction = SQLtransacction
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO libro_iva_linea (libro_diario_id,fechahora,conciliado,excluir,libro_iva_id,usuario_id) VALUES (?libro_diario_id,?fechahora,?conciliado,?excluir,?libro_iva_id,?usuario_id)"
                    ' Ids are sent as UInt32 and the two flags as Bit(1). A negative id would not
                    ' fit the declared type.
                    oParam = Comm.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_diario_id
                    oParam = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    oParam.Value = fechahora
                    oParam = Comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                    oParam.Value = conciliado
                    oParam = Comm.Parameters.Add("?excluir", MySqlDbType.Bit, 1)
                    oParam.Value = excluir
                    oParam = Comm.Parameters.Add("?libro_iva_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_iva_id
                    oParam = Comm.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = usuario_id
                    Comm.ExecuteNonQuery()
                If _tran Is Nothing Then SQLtransacction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then SQLtransacction.Rollback()
                ' The caught exception is replaced by a new one carrying only its message, so
                ' callers lose its type and stack trace.
                Throw New Exception(ex.Message)
            End Try
            libro_diario_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        Finally
            If Not Comm Is Nothing Then Comm.Dispose()
        End Try
End Function
''' <summary>
''' Rewrites every column except libro_diario_id, which only selects the row. It returns True
''' whenever no exception occurs, even if no row matched.
''' </summary>
Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim oParam As New MySqlParameter
    Dim SQLtransacction As MySqlTransaction
    Dim Comm As New MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                SQLtransacction = _Conexion.BeginTransaction
            Else
                SQLtransacction = _tran
            End If
            Comm.Transaction = SQLtransacction
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE libro_iva_linea SET fechahora=?fechahora,conciliado=?conciliado,excluir=?excluir,libro_iva_id=?libro_iva_id,usuario_id=?usuario_id WHERE libro_diario_id=?libro_diario_id"
                    oParam = Comm.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_diario_id
                    oParam = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    oParam.Value = fechahora
                    oParam = Comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                    oParam.Value = conciliado
                    oParam = Comm.Parameters.Add("?excluir", MySqlDbType.Bit, 1)
                    oParam.Value = excluir
                    oParam = Comm.Parameters.Add("?libro_iva_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_iva_id
                    oParam = Comm.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = usuario_id
                    Comm.ExecuteNonQuery()
                If _tran Is Nothing Then SQLtransacction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then SQLtransacction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not Comm Is Nothing Then Comm.Dispose()
        End Try
End Function

''' <summary>
''' Upsert: on a duplicate key, MySQL updates the existing row with the same values instead of
''' failing. libro_diario_id is replaced only when LastInsertedId is above 0, so a result of 0
''' leaves the current key untouched; that value is still returned.
''' </summary>
Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim oParam As New MySqlParameter
    Dim SQLtransacction As MySqlTransaction
    Dim Comm As New MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                SQLtransacction = _Conexion.BeginTransaction
            Else
                SQLtransacction = _tran
            End If
            Comm.Transaction = SQLtransacction
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO libro_iva_linea (libro_diario_id,fechahora,conciliado,excluir,libro_iva_id,usuario_id) VALUES" & 
                    " (?libro_diario_id,?fechahora,?conciliado,?excluir,?libro_iva_id,?usuario_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fechahora=?fechahora,conciliado=?conciliado,excluir=?excluir,libro_iva_id=?libro_iva_id,usuario_id=?usuario_id"
                    oParam = Comm.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_diario_id
                    oParam = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    oParam.Value = fechahora
                    oParam = Comm.Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                    oParam.Value = conciliado
                    oParam = Comm.Parameters.Add("?excluir", MySqlDbType.Bit, 1)
                    oParam.Value = excluir
                    oParam = Comm.Parameters.Add("?libro_iva_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_iva_id
                    oParam = Comm.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = usuario_id
                    Comm.ExecuteNonQuery
                If _tran Is Nothing Then SQLtransacction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then SQLtransacction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            If Comm.LastInsertedId > 0 Then libro_diario_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        Finally
            If Not Comm Is Nothing Then Comm.Dispose()
        End Try
End Function

''' <summary>
''' Removes the row or rows with this libro_diario_id, and returns True whenever no exception is
''' raised, whether or not anything was deleted.
''' </summary>
Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim oParam As New MySqlParameter
    Dim SQLtransacction As MySqlTransaction
    Dim Comm As New MySqlCommand
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                SQLtransacction = _Conexion.BeginTransaction
            Else
                SQLtransacction = _tran
            End If
            Comm.Transaction = SQLtransacction
            Comm.Connection = _Conexion
            Try
                    Comm.CommandText = "DELETE FROM libro_iva_linea WHERE libro_diario_id=?libro_diario_id"
                    oParam = Comm.Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10)
                    oParam.Value = libro_diario_id
                    Comm.ExecuteNonQuery()
                If _tran Is Nothing Then SQLtransacction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then SQLtransacction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not Comm Is Nothing Then Comm.Dispose()
        End Try
End Function

''' <summary>
''' Filters by the due date of the linked libro_diario, compared as dates only, within the session
''' company's libro_iva entries. periodo and excluidos are optional narrowing conditions.
''' </summary>
<Obsolete("Creo que no se usaría más.. ya que filtra por vencimiento de libro diario, y ahora se va a usar la fecha del período en que se incluye. Usar FillListByFilter")>
Public Shared Function FillListByFilterDiario(ByRef _Conexion As MySqlConnection, desde as Date, hasta As Date, optional periodo as Date = Nothing, Optional excluidos As Boolean? = Nothing) As List(Of libro_iva_linea)
Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf &
            " JOIN libro_iva li ON li.id=l.libro_iva_id" & vbCrLf &
            " JOIN libro_diario ld ON ld.id=l.libro_diario_id " & vbCrLf &
            " WHERE DATE(ld.vencimiento) BETWEEN ?desde AND ?hasta AND li.empresa_id=?empresa_id"
        .Parameters.AddWithValue("?desde", desde.Date)
        .Parameters.AddWithValue("?hasta", hasta.Date)
        .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

        ' An omitted Date parameter holds the default Date value, so comparing with Nothing
        ' detects that the caller passed no period. Any day within the wanted month works, because
        ' only YEAR and MONTH are compared.
        If periodo <> Nothing then
            .CommandText &= " AND YEAR(li.periodo)=YEAR(?periodo) AND MONTH(li.periodo)=MONTH(?periodo)"
            .Parameters.AddWithValue("?periodo", periodo)
        End If

        If excluidos IsNot Nothing Then
            .CommandText &= " AND l.excluir=?excluidos"
            .Parameters.AddWithValue("?excluidos", excluidos)
        End If

        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, L)
    End With
    Return L
End Using
End Function


''' <summary>
''' Selects lines whose libro_iva belongs to the session company and whose period falls between the
''' months of desdePer and hastaPer, inclusive. Passing Nothing for conciliados or excluidos leaves
''' that flag unfiltered.
''' </summary>
Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desdePer as Date, hastaPer As Date, Optional conciliados As Boolean? = Nothing, Optional excluidos As Boolean? = Nothing) As List(Of libro_iva_linea)
Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    With oCmd
        .CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf &
            " JOIN libro_iva li ON li.id=l.libro_iva_id" & vbCrLf &
            " WHERE li.empresa_id=?empresa_id"
        .Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

        ' Year Y and month M become Y*100+M, so whole months compare in order regardless of day.
        ' For example, December of one year (Y*100+12) stays below January of the next
        ' ((Y+1)*100+1).
        .CommandText &= " AND (YEAR(li.periodo)*100+MONTH(li.periodo)) BETWEEN (YEAR(?desde)*100+MONTH(?desde)) AND (YEAR(?hasta)*100+MONTH(?hasta))"
        .Parameters.AddWithValue("?desde", desdePer.Date)
        .Parameters.AddWithValue("?hasta", hastaPer.Date)

        ' Each optional condition adds its own clause and parameter together, so the text and the
        ' parameter list always match.
        If conciliados IsNot Nothing Then
            .CommandText &= " AND l.conciliado=?conciliados"
            .Parameters.AddWithValue("?conciliados", conciliados)
        End If

        If excluidos IsNot Nothing Then
            .CommandText &= " AND l.excluir=?excluidos"
            .Parameters.AddWithValue("?excluidos", excluidos)
        End If

        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(oCmd)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, L)
    End With
    Return L
End Using
End Function

''' <summary>
''' An empty id list returns an empty list without touching the database. Otherwise the ids are
''' written into an IN clause as text: the list 4, 7 builds "4,7," and then drops the final comma.
''' </summary>
Public Shared Function FillListByLibroDiarioIds(LibroDiarioIDs as List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of libro_iva_linea)
Using oCmd As New MySqlCommand

    Dim L As New List(Of libro_iva_linea)
    If LibroDiarioIDs.Count > 0 Then
        With oCmd
            Dim sIDs As String
            For Each Id As Integer In LibroDiarioIDs
                sIDs &= Id & ","
            Next
            sIDs = sIDs.Remove(sIDs.Length -1)

            .CommandText = "SELECT " & CAMPOS & vbCrLf & " FROM libro_iva_linea l " & vbCrLf & " WHERE libro_diario_id IN (" & sIDs & ")"
            .Connection = _Conexion
            Dim Da As New MySqlDataAdapter(oCmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, L)
        End With
    End If
    Return L
End Using
End Function

End Class

' Maps dealership records, each stored as a `concesionario` row keyed by `entidad_id` and joined
' to the shared `entidad` row that holds the person data, between MySQL and objects of this class.
' The SELECT helpers all use the column list in `CAMPOS` and hand each result row to `CargarFila`,
' which fills `entidad_id` first and then the lazily created `Entidad` object. `Insert`, `Update`,
' `InsertUpdate` and `Delete` share one transaction pattern: they use the caller's transaction
' when one is given and otherwise open, commit or roll back their own. `Insert` and `Update` write
' the parent `entidad` row before the child row, so the child always has a parent id to point at.
' `saldo` reads a ledger balance through the session connection instead of a parameter.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class concesionario
    Inherits entidad
    Private _entidad_id As Integer
    Public Property entidad_id As Integer
        Get
            Return _entidad_id

        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila

        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Entidad As modEntities.entidad

    ''' <summary>
    ''' Lazily creates the parent entity on first read; when `entidad_id` is already positive it is
    ''' loaded from the database through the session connection, otherwise it stays blank. Once
    ''' created it is not reloaded, so changing `entidad_id` later does not refresh it.
    ''' </summary>
    Public Property Entidad As modEntities.entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New modEntities.entidad()
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad

        End Get
        Set(ByVal value As modEntities.entidad)
            _Entidad = value
        End Set
    End Property
    Private _lstCliente As List(Of cliente)

    Public Property lstCliente As List(Of cliente)
        Get
            If _lstCliente Is Nothing Then
                _lstCliente = New List(Of cliente)
                If Me.entidad_id > 0 Then
                    'esto para que se guarde los cambios en la lista y estara en memoria
                    Dim Con As New cliente
                End If
            End If
            Return _lstCliente

        End Get
        Set(ByVal value As List(Of cliente))
            _lstCliente = value
        End Set
    End Property
    ''' <summary>
    ''' Shared column list for every SELECT here, using the aliases `c` and `e` from the join;
    ''' `CargarFila` reads these columns by name, so the two must stay in step.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.entidad_id,e.id,e.cuil,e.apellido,e.nombre,e.estado_civil,e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.observacion,e.iva,e.foto,e.baja,e.localidad_id"
        End Get
    End Property
#Region "constructores"

    ''' <summary>
    ''' An `entidad_id` of 0 marks an object that is not yet stored, which `Insert` uses to decide
    ''' between inserting and updating the parent row.
    ''' </summary>
    Public Sub New()
        entidad_id = 0
    End Sub

    ''' <summary>
    ''' Only `entidad_id` and `EstadoFila` are copied into the new object; its `Entidad` and
    ''' `lstCliente` start empty and are rebuilt lazily on first access.
    ''' </summary>
    Public Overloads Function Clone() As concesionario
        Dim newObj As New concesionario
        Dim padre As IEntidad = Me
        padre.Clone()
        With newObj
            .entidad_id = entidad_id
            .EstadoFila = EstadoFila
        End With
        Return newObj
    End Function

#End Region

#Region "DML"
    ''' <summary>
    ''' Loads at most the first matching row into this object; when no row matches, every property
    ''' keeps its current value.
    ''' </summary>
    Public Sub FillByconcesionario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id) WHERE entidad_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Upserts only the child row; because the duplicate branch sets `entidad_id` to the value it
    ''' already has, an existing row is left as it is. The parent `entidad` row is not written here.
    ''' </summary>
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, _
            Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim prm As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' With no caller transaction this method owns its own and commits or rolls it back;
            ' with one, committing is left to the caller.
            If _tran Is Nothing Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            cmd.Transaction = ltran
            cmd.Connection = _Conexion

            Try
                With cmd

                    .CommandText = "INSERT INTO concesionario (entidad_id) VALUES (?entidad_id)" & vbCrLf &
                            " ON DUPLICATE KEY UPDATE entidad_id=?entidad_id"

                    prm = .Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                    prm.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        ltran.Commit()
                    End If
                End With
            Catch ex As Exception

                If _tran Is Nothing Then
                    ltran.Rollback()
                End If

                ' Callers receive a plain Exception carrying only the original message, raised
                ' after any rollback.
                Throw New Exception(ex.Message)
            End Try

            ' `entidad_id` is replaced only when the driver reports a positive generated id; the
            ' value is returned as reported, whether or not it is positive.
            If cmd.LastInsertedId > 0 Then
                entidad_id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes only the `concesionario` row for the current `entidad_id`; the parent `entidad` row
    ''' is not touched. Success returns True and any failure is rethrown, so False is never
    ''' returned.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, _
           Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            cmd.Transaction = ltran
            cmd.Connection = _Conexion

            Try
                With cmd
                    .CommandText = "DELETE FROM concesionario " & _
                        "WHERE entidad_id=?entidad_id"
                    prm = .Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                    prm.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        ltran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    ltran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

#Region "Pripiedades extendidas"
    ''' <summary>
    ''' Combines the parent's `vAyN` value with the locality name, for example "A" and "B" give "A
    ''' (B)". Reading it triggers the lazy load of `Entidad`.
    ''' </summary>
    Public ReadOnly Property v_descripcion As String
        Get
            Return Entidad.vAyN & " (" & Entidad.Localidad.nombre & ")"
        End Get
    End Property
    Private _AyN As String
    Public Property AyN As String
        Get
            ' For an unsaved object (id 0) an empty string is returned without touching `Entidad`,
            ' so no blank parent is created.
            If entidad_id <> 0 Then
                Return Entidad.vAyN
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            _AyN = value
        End Set
    End Property
    ''' <summary>
    ''' Joins every mail address, each followed by " | ", so two addresses "x" and "y" give "x | y |
    ''' ". With no addresses it returns an empty string.
    ''' </summary>
    Public ReadOnly Property v_mail As String
        Get
            If Entidad.lstMail.Count > 0 Then
                Dim vRetorno As String
                vRetorno = ""
                For Each cont As mail In Entidad.lstMail
                    vRetorno &= cont.direccion & " | "
                Next
                Return vRetorno
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_domicilio As String
        Get
            Return Entidad.domicilio
        End Get
    End Property
    Public ReadOnly Property v_observacion As String
        Get
            Return Entidad.observacion
        End Get
    End Property
    Public ReadOnly Property v_localidad As String
        Get
            Return Entidad.vCiudad
        End Get
    End Property
#End Region
#Region "Public Shared"
    ''' <summary>
    ''' Returns every dealership joined to its entity, one object per row; an empty table gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of concesionario)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of concesionario)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id)"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Runs the same query as `FillByconcesionario`, with the same no-match behaviour that leaves
    ''' the object unchanged.
    ''' </summary>
    Public Sub FillByEntidad(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id) WHERE entidad_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New Data.DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function FillListByFilter(ByRef _Conexion As MySqlConnection, _
                        Optional ByVal apellido As String = "", Optional ByVal nombre As String = "", Optional ByVal nro_documento As String = "") As List(Of concesionario)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of concesionario)
            With cmd
                ' The constant `1=1` condition lets each filter below be appended as a plain AND
                ' clause, whichever filters are present.
                .CommandText = "SELECT " & CAMPOS & " FROM concesionario c JOIN entidad e on (e.id =c.entidad_id)" & vbCrLf & " WHERE 1=1 "
                ' Each non-empty filter is a substring match: `apellido` "Gom" becomes the pattern
                ' "%Gom%". With all three filters empty, the query returns the first 100 rows
                ' unfiltered.
                If nro_documento.Length > 0 Then
                    .CommandText &= " AND e.nro_documento LIKE ?nro_documento"
                    .Parameters.AddWithValue("nro_documento", "%" & nro_documento & "%")
                End If
                If apellido.Length > 0 Then
                    .CommandText &= " AND e.apellido LIKE ?apellido"
                    .Parameters.AddWithValue("apellido", "%" & apellido & "%")
                End If
                If nombre.Length > 0 Then
                    .CommandText &= " AND e.nombre LIKE ?nombre"
                    .Parameters.AddWithValue("nombre", "%" & nombre & "%")
                End If
                ' Results are capped at 100 rows with no ORDER BY, so which rows come back past
                ' the cap is up to the server.
                .CommandText &= " LIMIT 100"

                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

#End Region
#Region "Metodos Privados"
    ''' <summary>
    ''' Appends to whatever `Lista` already holds; each row becomes a new object, and filling it can
    ''' trigger one extra entity query per row through the lazy `Entidad` getter.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable,
                ByRef Lista As List(Of concesionario))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim item As New concesionario
                Call CargarFila(row, item)
                Lista.Add(item)
            Next
        End If

    End Sub

    ''' <summary>
    ''' `entidad_id` must be set first: the `Entidad` getter used on the next lines then creates the
    ''' parent and, for a positive id, loads it from the database before the row's values overwrite
    ''' its fields. The row's `e.id` column is not read. NULL text columns become "", NULL numbers
    ''' become 0, a NULL photo becomes Nothing and a NULL `baja` becomes False.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As concesionario)
        If Fila.Item("entidad_id") IsNot DBNull.Value Then O.entidad_id = Fila.Item("entidad_id") Else O.entidad_id = 0
        If Fila.Item("cuil") IsNot DBNull.Value Then O.Entidad.cuil = Fila.Item("cuil") Else O.Entidad.cuil = ""
        If Fila.Item("apellido") IsNot DBNull.Value Then O.Entidad.apellido = Fila.Item("apellido") Else O.Entidad.apellido = ""
        If Fila.Item("nombre") IsNot DBNull.Value Then O.Entidad.nombre = Fila.Item("nombre") Else O.Entidad.nombre = ""
        If Fila.Item("estado_civil") IsNot DBNull.Value Then O.Entidad.estado_civil = Fila.Item("estado_civil") Else O.Entidad.estado_civil = ""
        If Fila.Item("sexo") IsNot DBNull.Value Then O.Entidad.sexo = Fila.Item("sexo") Else O.Entidad.sexo = ""
        If Fila.Item("domicilio") IsNot DBNull.Value Then O.Entidad.domicilio = Fila.Item("domicilio") Else O.Entidad.domicilio = ""
        ' A Date value is used as is; any other value is turned into text and parsed with the es-AR
        ' date format. A NULL value becomes 1900-01-01.
        If Fila.Item("fecha_nacimiento") IsNot DBNull.Value Then O.Entidad.fecha_nacimiento = If(TypeOf Fila.Item("fecha_nacimiento") Is Date, CDate(Fila.Item("fecha_nacimiento")), Date.Parse(Fila.Item("fecha_nacimiento").ToString, Globalization.CultureInfo.GetCultureInfo("es-AR").DateTimeFormat)) Else O.Entidad.fecha_nacimiento = "1900-01-01 00:00:00"
        If Fila.Item("tipo_documento") IsNot DBNull.Value Then O.Entidad.tipo_documento = Fila.Item("tipo_documento") Else O.Entidad.tipo_documento = ""
        If Fila.Item("nro_documento") IsNot DBNull.Value Then O.Entidad.nro_documento = Fila.Item("nro_documento") Else O.Entidad.nro_documento = 0
        If Fila.Item("observacion") IsNot DBNull.Value Then O.Entidad.observacion = Fila.Item("observacion") Else O.Entidad.observacion = ""
        If Fila.Item("iva") IsNot DBNull.Value Then O.Entidad.iva = Fila.Item("iva") Else O.Entidad.iva = ""
        If Fila.Item("foto") IsNot DBNull.Value Then O.Entidad.foto = Fila.Item("foto") Else O.Entidad.foto = Nothing
        If Fila.Item("baja") IsNot DBNull.Value Then O.Entidad.baja = Fila.Item("baja") Else O.Entidad.baja = False
        If Fila.Item("localidad_id") IsNot DBNull.Value Then O.Entidad.localidad_id = Fila.Item("localidad_id") Else O.Entidad.localidad_id = 0
    End Sub
    ''' <summary>
    ''' Writes the parent first: with `entidad_id` 0 the parent is inserted and its returned id
    ''' becomes this object's key; otherwise the existing parent is updated. Then it runs a plain
    ''' INSERT of the child row, which has no duplicate clause and so fails for an id already in
    ''' `concesionario`.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim prm As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            cmd.Transaction = ltran
            cmd.Connection = _Conexion
            Try
            'PADRE
            Dim padre As IEntidad = Entidad
            If Me.entidad_id = 0 Then

                ' The parent call receives the caller's `_tran` argument, not `ltran`.
                Me.entidad_id = padre.Insert(_Conexion, _tran)
            Else

                padre.Update(_Conexion, _tran)
            End If

                With cmd

                    .CommandText = "INSERT INTO concesionario (" & _
                            "entidad_id" & _
                            ") VALUES (" & _
                            "?entidad_id" & _
                            ")"
                    prm = .Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                    prm.Value = entidad_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        ltran.Commit()
                    End If
                End With

            Catch ex As Exception

                If _tran Is Nothing Then
                    ltran.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try

            ' The driver's last-inserted-id value is returned as is.
            Return cmd.LastInsertedId

        End Using
    End Function

    ''' <summary>
    ''' Copies `entidad_id` into the parent's id so the parent update targets the matching `entidad`
    ''' row, then updates the child row. Returns True on success; any failure is rethrown.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim prm As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            cmd.Transaction = ltran
            cmd.Connection = _Conexion
            Try
            Entidad.id = entidad_id
            Dim padre As IEntidad = Entidad
            padre.Update(_Conexion, _tran)

                With cmd
                    ' The SET writes `entidad_id` back to its own value, so the statement changes
                    ' no data in the matched row.
                    .CommandText = "UPDATE concesionario SET " & _
                        "entidad_id=?entidad_id" & _
                        " WHERE entidad_id=?entidad_id"
                    prm = .Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                    prm.Value = entidad_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        ltran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    ltran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region


#Region "cuenta corriente"
    ''' <summary>
    ''' Runs on the session connection, which this method does not open, so it must already be open.
    ''' It sums debe minus haber over this entity's ledger lines whose account is a child of the
    ''' fixed parent account in the query and whose `vencimiento` equals `AlFecha` exactly. For
    ''' example, debe totals of 500 and haber totals of 200 give 300.
    ''' </summary>
    Public Function saldo(ByVal AlFecha As Date) As Decimal
        Using cmd As New MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT sum(debe)-sum(haber) as saldo FROM libro_diario l" & vbCrLf &
                 " JOIN cuenta c ON c.id=l.cuenta_id" & vbCrLf &
                 " WHERE entidad_id=?entidadID AND l.cuenta_id in " & vbCrLf &
                 "(SELECT id FROM cuenta WHERE madre_id=11410100) AND vencimiento=?vencimiento" & vbCrLf
                .Parameters.AddWithValue("?entidadID", Me.entidad_id)
                .Parameters.AddWithValue("?vencimiento", AlFecha)

                Dim Dr As Object = .ExecuteScalar
                ' When no line matches, SUM yields NULL, and the method falls through to return 0.
                If Dr IsNot DBNull.Value Then
                    Return Dr
                End If
            End With
        End Using
        Return 0
    End Function
#End Region
End Class

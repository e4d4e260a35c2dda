' Maps rows of the factura_extra table (factura_id, moneda_id, importe) to objects and writes them
' back with MySql commands. The shared FillList* methods run a SELECT, fill a DataTable and hand
' it to CargarLista, which builds one object per row through CargarFila. The instance methods
' Insert, Update, InsertUpdate and Delete write the current field values. Each opens a closed
' connection and runs in the caller's transaction, or in its own when none is passed. Moneda and
' Factura are loaded lazily on first read, and the v_ properties use Moneda to convert importe.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports Newtonsoft.Json
Imports modRecursos


Public Class factura_extra

    ''' <summary>
    ''' Zero stands for "no invoice": the Factura getter only queries when this is above 0, and
    ''' CargarFila stores 0 for a NULL column.
    ''' </summary>
    Private _factura_id As Integer
    ''' <summary>
    ''' FK nulleable, 
    ''' ,Type=MySql.Data.MySqlClient.MySqlDbType.Int32,Size=10
    ''' </summary>
    Public Property factura_id() As Integer
        Get
            Return Me._factura_id
        End Get
        Set(ByVal value As Integer)
            Me._factura_id = value
        End Set
    End Property

    ''' <summary>
    ''' Zero stands for "no currency": the Moneda getter only searches the shared list when this is
    ''' above 0, and CargarFila stores 0 for a NULL column.
    ''' </summary>
    Private _moneda_id As Integer
    ''' <summary>
    ''' FK nulleable, 
    ''' ,Type=MySql.Data.MySqlClient.MySqlDbType.Int16,Size=5
    ''' </summary>
    Public Property moneda_id() As Integer
        Get
            Return Me._moneda_id
        End Get
        Set(ByVal value As Integer)
            Me._moneda_id = value
        End Set
    End Property

    Private _importe As Decimal
    ''' <summary>
    ''' Requerido, 
    ''' ,Type=MySql.Data.MySqlClient.MySqlDbType.Float,Precision=18,Scale=2
    ''' </summary>
    Public Property importe() As Decimal
        Get
            Return Me._importe
        End Get
        Set(ByVal value As Decimal)
            Me._importe = value
        End Set
    End Property

    ''' <summary>
    ''' Not set by the constructor or CargarFila and never written to the database; only Clone
    ''' copies it, so it keeps the Char default until a caller assigns it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' ,Type=MySql.Data.MySqlClient.MySqlDbType.Char,Size=1
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    Private _Moneda As moneda
    ''' <summary>
    ''' FK
    ''' </summary>
    Public Property Moneda() As moneda
        Get
            ' The first read caches an empty moneda, then swaps in the entry of lst_Moneda whose
            ' id matches moneda_id. If moneda_id is 0 or has no match, the empty one stays cached.
            ' Once cached, changing moneda_id later does not refresh it.
            If Me._Moneda Is Nothing Then
                Me._Moneda = New moneda
                If Me._moneda_id > 0 Then
                    Dim d As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = Me._moneda_id)
                    If d IsNot Nothing Then Me._Moneda = d
                End If

            End If
            Return Me._Moneda
        End Get
        Set(ByVal value As moneda)
            Me._Moneda = value
        End Set
    End Property

    Private _Factura As factura
    ''' <summary>
    ''' FK
    ''' </summary>
    Public Property Factura() As factura
        Get
            ' The first read caches a new factura and, when factura_id is above 0, fills it
            ' through FillByfactura on the session connection. Later changes to factura_id do not
            ' reload it.
            If Me._Factura Is Nothing Then
                Me._Factura = New factura
                If Me._factura_id > 0 Then Me._Factura.FillByfactura(Me._factura_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Factura
        End Get
        Set(ByVal value As factura)
            Me._Factura = value
        End Set
    End Property

    ''' <summary>
    ''' The column list is prefixed with alias f, so every SELECT that uses it must alias
    ''' factura_extra as f.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.factura_id,f.moneda_id,f.importe"
        End Get
    End Property


    ''' <summary>
    ''' Zeroed ids make the lazy Moneda and Factura getters return empty objects without a lookup.
    ''' </summary>
    Public Sub New()
        Me.factura_id = 0
        Me.moneda_id = 0
        Me.importe = 0D
    End Sub


#Region "Personalizados"


#End Region

    ''' <summary>
    ''' Returns every row of the table with no filter, and an empty list when the table is empty.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_extra)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_extra)
            With cmd
                .CommandText = "SELECT " & factura_extra.CAMPOS & " FROM factura_extra f"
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
    ''' Returns the rows for one currency through a bound parameter, and an empty list when none
    ''' match.
    ''' </summary>
    Public Shared Function FillListByMoneda(ByVal moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_extra)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_extra)
            With cmd
                .CommandText = "SELECT " & factura_extra.CAMPOS & " FROM factura_extra f" & vbCrLf
                .CommandText &= "WHERE moneda_id = ?moneda_id"
                .Parameters.AddWithValue("?moneda_id", moneda_id)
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
    ''' Returns every row of one invoice, one per stored moneda_id, and an empty list when none
    ''' match.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_extra)

        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_extra)
            With cmd
                .CommandText = "SELECT " & factura_extra.CAMPOS & " FROM factura_extra f" & vbCrLf
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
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
    ''' Only appends to Lista, so rows add to whatever the list already holds; a table with zero
    ''' rows leaves it untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_extra))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_extra
                CargarFila(Fila, O)
                Lista.Add(O)

            Next

        End If
    End Sub


    ''' <summary>
    ''' Each of the three columns must be present in the row. A DBNull becomes 0 (or 0D for
    ''' importe), so a NULL and a stored zero look the same afterward.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_extra)

        If Not Fila("factura_id") Is DBNull.Value Then
            O.factura_id = CInt(Fila("factura_id"))
        Else
            O.factura_id = 0
        End If

        If Not Fila("moneda_id") Is DBNull.Value Then
            O.moneda_id = CInt(Fila("moneda_id"))
        Else
            O.moneda_id = 0
        End If

        If Not Fila("importe") Is DBNull.Value Then
            O.importe = CDec(Fila("importe"))
        Else
            O.importe = 0D
        End If

    End Sub


    ''' <summary>
    ''' Filters by factura_id alone. If that invoice has rows in several currencies, only the first
    ''' returned row is loaded, and when nothing matches the object keeps its current values.
    ''' </summary>
    Public Sub FillByfactura_extra(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & factura_extra.CAMPOS & " FROM factura_extra f WHERE factura_id=?id"
                .Connection = _Conexion

                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count() > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using

    End Sub


    ''' <summary>
    ''' Copies the four scalar fields only. The cached Moneda and Factura are not carried over, so
    ''' the clone loads them again lazily on first read.
    ''' </summary>
    Public Function Clone() As factura_extra
        Dim R As New factura_extra
        With R
            .factura_id = Me.factura_id
            .moneda_id = Me.moneda_id
            .importe = Me.importe
            .EstadoFila = Me.EstadoFila

        End With

        Return R

    End Function

    ''' <summary>
    ''' Returns LastInsertedId, which is 0 when the server generated no id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim P As MySqlParameter = New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand
            ' The connection is opened here when closed but is not closed afterwards, so the
            ' caller keeps responsibility for it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' A transaction is begun only when the caller passes none, and only that self-started
            ' transaction is committed or rolled back here. A caller-supplied one is left for the
            ' caller to finish.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            With cmd
                Try
                    .CommandText = "INSERT INTO factura_extra (factura_id,moneda_id,importe) VALUES (?factura_id,?moneda_id,?importe)"


                    ' The parameter types follow the column definitions: an unsigned 32-bit
                    ' factura_id, a 24-bit unsigned moneda_id, and importe as Decimal.
                    P = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    P.Value = Me.factura_id

                    P = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    P.Value = Me.moneda_id

                    P = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    P.Value = Me.importe

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    ' The original exception is replaced by a plain Exception that carries only
                    ' its message, so callers cannot catch the specific MySql exception type.
                    Throw New Exception(ex.Message)
                End Try

                ' A positive generated id overwrites factura_id. For example, if the server
                ' reports 57, factura_id becomes 57 and 57 is returned.
                If .LastInsertedId > 0 Then Me.factura_id = CInt(.LastInsertedId)

                Return CInt(.LastInsertedId)
            End With
        End Using

    End Function

    ''' <summary>
    ''' Changes only importe on the row matching both factura_id and moneda_id. It returns True even
    ''' when no row matched; failures surface only as exceptions.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim P As MySqlParameter = New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            With cmd
                Try
                    .CommandText = "UPDATE factura_extra SET importe=?importe WHERE factura_id=?factura_id AND moneda_id=?moneda_id"

                    P = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    P.Value = Me.factura_id

                    P = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    P.Value = Me.moneda_id

                    P = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    P.Value = Me.importe

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True

            End With

        End Using
    End Function


    ''' <summary>
    ''' Inserts the row, or, when the insert hits an existing unique key, updates only its importe.
    ''' Transaction and connection handling are the same as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim P As MySqlParameter = New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            With cmd
                Try
                    .CommandText = "INSERT INTO factura_extra (factura_id,moneda_id,importe) VALUES (?factura_id,?moneda_id,?importe)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE importe=?importe"


                    P = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    P.Value = Me.factura_id

                    P = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    P.Value = Me.moneda_id

                    P = .Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                    P.Value = Me.importe

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                ' As in Insert, a positive generated id replaces factura_id; the same value is
                ' returned, or 0 when none was generated.
                If .LastInsertedId > 0 Then
                    Me.factura_id = CInt(.LastInsertedId)
                End If

                Return CInt(.LastInsertedId)
            End With

        End Using
    End Function

    ''' <summary>
    ''' Removes the single row matching both factura_id and moneda_id, and returns True whether or
    ''' not a row existed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim P As MySqlParameter = New MySqlParameter
        Dim Tran As MySqlTransaction

        Using cmd As New MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            With cmd
                Try
                    .CommandText = "DELETE FROM factura_extra WHERE factura_id=?factura_id AND moneda_id=?moneda_id"

                    P = .Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                    P.Value = Me.factura_id

                    P = .Parameters.Add("?moneda_id", MySqlDbType.UInt24, 5)
                    P.Value = Me.moneda_id


                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True

            End With

        End Using
    End Function


    ''' <summary>
    ''' Reading this triggers the lazy Moneda lookup, so an unknown or zero moneda_id yields the
    ''' name of an empty moneda.
    ''' </summary>
    ReadOnly Property v_Moneda As String
        Get
            Return Me.Moneda.nombre
        End Get
    End Property

    ''' <summary>
    ''' The conversion is delegated to the moneda resolved by the Moneda getter, applied to importe.
    ''' </summary>
    ReadOnly Property v_ImportePeso As Decimal
        Get

            Return Moneda.Cotizar(Me.importe)
        End Get
    End Property


    ''' <summary>
    ''' Same as v_ImportePeso, but passes fechaCotizacion so the moneda converts at the rate for
    ''' that date.
    ''' </summary>
    ReadOnly Property v_ImportePesoAFecha(fechaCotizacion As Date) As Decimal
        Get

            Return Moneda.CotizarAFecha(Me.importe, fechaCotizacion)
        End Get
    End Property

    ''' <summary>
    ''' Builds one IN query for many invoices. An empty id list skips the database entirely and
    ''' returns an empty list.
    ''' </summary>
    Public Shared Function FillListByFacturaIDS(ByVal FacturaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_extra)
        Using cmd As New MySqlCommand

            Dim Lista As New List(Of factura_extra)
            If FacturaIds.Count > 0 Then
                Dim ids As String = ""
                For Each x As Integer In FacturaIds
                    ' The ids are joined into the SQL text instead of bound as parameters; they
                    ' are Integers, so only numeric text ends up in the query. For ids 3 and 7 the
                    ' loop builds "3,7,".
                    ids &= CStr(x) & ","
                Next
                ' Drops the trailing comma, turning "3,7," into "3,7". Count > 0 guarantees the
                ' string is not empty here.
                ids = ids.Remove(ids.Length - 1)

                With cmd
                    .CommandText = "SELECT " & factura_extra.CAMPOS & vbCrLf &
                        " FROM factura_extra f" & vbCrLf
                    .CommandText &= "WHERE factura_id IN (" & ids & ")"

                    .Connection = _Conexion
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista

        End Using
    End Function


End Class

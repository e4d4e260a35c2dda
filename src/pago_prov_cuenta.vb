''' <summary>
''' Maps one row of the pago_prov_cuenta table onto an object: the plain properties hold the column
''' values, and each related object (user, account payment, bank branch account, provider payment,
''' entity account) is built on first read from its matching id. Most related objects are loaded
''' through the session connection held by ClsVariablesSesion, and the bank branch account comes
''' from the in-memory list in ClsEnumerados. The shared FillList methods build a SELECT over
''' CAMPOS, fill a DataTable and turn each row into an instance through CargarLista and CargarFila.
''' Column mapping, cloning and the write operations are passed to dbTABLAS, keyed by the table
''' name.
''' </summary>
Public Class pago_prov_cuenta
    Public Property id As Integer
    Public Property nro_referencia As String
    Public Property fechahora As DateTime
    Public Property pago_prov_id As Integer
    Public Property entidad_cuenta_id As Integer
    Public Property banco_sucursal_cuenta_id As Integer
    Public Property usuario_id As Integer
    Public Property pago_cuenta_id As Integer
    Public Property EstadoFila As Char

    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' Loads on first read and caches the result. When usuario_id is 0 or negative, the
            ' cached value is an empty new usuario, not Nothing. Changing usuario_id afterwards
            ' does not reload it; assign Nothing through the setter to force a fresh load.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    _Usuario.FillByUsuario(_usuario_id,
                                                    ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Pago_cuenta As pago_cuenta
    Public Property PagoCuenta() As pago_cuenta
        Get
            ' Follows the same lazy pattern as Usuario. A non-positive pago_cuenta_id yields an
            ' empty pago_cuenta that stays cached.
            If _Pago_cuenta Is Nothing Then
                _Pago_cuenta = New pago_cuenta
                If _pago_cuenta_id > 0 Then
                    _Pago_cuenta.FillBypago_cuenta(_pago_cuenta_id,
                                                  ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_cuenta
        End Get
        Set(ByVal value As pago_cuenta)
            _Pago_cuenta = value
        End Set
    End Property

    Private _Banco_sucursal_cuenta As banco_sucursal_cuenta
    Public Property Banco_sucursal_cuenta() As banco_sucursal_cuenta
        Get
            If _Banco_sucursal_cuenta Is Nothing Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta
                If _banco_sucursal_cuenta_id > 0 Then
                    ' Resolved from the in-memory list instead of the database. If no element has
                    ' this id, the blank instance created above is kept. Because the type is a
                    ' reference type, a match is the same object that sits in the shared list, so
                    ' edits to it also show through that list.
                    Dim o_banco_sucursal_cuenta = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = _banco_sucursal_cuenta_id)
                    If o_banco_sucursal_cuenta IsNot Nothing Then
                        _Banco_sucursal_cuenta = o_banco_sucursal_cuenta
                    End If
                End If
            End If
            Return _Banco_sucursal_cuenta
        End Get
        Set(ByVal value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = value
        End Set
    End Property
    Private _Pago_prov As pago_prov
    Public Property Pago_prov() As pago_prov
        Get
            ' Cached lazily like the others. FillBypago_prov on an empty pago_prov is expected to
            ' copy the matching row into it, or to leave it blank when none exists.
            If _Pago_prov Is Nothing Then
                _Pago_prov = New pago_prov
                If _pago_prov_id > 0 Then
                    _Pago_prov.FillBypago_prov(_pago_prov_id,
                                                  ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago_prov
        End Get
        Set(ByVal value As pago_prov)
            _Pago_prov = value
        End Set
    End Property

    Private _Entidad_cuenta As entidad_cuenta
    Public Property Entidad_cuenta() As entidad_cuenta
        Get
            ' A non-positive entidad_cuenta_id leaves an empty, cached entidad_cuenta.
            If _Entidad_cuenta Is Nothing Then
                _Entidad_cuenta = New entidad_cuenta
                If _entidad_cuenta_id > 0 Then
                    _Entidad_cuenta.FillByentidad_cuenta(_entidad_cuenta_id,
                                                  ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad_cuenta
        End Get
        Set(ByVal value As entidad_cuenta)
            _Entidad_cuenta = value
        End Set
    End Property

    ''' <summary>
    ''' The table name is the key passed to every dbTABLAS call in this class. Changing it redirects
    ''' the mapping, the queries and all writes together.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago_prov_cuenta"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' Used only by FillList, where it follows the table name in the FROM clause. The other
            ' queries write the alias p directly.
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property


    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property


    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Passes the optional primary-key and auto-increment filters through to dbTABLAS unchanged.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing,
                                               Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Public Sub New()
        ' Lets dbTABLAS set up the new instance for this table. CargarLista and Clone create
        ' objects through this constructor as well.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' FillList
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_prov_cuenta)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim LStColumnas As List(Of pago_prov_cuenta) = New List(Of pago_prov_cuenta)
            ' Has no WHERE clause, so every row of the table is returned. It produces "SELECT
            ' <CAMPOS> FROM pago_prov_cuenta <prefijo>".
            Comm.CommandText = String.Format("SELECT {0} FROM {1} {2}", CAMPOS, tabla, prefijo)
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, LStColumnas)
            Return LStColumnas
        End Using
    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_prov_cuenta)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim LStColumnas As List(Of pago_prov_cuenta) = New List(Of pago_prov_cuenta)
            ' The line break closing this literal separates the alias p from the WHERE clause
            ' appended below. Without it, the text would read "pWHERE".
            Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_prov_cuenta p
"
            ' The ?-prefixed name matches the ?usuario_id placeholder. The value is sent as a
            ' parameter rather than pasted into the SQL.
            Comm.Parameters.AddWithValue("?usuario_id", usuario_id)
            Comm.CommandText &= "WHERE usuario_id = ?usuario_id"
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, LStColumnas)
            Return LStColumnas
        End Using
    End Function

    Public Shared Function FillListByBanco_sucursal_cuenta(banco_sucursal_cuenta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_prov_cuenta)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim LStColumnas As List(Of pago_prov_cuenta) = New List(Of pago_prov_cuenta)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_prov_cuenta p
"
            ' Built the same way as FillListByUsuario, filtering on banco_sucursal_cuenta_id.
            Comm.Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
            Comm.CommandText &= "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id"
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, LStColumnas)
            Return LStColumnas
        End Using
    End Function

    ''' <summary>
    ''' Fills this instance rather than returning a new one, so it can serve the lazy getters on the
    ''' other side of the relation.
    ''' </summary>
    Public Sub FillBypago_prov(pago_prov_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_prov_cuenta p WHERE pago_prov_id=?pago_prov_id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("pago_prov_id", pago_prov_id)
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            ' Only the first matching row is copied, even when several rows share this
            ' pago_prov_id. With no match, the instance keeps whatever values it already had.
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Shared Function FillListByEntidad_cuenta(entidad_cuenta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_prov_cuenta)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim LStColumnas As List(Of pago_prov_cuenta) = New List(Of pago_prov_cuenta)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_prov_cuenta p
"
            ' Built the same way as FillListByUsuario, filtering on entidad_cuenta_id.
            Comm.Parameters.AddWithValue("?entidad_cuenta_id", entidad_cuenta_id)
            Comm.CommandText &= "WHERE entidad_cuenta_id = ?entidad_cuenta_id"
            Comm.Connection = _Conexion
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, LStColumnas)
            Return LStColumnas
        End Using
    End Function


    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_prov_cuenta))
        ' Appends one new instance per row and never clears the list first. An empty result leaves
        ' the caller's list as it was.
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim itemr As pago_prov_cuenta = New pago_prov_cuenta
                CargarFila(row, itemr)
                Lista.Add(itemr)
            Next
        End If
    End Sub


    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_prov_cuenta)
        ' The column-to-property copy is done entirely by dbTABLAS for this table. Every loader in
        ' the class goes through this point.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBypago_prov_cuenta(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            ' Looks up by primary key, so at most the first row is copied into this instance. A
            ' missing id leaves the instance unchanged.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_prov_cuenta p WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Function Clone() As pago_prov_cuenta
        Dim Obj As New pago_prov_cuenta
        ' dbTABLAS copies the table's values from this object into a freshly constructed one. The
        ' lazily loaded related objects are not touched here.
        dbTABLAS.Clone(Me, tabla, Obj)
        Return Obj
    End Function

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                             Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS overwrites id, so the object carries its new key right
        ' after the insert.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                             Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Returns the Boolean result reported by dbTABLAS. This object's id is left unchanged.
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                                   Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        ' id is overwritten only when the returned value is positive. A 0 or negative result keeps
        ' the current id, and that id is what gets returned.
        Dim Id = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Id > 0 Then
            Me.id = Id
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                             Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Passes the same optional transaction through as the other write methods, so a delete can
        ' join a larger unit of work.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function


    Public Shared Function FillListByPagoProvIds(PagoProvIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of pago_prov_cuenta)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim LStColumnas As List(Of pago_prov_cuenta) = New List(Of pago_prov_cuenta)
            ' An empty id list returns an empty list without touching the database. This also
            ' avoids building "IN ()".
            If PagoProvIds.Count > 0 Then
                With Comm
                    Dim Inparams As String = ""
                    For Each pagoId As Integer In PagoProvIds
                        ' The integers are joined straight into the SQL text. For ids {4, 9} this
                        ' builds "4,9,", and the Remove call below trims it to "4,9".
                        Inparams += pagoId & ","
                    Next
                    Inparams = Inparams.Remove(Inparams.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM pago_prov_cuenta p 
 WHERE pago_prov_id IN (" & Inparams & ")"
                    .Connection = _Conexion
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                    Dim Dt As DataTable = New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, LStColumnas)
                End With
            End If
            ' The list is returned even when no query ran. Callers therefore always receive a list
            ' and never Nothing.
            Return LStColumnas
        End Using
    End Function


End Class

Imports MySql.Data.MySqlClient

''' <summary>
''' A person or company: name, document, tax condition, address and locality; its mails and phones hang from it.
''' </summary>
Public Class entidad
    Implements IEntidad

    Public Property id As Integer
    Public Property nombre As String
    Public Property apellido As String Implements IEntidad.apellido
    Public Property cuil As String Implements IEntidad.cuil
    Public Property estado_civil As String Implements IEntidad.estado_civil
    Public Property sexo As String Implements IEntidad.sexo
    Public Property domicilio As String Implements IEntidad.domicilio
    Public Property fecha_nacimiento As Date Implements IEntidad.fecha_nacimiento
    Public Property tipo_documento As String Implements IEntidad.tipo_documento
    Public Property nro_documento As UInteger Implements IEntidad.nro_documento
    Public Property mail As String Implements IEntidad.mail
    Public Property observacion As String Implements IEntidad.observacion
    Public Property iva As String Implements IEntidad.iva
    Public Property condicion_iva_id As Integer Implements IEntidad.condicion_iva_id
    Public Property foto As Byte() Implements IEntidad.foto
    Public Property localidad_id As Integer Implements IEntidad.localidad_id
    ''' <summary>
    ''' Unlike its neighbours, this id does not implement an IEntidad member, although the
    ''' Banco_sucursal property it keys does.
    ''' </summary>
    Public Property banco_sucursal_id As Integer
    Public Property baja As Boolean Implements IEntidad.baja

    Private Shared ReadOnly Property tabla As String
        Get
            Return "entidad"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS and prefixes the id column in the WHERE clauses that
            ' FillByentidad and FillListByEntidadIds build.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As entidad
        Dim Copia As New entidad
        ' The copy starts from a fresh New, so it holds the constructor's state before
        ' dbTABLAS.Clone writes this instance's values into it.
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of entidad)
        ' The ParamArray travels on as one array, so callers may pass none, one or a built array.
        Return dbTABLAS.Listar(Of entidad)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByentidad(Id As Integer, ByRef _Conexion As MySqlConnection)
        ' The key is bound as ?id, and the column is qualified with the table alias.
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Resultado = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. For example, an update of row 42 that returns 0
        ' still leaves 42 and returns it.
        If Resultado > 0 Then Me.id = Resultado
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' The Boolean result comes straight from dbTABLAS.Delete; this method does not clear id or
        ' the cached related objects.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Private _Localidad As localidad
    ''' <summary>Loaded on first read through the session connection; an empty localidad while localidad_id is 0.</summary>
    Public Property Localidad As localidad Implements IEntidad.Localidad
        Get
            If _Localidad Is Nothing Then
                _Localidad = New localidad
                ' The object, empty or loaded, stays cached. Changing localidad_id later does not
                ' reload it until the property is set to Nothing or to a new value.
                If localidad_id > 0 Then _Localidad.FillBylocalidad(localidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Localidad
        End Get
        Set(value As localidad)
            _Localidad = value
        End Set
    End Property

    Private _CondicionIva As condicion_iva
    ''' <summary>Loaded on first read through the session connection; an empty condicion_iva while condicion_iva_id is 0.</summary>
    Public Property CondicionIva As condicion_iva Implements IEntidad.CondicionIva
        Get
            If _CondicionIva Is Nothing Then
                _CondicionIva = New condicion_iva
                ' The same caching rule as Localidad applies: a later change to condicion_iva_id
                ' is not seen while a value is cached.
                If condicion_iva_id > 0 Then _CondicionIva.FillBycondicion_iva(condicion_iva_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _CondicionIva
        End Get
        Set(value As condicion_iva)
            _CondicionIva = value
        End Set
    End Property

    Private _Banco_sucursal As banco_sucursal
    ''' <summary>Loaded on first read through the session connection; an empty banco_sucursal while banco_sucursal_id is 0.</summary>
    Public Property Banco_sucursal As banco_sucursal Implements IEntidad.Banco_sucursal
        Get
            If _Banco_sucursal Is Nothing Then
                _Banco_sucursal = New banco_sucursal
                ' Same caching rule: a later change to banco_sucursal_id is not picked up while
                ' the cached object remains.
                If banco_sucursal_id > 0 Then _Banco_sucursal.FillBybanco_sucursal(banco_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Banco_sucursal
        End Get
        Set(value As banco_sucursal)
            _Banco_sucursal = value
        End Set
    End Property

    Private _Usuario As usuario
    ''' <summary>Loaded on first read through the session connection; an empty usuario while id is 0.</summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                ' The user is looked up by this entity's own id, not by a foreign key column.
                If id > 0 Then _Usuario.FillByusuario(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _Cliente As cliente
    ''' <summary>The customer this entity is (keyed by its id); loaded on first read, an empty cliente while id is 0.</summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                ' The customer is looked up by this entity's own id, as with Usuario.
                If id > 0 Then _Cliente.FillBycliente(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Private _lst_Proveedor As List(Of proveedor)
    Public Property lst_Proveedor As List(Of proveedor) Implements IEntidad.lst_Proveedor
        Get
            ' Unlike the single related objects, this list has no id > 0 guard, so it queries even
            ' for an unsaved entity and caches that result.
            If _lst_Proveedor Is Nothing Then _lst_Proveedor = proveedor.FillListByEntidad(id, ClsVariablesSesion.Instancia.getConn)
            Return _lst_Proveedor
        End Get
        Set(value As List(Of proveedor))
            _lst_Proveedor = value
        End Set
    End Property
    Private _lstMail As List(Of mail)
    Public Property lstMail As List(Of mail) Implements IEntidad.lstMail
        Get
            ' Inside this class, mail names the String property, so the mail class has to be
            ' reached through its full Global path.
            If _lstMail Is Nothing Then _lstMail = Global.modEntities.mail.FillListByEntidad(id, ClsVariablesSesion.Instancia.getConn)
            Return _lstMail
        End Get
        Set(value As List(Of mail))
            _lstMail = value
        End Set
    End Property
    Private _lstTelefono As List(Of telefono)
    Public Property lstTelefono As List(Of telefono) Implements IEntidad.lstTelefono
        Get
            ' The list is fetched once and cached; a phone added in the database afterwards is not
            ' seen until the property is reset.
            If _lstTelefono Is Nothing Then _lstTelefono = telefono.FillListByEntidad(id, ClsVariablesSesion.Instancia.getConn)
            Return _lstTelefono
        End Get
        Set(value As List(Of telefono))
            _lstTelefono = value
        End Set
    End Property

    ''' <summary>"Surname, Name", or the name alone when there is no surname.</summary>
    Public ReadOnly Property vAyN As String Implements IEntidad.vAyN
        Get
            ' Apellido "Pérez" and nombre "Ana" give "Pérez, Ana". A blank or whitespace-only
            ' apellido gives just "Ana".
            Return If(String.IsNullOrWhiteSpace(apellido), nombre, apellido & ", " & nombre)
        End Get
    End Property
    Public ReadOnly Property ApeyNom As String
        Get
            Return vAyN
        End Get
    End Property
    Public ReadOnly Property vCiudad As String Implements IEntidad.vCiudad
        Get
            ' Reading this may trigger the lazy load of Localidad; an entity with localidad_id 0
            ' gets the name of an empty localidad.
            Return Localidad.nombre
        End Get
    End Property
    Public ReadOnly Property vTelefonos As String Implements IEntidad.vTelefonos
        Get
            ' Phones are joined with " / " in list order; an empty list gives an empty string.
            Return String.Join(" / ", lstTelefono.Select(Function(t) t.v_telefono))
        End Get
    End Property
    Public ReadOnly Property vEmails As String Implements IEntidad.vEmails
        Get
            Return String.Join("; ", lstMail.Select(Function(m) m.v_email))
        End Get
    End Property
    Public ReadOnly Property v_FirstMail As String
        Get
            ' The mail with the lowest vOrdenAdic wins. OrderBy is stable, so on a tie the earlier
            ' mail in the list is chosen.
            Return If(lstMail.Count > 0, lstMail.OrderBy(Function(m) m.vOrdenAdic).First.v_email, "")
        End Get
    End Property
    ''' <summary>The CUIT when there is one, else the document number.</summary>
    Public ReadOnly Property cuitOdni As String
        Get
            ' A cuil holding only spaces counts as missing, so the document number is shown
            ' instead.
            Return If(String.IsNullOrWhiteSpace(cuil), nro_documento.ToString, cuil)
        End Get
    End Property

    ''' <summary>The rows whose id is in the list; an empty list asks nothing.</summary>
    Public Shared Function FillListByEntidadIds(ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of entidad)
        ' The guard avoids sending "IN ()", which MySQL rejects as a syntax error.
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of entidad)
        ' Each id gets its own numbered placeholder. For example, {5, 8} gives "IN (?id0,?id1)"
        ' with 5 and 8 bound to those names.
        Return Listar(_Conexion, prefijo & ".id IN (" & String.Join(",", ids.Select(Function(x, i) "?id" & i)) & ")",
                      ids.Select(Function(x, i) New MySqlParameter("?id" & i, x)).ToArray())
    End Function

    Private _lstEntidadRetencionPercepcion As List(Of entidad_retencion_percepcion)
    Public Property lstEntidadRetencionPercepcion As List(Of entidad_retencion_percepcion)
        Get
            If _lstEntidadRetencionPercepcion Is Nothing Then _lstEntidadRetencionPercepcion = entidad_retencion_percepcion.FillListByEntidad(id, ClsVariablesSesion.Instancia.getConn)
            Return _lstEntidadRetencionPercepcion
        End Get
        Set(value As List(Of entidad_retencion_percepcion))
            _lstEntidadRetencionPercepcion = value
        End Set
    End Property
    ''' <summary>True when the entity is the entity of a branch.</summary>
    Public ReadOnly Property isSucursal As Boolean
        Get
            ' There is no caching, so every read runs a query on the session connection.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM sucursal WHERE entidad_id=?id", ClsVariablesSesion.Instancia.getConn)
                cmd.Parameters.AddWithValue("?id", id)
                ' AndAlso is evaluated left to right, so with id 0 the query is never executed and
                ' the result is False.
                Return id > 0 AndAlso CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Get
    End Property

    ''' <summary>
    ''' The row is loaded into the passed O, not into this instance.
    ''' </summary>
    Private Sub IEntidad_CargarFila(ByRef Fila As DataRow, ByRef O As entidad) Implements IEntidad.CargarFila
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' These explicit interface members only forward to the public methods of the same name, so
    ''' both paths behave the same.
    ''' </summary>
    Private Function IEntidad_Clone() As entidad Implements IEntidad.Clone
        Return Clone()
    End Function
    Private Function IEntidad_Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer Implements IEntidad.Insert
        Return Insert(_Conexion, _tran)
    End Function
    Private Function IEntidad_Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean Implements IEntidad.Update
        Return Update(_Conexion, _tran)
    End Function
    Private Function IEntidad_InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer Implements IEntidad.InsertUpdate
        Return InsertUpdate(_Conexion, _tran)
    End Function

End Class

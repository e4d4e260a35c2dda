' Declares the members a party record exposes for MySQL persistence: identity, tax, contact and
' photo fields, linked locality, tax condition, bank branch, supplier, mail and phone objects, and
' read-only display text. The write methods take a connection and an optional transaction, both
' passed by reference.
Imports MySql.Data.MySqlClient

Public Interface IEntidad

    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

    Property cuil As String
    Property apellido As String
    Property estado_civil As String
    Property sexo As String
    Property domicilio As String
    Property fecha_nacimiento() As Date
    Property tipo_documento As String
    ''' <summary>
    ''' Unsigned, so a document number can never be negative.
    ''' </summary>
    Property nro_documento As UInteger
    Property mail As String
    Property observacion As String
    Property iva As String
    Property condicion_iva_id As Integer
    Property foto() As Byte()

    'Joins
    Property localidad_id As Integer
    Property baja() As Boolean

    ''' <summary>
    ''' Both the locality id and this object are exposed, and the interface itself does not keep
    ''' them in step.
    ''' </summary>
    Property Localidad As localidad
    Property CondicionIva As condicion_iva
    Property Banco_sucursal() As banco_sucursal
    Property lst_Proveedor As List(Of proveedor)
    Property lstMail As List(Of mail)
    Property lstTelefono As List(Of telefono)

    ReadOnly Property vAyN As String
    ReadOnly Property vCiudad As String
    ReadOnly Property vTelefonos As String
    ReadOnly Property vEmails As String

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad)
    Function Clone() As entidad
End Interface

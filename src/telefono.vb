Imports MySql.Data.MySqlClient

''' <summary>
''' A phone number of an entity.
''' </summary>
Public Class telefono
    Implements ITelefono

    Public Property id As Integer
    Public Property entidad_id As Integer
    Public Property cod_area As String
    Public Property numero As String
    Public Property adicionales As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "telefono"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo, not from the first letter. The filters below
            ' qualify entidad_id with it.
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

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of telefono)
        ' The clause and its parameters pass unchanged to dbTABLAS.Listar. Every public filter of
        ' the class goes through here.
        Return dbTABLAS.Listar(Of telefono)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The key returned by dbTABLAS.Insert overwrites id before it is returned. The caller and
        ' a later Update or Delete on this object then use the same key.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' The three ITelefono members forward to the public Insert, Update and Delete. Code that holds
    ''' the interface gets the same behaviour as code that holds the class.
    ''' </summary>
    Private Function ITelefono_Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer Implements ITelefono.Insert
        Return Insert(_Conexion, _tran)
    End Function
    Private Function ITelefono_Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean Implements ITelefono.Update
        Return Update(_Conexion, _tran)
    End Function
    Private Function ITelefono_Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean Implements ITelefono.Delete
        Return Delete(_Conexion, _tran)
    End Function

    ''' <summary>"(area) number", or the number alone.</summary>
    Public ReadOnly Property v_telefono As String
        Get
            ' For example, cod_area "11" and numero "4555-1234" give "(11) 4555-1234". A cod_area
            ' that is Nothing, empty or only spaces gives "4555-1234".
            Return If(String.IsNullOrWhiteSpace(cod_area), numero, "(" & cod_area & ") " & numero)
        End Get
    End Property

    ''' <summary>True for the phone marked as the entity's default one (extra value predeterminado "1").</summary>
    Public ReadOnly Property vAdicPredeterminado As Boolean
        Get
            ' Only the exact string "1" counts. Any other value from getAdicional, such as "0",
            ' "si" or Nothing, gives False.
            Return "1" = getAdicional("predeterminado")
        End Get
    End Property

    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of telefono)
        ' The entity id is bound as the ?entidad_id parameter, not pasted into the SQL text.
        Return Listar(_Conexion, prefijo & ".entidad_id=?entidad_id", New MySqlParameter("?entidad_id", entidad_id))
    End Function

    ''' <summary>The rows whose entidad_id is in the list; an empty list asks nothing.</summary>
    Public Shared Function FillListByEntidadIds(ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of telefono)
        ' Returning early keeps the query from being built as "IN ()", which MySQL rejects as a
        ' syntax error.
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of telefono)
        ' Each parameter is named after its position. Ids {5, 9} give "IN (?id0,?id1)" with ?id0=5
        ' and ?id1=9, and a repeated id still gets its own parameter name.
        Return Listar(_Conexion, prefijo & ".entidad_id IN (" & String.Join(",", ids.Select(Function(x, i) "?id" & i)) & ")",
                      ids.Select(Function(x, i) New MySqlParameter("?id" & i, x)).ToArray())
    End Function

#Region "Adicionales"
    ''' <summary>
    ''' The field initializer builds the helper with this telefono when the object is constructed.
    ''' getAdicional only delegates to it.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
#End Region

End Class

' Maps rows of the pago_cuenta table to objects and writes them back over a MySQL connection.
' Static FillList methods run a SELECT, fill a DataTable and pass it through CargarLista and
' CargarFila, which create one object per row. Instance FillBy methods copy a single row into the
' current object instead. Column lists, prefix, row loading and all insert, update, delete and
' clone work are delegated to dbTABLAS, keyed by the table name. Related pago,
' banco_sucursal_cuenta, orden_pago and movimiento_comprobante records are loaded lazily through
' the session connection on first access and cached in private fields.
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles

Partial Public Class pago_cuenta
#Region "Propiedades"
    ''' <summary>
    ''' The table name is the key passed to every dbTABLAS call in this class, so changing it
    ''' changes the columns, the prefix and persistence together.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "pago_cuenta"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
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
    ''' Both filters are nullable, and Nothing is passed straight through to
    ''' dbTABLAS.get_misColumnas.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
#End Region
#Region "Enumeraciones"
#End Region
#Region "Campos"
    Public Property id As Integer
    Public Property nro_referencia As String
    Public Property fechahora As DateTime
    Public Property banco_sucursal_cuenta_id As Integer
    Public Property pago_id As Integer
    Public Property orden_pago_id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Constructores"
    ''' <summary>
    ''' Every row loader and lazy getter builds its objects through this constructor. Whatever state
    ''' dbTABLAS.Nuevo leaves is what a lookup returns when it finds no row.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
#End Region

#Region "Metodos"
    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            With oCmd
                ' The prefix follows the table name, so MySQL reads it as the table alias that the
                ' column list can refer to.
                .CommandText = String.Format("SELECT {0} FROM {1} {2}", CAMPOS, tabla, prefijo)
                .Connection = _Conexion
                Dim Adap As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                Adap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByPago(ByVal pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            With oCmd
                ' The line break inside the literal is the only whitespace between the alias p and
                ' WHERE. Removing it would produce pWHERE and break the query.
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p
"
                .CommandText &= "WHERE pago_id = ?pago_id"
                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion
                Dim Adap As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                Adap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByBanco_sucursal_cuenta(ByVal banco_sucursal_cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_cuenta)
        Using oCmd As New MySqlCommand
            Dim Lista As New List(Of pago_cuenta)
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p
"
                .CommandText &= "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id"
                .Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
                .Connection = _Conexion
                Dim Adap As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                Adap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given without clearing it. An empty table leaves that list
    ''' untouched, so the Fill methods return an empty list rather than Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_cuenta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _pago_cuenta As New pago_cuenta
                CargarFila(Fila, _pago_cuenta)
                Lista.Add(_pago_cuenta)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_cuenta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Only the first returned row is copied into Me. When nothing matches, the object keeps its
    ''' current values and no error is raised.
    ''' </summary>
    Public Sub FillBypago_cuenta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adap As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                Adap.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    Public Sub FillBypago(ByVal pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand
            With oCmd
                ' pago_id can match several rows, and with no ORDER BY the row copied is whichever
                ' MySQL returns first.
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p WHERE pago_id=?pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("pago_id", pago_id)
                Dim Adap As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                Adap.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Follows the same first-row rule as FillBypago, keyed on orden_pago_id.
    ''' </summary>
    Public Sub FillByOrgenPago(ByVal orden_pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using oCmd As New MySqlCommand
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM pago_cuenta p WHERE orden_pago_id=?orden_pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("orden_pago_id", orden_pago_id)
                Dim Adap As New MySqlDataAdapter(oCmd)
                Dim Dt As New DataTable
                Adap.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    Public Overloads Function Clone() As pago_cuenta
        Dim n As New pago_cuenta
        dbTABLAS.Clone(Me, tabla, n)
        Return n
    End Function

    ''' <summary>
    ''' id is overwritten with whatever dbTABLAS.Insert returns, so it reflects the stored row
    ''' afterwards. A lstMovimientoComprobante cached while id was 0 stays empty.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Only a positive result replaces id. For example, with id 12 and a returned 0, the object
        ' keeps 12 and returns 12.
        Dim Id As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Id > 0 Then Me.id = Id
        Return Me.id
    End Function

    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "Tablas Foraneas"

    Private _Pago As pago
    Public Property Pago As pago
        Get
            ' _pago_id is the backing field of the auto property pago_id. With pago_id 0 an empty
            ' pago is cached and returned, never Nothing. Once cached, later changes to pago_id
            ' are not followed; assigning Nothing forces a reload on the next read.
            If _Pago Is Nothing Then
                _Pago = New pago
                If _pago_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Pago.FillBypago(_pago_id, .getConn)
                    End With
                End If
            End If
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property
    Private _Banco_sucursal_cuenta As banco_sucursal_cuenta
    Public Property Banco_sucursal_cuenta As banco_sucursal_cuenta
        Get
            ' This follows the same lazy rule as Pago: an id that is not positive yields an empty
            ' cached banco_sucursal_cuenta.
            If _Banco_sucursal_cuenta Is Nothing Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta
                If _banco_sucursal_cuenta_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Banco_sucursal_cuenta.FillBybanco_sucursal_cuenta(_banco_sucursal_cuenta_id, .getConn)
                    End With
                End If
            End If
            Return _Banco_sucursal_cuenta
        End Get
        Set(value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = value
        End Set
    End Property
    Private _OrdenPago As orden_pago
    Public Property OrdenPago As orden_pago
        Get
            ' This also follows the lazy rule: orden_pago_id 0 caches an empty orden_pago.
            ' npProveedorDestinatario depends on this property.
            If _OrdenPago Is Nothing Then
                _OrdenPago = New orden_pago
                If _orden_pago_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _OrdenPago.FillByorden_pago(_orden_pago_id, .getConn)
                    End With
                End If
            End If
            Return _OrdenPago
        End Get
        Set(value As orden_pago)
            _OrdenPago = value
        End Set
    End Property
#End Region
#Region "Tablas Derivadas"

    Private _lstMovimientoComprobante As List(Of movimiento_comprobante)
    Public Property lstMovimientoComprobante As List(Of movimiento_comprobante)
        Get
            ' When id is not positive, the empty list is cached. An object read before Insert
            ' keeps returning that empty list until the property is set to Nothing.
            If _lstMovimientoComprobante Is Nothing Then
                _lstMovimientoComprobante = New List(Of movimiento_comprobante)
                If Me.id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _lstMovimientoComprobante = movimiento_comprobante.FillListByPago_cuenta(Me.id, .getConn)
                    End With
                End If
            End If
            Return _lstMovimientoComprobante
        End Get
        Set(value As List(Of movimiento_comprobante))
            _lstMovimientoComprobante = value
        End Set
    End Property

#End Region

End Class

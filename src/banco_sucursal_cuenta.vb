Imports MySql.Data.MySqlClient

''' <summary>
''' One bank account held at a bank branch, with its ledger account and currency. baja holds
''' 1900-01-01 while the account is active; ClsEnumerados.lstBancoSucursalCuentaActivas relies on
''' that.
''' </summary>
Public Class banco_sucursal_cuenta

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            ' The table name feeds the alias, the column list, new-object setup and row loading
            ' through dbTABLAS.
            Return "banco_sucursal_cuenta"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Campos"
    Public Property id As Integer
    Public Property numero As String
    Public Property banco_sucursal_id As Integer
    Public Property cuenta_id As Integer
    Public Property moneda_id As Integer
    Public Property empresa_id As Integer
    Public Property baja As Date
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    ''' <summary>
    ''' Loaded on first read and then cached. An id of 0 leaves an empty banco_sucursal.
    ''' </summary>
    Private _BancoSucursal As banco_sucursal
    Public Property BancoSucursal As banco_sucursal
        Get
            ' The related branch is read only once. Changing banco_sucursal_id later does not
            ' reload it, while setting the property to Nothing makes the next read query again.
            If _BancoSucursal Is Nothing Then
                _BancoSucursal = New banco_sucursal
                If banco_sucursal_id > 0 Then
                    ' The query uses the session connection from ClsVariablesSesion, not the
                    ' connection given to this object's own fill methods.
                    _BancoSucursal.FillBybanco_sucursal(banco_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _BancoSucursal
        End Get
        Set(value As banco_sucursal)
            _BancoSucursal = value
        End Set
    End Property
    ''' <summary>
    ''' The ledger account is taken from the cached list. An unknown id leaves an empty cuenta.
    ''' </summary>
    Private _Cuenta As cuenta
    Public Property Cuenta As cuenta
        Get
            ' No query is run here. The account must already be in
            ' ClsEnumerados.Instancia.Cuentas, and the first result stays cached even if cuenta_id
            ' changes.
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then
                    ' Find gives Nothing when no account has the id, so the empty cuenta created
                    ' just above is kept.
                    Dim o = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_id)
                    If o IsNot Nothing Then _Cuenta = o
                End If
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property
    Private _Moneda As moneda
    ''' <summary>
    ''' The currency is looked up like Cuenta, in the cached lst_Moneda list without a query. A
    ''' moneda_id of 0, or an id not in the list, leaves an empty moneda, and the first result stays
    ''' cached.
    ''' </summary>
    Public Property Moneda As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If moneda_id > 0 Then
                    Dim o = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = moneda_id)
                    If o IsNot Nothing Then _Moneda = o
                End If
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property

    ''' <summary>
    ''' Bank name and account number, for example "NACION 123-456/7".
    ''' </summary>
    Public ReadOnly Property v_Descripcion As String
        Get
            ' Reading BancoSucursal here may trigger its first database load on the session
            ' connection.
            Return BancoSucursal.vBanco & " " & numero
        End Get
    End Property
#End Region

#Region "Metodos"
    Public Sub New()
        ' Every instance is passed to dbTABLAS.Nuevo before any row is loaded into it.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Every account, with no filter or ordering.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_sucursal_cuenta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of banco_sucursal_cuenta)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByBanco_sucursal(banco_sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_sucursal_cuenta)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of banco_sucursal_cuenta)
            ' The vbCrLf is the only whitespace between the alias and WHERE; without it the alias
            ' and WHERE would run together into one word.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
            cmd.CommandText &= "WHERE banco_sucursal_id = ?banco_sucursal_id"
            ' The id goes in as a MySQL parameter, so its value is never written into the SQL
            ' text.
            cmd.Parameters.AddWithValue("?banco_sucursal_id", banco_sucursal_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' One new object per row, each set up by the constructor first and then filled from the row.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_sucursal_cuenta))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New banco_sucursal_cuenta
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_sucursal_cuenta)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBybanco_sucursal_cuenta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            ' The WHERE is qualified with the alias, and the value travels as a parameter.
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first returned row is loaded into this object.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class

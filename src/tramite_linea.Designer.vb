Partial Public Class tramite_linea



    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(value As String)
            _observacion = value
        End Set
    End Property

    Private _fechahora As DateTime
    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(value As DateTime)
            _fechahora = value
        End Set
    End Property

    Private _tramite_id As Integer
    Public Property tramite_id() As Integer
        Get
            Return _tramite_id
        End Get
        Set(value As Integer)
            _tramite_id = value
        End Set
    End Property

    Private _presupuesto_id As Integer
    Public Property presupuesto_id() As Integer
        Get
            Return _presupuesto_id
        End Get
        Set(value As Integer)
            _presupuesto_id = value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(value As Integer)
            _usuario_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Presupuesto As presupuesto
    Public Property Presupuesto As presupuesto
        Get
            If IsNothing(_Presupuesto) Then
                _Presupuesto = New presupuesto
                If presupuesto_id > 0 Then _Presupuesto.FillBypresupuesto(_presupuesto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Presupuesto
        End Get
        Set(value As presupuesto)
            _Presupuesto = value
        End Set
    End Property

    Private _Tramite As tramite
    Public Property Tramite As tramite
        Get
            If IsNothing(_Tramite) Then
                _Tramite = New tramite
                If tramite_id > 0 Then _Tramite.FillBytramite(_tramite_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tramite
        End Get
        Set(value As tramite)
            _Tramite = value
        End Set
    End Property

    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            If IsNothing(_Usuario) Then
                _Usuario = New usuario
                If (_usuario_id > 0) Then
                    Dim x = ClsEnumerados.Instancia.lst_Usuario.Find(Function(y) y.entidad_id = _usuario_id)
                    If x IsNot Nothing Then _Usuario = x
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "tramite_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return "tl"
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As tramite_linea
        Dim clon As New tramite_linea
        dbTABLAS.Clone(Me, tabla, clon)
        Return clon
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tramite_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tramite_linea)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf


                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByPresupuesto(ByVal presupuesto_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tramite_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tramite_linea)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE presupuesto_id = ?presupuesto_id"
                .Parameters.AddWithValue("?presupuesto_id", presupuesto_id)

                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByTramite(ByVal tramite_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tramite_linea)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tramite_linea)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf

                .CommandText &= "WHERE tramite_id = ?tramite_id"
                .Parameters.AddWithValue("?tramite_id", tramite_id)

                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tramite_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim ObjnParam As New tramite_linea
                CargarFila(Fila, ObjnParam)
                Lista.Add(ObjnParam)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tramite_linea)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillBytramite_linea(ByVal id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Comm As New MySql.Data.MySqlClient.MySqlCommand
            With _Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray())
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If res > 0 Then id = res
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class

' Maps rows of the condicion_iva table to objects and back, handing column metadata, row loading
' and saving to dbTABLAS keyed by the table name. FillList and FillBycondicion_iva run SELECTs
' whose rows pass through CargarLista and CargarFila into instances. Insert, Update, InsertUpdate
' and Delete pass the instance itself to dbTABLAS, with an optional transaction. The shared
' lookups resolve ids by afip_id from the list cached in ClsEnumerados.Instancia, without querying
' the database.
Imports modRecursos.Funciones
Imports modRecursos.Usuarios
Imports modFunciones
Imports modFunciones.Funciones
Imports modRecursos.SeguridadHelper
Imports MySql.Data.MySqlClient
Public Class condicion_iva
    Public Property id As Integer
    Public Property nombre As String
    Public Property afip_id As Integer
    Public Property adicionales As String
    ''' <summary>
    ''' Every dbTABLAS call and the alias in prefijo derive from this single table name.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "condicion_iva"
        End Get
    End Property
    ''' <summary>
    ''' Yields "c", the alias used in FillList; FillBycondicion_iva writes "c" literally, so both
    ''' queries agree only while the table name starts with that letter.
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Each new instance, including the ones built during loading and cloning, is first passed
    ''' through dbTABLAS.Nuevo for this table.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    ''' <summary>
    ''' The copy is a fresh instance whose values are set by dbTABLAS.Clone from this one.
    ''' </summary>
    Public Function Clone() As condicion_iva
        Dim _clon As New condicion_iva
        dbTABLAS.Clone(Me, tabla, _clon)
        Return _clon
    End Function
    ''' <summary>
    ''' Reads every row without a filter on the caller's connection; no Open call is made here, and
    ''' DataAdapter.Fill opens a closed connection and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of condicion_iva)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of condicion_iva)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of condicion_iva))
        ' An empty result adds nothing, so the caller gets an empty list rather than Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New condicion_iva
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As condicion_iva)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads into the current instance instead of returning a new one.
    ''' </summary>
    Public Sub FillBycondicion_iva(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM condicion_iva c WHERE id=?id"
                .Connection = _Conexion
                ' Binds the ?id placeholder in the SQL text, keeping the value out of the query
                ' string.
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                ' When no row matches, the instance keeps whatever values it already had, so the
                ' caller cannot tell a miss from the result alone.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The returned key overwrites id, so the instance carries the new row's id after the call.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id; if it was 5 and the call returns 0, id stays 5 and 5
        ' is returned.
        If (res > 0) Then id = res
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    Public Shared ReadOnly Property CondicionIVAResponsableInscripto As Integer
        Get
            With ClsEnumerados.Instancia
                ' Find returns the first cached entry with that afip_id; Return Nothing in an
                ' Integer property yields 0, so a missing entry reads as id 0.
                Dim condicionIva = .lstCondicionIva.Find(Function(x) x.afip_id = Afip_CondicionIVA.Responsable_Inscripto)
                If Not condicionIva Is Nothing Then
                    Return condicionIva.id
                Else
                    Return Nothing
                End If
            End With
        End Get
    End Property
    Public Shared ReadOnly Property CondicionIVAMonotributo As Integer
        Get
            With ClsEnumerados.Instancia
                ' Same lookup as above for the Monotributo afip code, also returning 0 when
                ' absent.
                Dim condicionIva = .lstCondicionIva.Find(Function(x) x.afip_id = Afip_CondicionIVA.Monotributo)
                If Not condicionIva Is Nothing Then
                    Return condicionIva.id
                Else
                    Return Nothing
                End If
            End With
        End Get
    End Property
    Public Shared ReadOnly Property CondicionIVAExento As Integer
        Get
            With ClsEnumerados.Instancia
                ' Same lookup for the exempt afip code, also returning 0 when absent.
                Dim condicionIva = .lstCondicionIva.Find(Function(x) x.afip_id = Afip_CondicionIVA.IVA_sujeto_exento)
                If Not condicionIva Is Nothing Then
                    Return condicionIva.id
                Else
                    Return Nothing
                End If
            End With
        End Get
    End Property

    Public Shared Function GetDescripcionPorAfipId(afipId As Integer, ByRef _Conexion As MySqlConnection) As String
        Dim Descripcion As String = ""
        With ClsEnumerados.Instancia
            ' The description comes from the cached list, not from the connection passed in; with
            ' no match the initial empty value is returned.
            Dim condicionIva = .lstCondicionIva.Find(Function(x) x.afip_id = afipId)
            If Not condicionIva Is Nothing Then
                Descripcion = condicionIva.nombre
            End If
        End With
        Return Descripcion
    End Function
End Class

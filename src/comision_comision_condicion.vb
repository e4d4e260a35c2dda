' Represents one row of the comision_comision_condicion table, which links a commission
' (comision_id) to a condition (comision_condicion_id) and carries an orden value. The shared
' query methods build SELECT text from the column list that dbTABLAS supplies for the table name.
' They fill a DataTable through a MySqlDataAdapter and turn each row into an instance through
' CargarLista and CargarFila. Insert, Update and Delete hand the instance and table name to
' dbTABLAS. The Comision and Comision_condicion properties resolve their ids lazily against lists
' cached in ClsEnumerados.Instancia rather than querying the database.
Imports MySql.Data

Public Class comision_comision_condicion
    Public Property comision_condicion_id As Integer
    Public Property comision_id As Integer
    Public Property orden As Integer

    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for the Comision_condicion getter. Once filled it is returned as is, so changing
    ''' comision_condicion_id later has no effect until the setter assigns Nothing or another
    ''' object.
    ''' </summary>
    Private _comision_condicion As comision_condicion
    Public Property Comision_condicion As comision_condicion
        Get

            ' The getter never returns Nothing: it gives a blank comision_condicion when the id is
            ' zero or negative or when no cached entry matches. For example, comision_condicion_id
            ' = 7 with no id 7 in lstCondicion yields the blank object.
            If _comision_condicion Is Nothing Then
                _comision_condicion = New comision_condicion

                If comision_condicion_id > 0 Then
                    ' Find returns the first entry whose id matches, so a duplicate id in the
                    ' cached list resolves to the earliest one.
                    Dim regComision_condicion = ClsEnumerados.Instancia.lstCondicion.Find(Function(x) x.id = comision_condicion_id)
                    If regComision_condicion IsNot Nothing Then
                        _comision_condicion = regComision_condicion
                    End If
                End If

            End If

            Return _comision_condicion
        End Get
        Set(value As comision_condicion)
            _comision_condicion = value
        End Set
    End Property



    ''' <summary>
    ''' Same lazy, cached lookup as Comision_condicion, here keyed by comision_id against
    ''' lstComision, with a blank comision as the fallback.
    ''' </summary>
    Private _Comision As comision
    Public Property Comision As comision
        Get

            If _Comision Is Nothing Then
                _Comision = New comision

                If comision_id > 0 Then
                    Dim regComision = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = comision_id)
                    If regComision IsNot Nothing Then
                        _Comision = regComision
                    End If

                End If

            End If

            Return _Comision
        End Get
        Set(value As comision)
            _Comision = value
        End Set
    End Property


#Region "Generador de Clases Metodos Genericos - Martes, 30 de Julio de 2024 - 06:46 PM"

    ''' <summary>
    ''' Every dbTABLAS call in this class is keyed by this name, so it must match the database table
    ''' exactly.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_comision_condicion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the first letter of the table name, so FillList runs SELECT ... FROM
            ' comision_comision_condicion c, the same alias the other queries write out by hand.
            Return tabla.Substring(0, 1)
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
    ''' <summary>
    ''' Column text that every SELECT here places after the keyword; dbTABLAS derives it from the
    ''' table name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property


    Sub New()
        ' Every instance passes through dbTABLAS.Nuevo here, including those built by CargarLista
        ' and Clone, before any row values are loaded into it.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Function Clone() As comision_comision_condicion
        Dim t As New comision_comision_condicion
        ' The copy goes from Me into the fresh instance t, which has already been through the
        ' constructor.
        dbTABLAS.Clone(Me, tabla, t)
        Return t
    End Function




    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_comision_condicion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_comision_condicion)()

            With cmd
                ' There is no WHERE clause, so every row of the table is returned.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                ' If the connection is closed, the adapter opens it for the fill and closes it
                ' again afterwards.
                Da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_comision_condicion))
        ' An empty result leaves Lista empty rather than Nothing, so callers always receive a
        ' list.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim p As New comision_comision_condicion
                CargarFila(Fila, p)
                Lista.Add(p)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_comision_condicion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub


    Public Sub FillBycomision_comision_condicion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                ' The query filters on the instance's own comision_condicion_id and comision_id,
                ' so both must be set before the call.
                .CommandText = "SELECT " & CAMPOS & " FROM comision_comision_condicion c WHERE comision_condicion_id=?comision_condicion_id AND comision_id=?comision_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("comision_condicion_id", comision_condicion_id)
                .Parameters.AddWithValue("comision_id", comision_id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                ' Only the first returned row is loaded into Me; with no match the object keeps
                ' its current values.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    Public Shared Function FillListByComision_condicion(comision_condicion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_comision_condicion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_comision_condicion)()

            With cmd
                ' Returns every link for one condition; an id with no rows gives an empty list.
                .CommandText = "SELECT " & CAMPOS & " FROM comision_comision_condicion c" & vbCrLf
                .CommandText &= "WHERE comision_condicion_id=?comision_condicion_id"

                .Parameters.AddWithValue("?comision_condicion_id", comision_condicion_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByComision(comision_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of comision_comision_condicion)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of comision_comision_condicion)()

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM comision_comision_condicion c" & vbCrLf
                ' Returns every link for one commission, in whatever order the database yields
                ' them.
                .CommandText &= "WHERE comision_id=?comision_id"

                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function



    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        ' Returns 0 in every case, so callers get no key back from this method.
        Return 0
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Like Insert, this returns 0 whatever dbTABLAS.InsertUpdate does.
        Return 0
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function


#End Region


End Class

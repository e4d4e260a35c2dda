' Connects the record to its MySQL table through the shared dbTABLAS helper, passing the table
' name so that column lists, prefix and field list come from it. Fill methods build a SELECT from
' CAMPOS, run it through a data adapter into a DataTable and copy rows into instances via
' CargarFila; writes hand the instance and table name to dbTABLAS along with an optional
' transaction. Construction also goes through dbTABLAS, so every new instance, including those
' made while loading lists or cloning, is set up the same way.
Partial Public Class dato_crediticio

#Region "Protected Propertys"
    ''' <summary>
    ''' The single source of the table name; every shared property and write below passes it to
    ''' dbTABLAS.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Const [strTabla] As String = "dato_crediticio"
            Return [strTabla]
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property


    ''' <summary>
    ''' Both nullable filters default to Nothing and are forwarded as given.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property


    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property


#End Region

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The copy is made through the normal constructor before dbTABLAS.Clone fills it from this
    ''' instance.
    ''' </summary>
    Public Function Clone() As dato_crediticio
        Dim newDato_crediticio as New dato_crediticio
        dbTABLAS.Clone(Me, tabla, newDato_crediticio)

        Return newDato_crediticio
    End Function

#Region "Fills"
    <Obsolete("Método viejo? Usar CargarLista")>
    Public Function Leer(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As System.Data.DataTable
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS & vbCrLf &
                    " FROM dato_crediticio d"


            Comando.Connection = _Conexion

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)

            Dim Dt As New System.Data.DataTable

            ' DataAdapter.Fill opens a closed connection for the call and closes it again, while
            ' an open one is left open.
            Da.Fill(Dt)
            Return Dt
        End Using
    End Function

    ''' <summary>
    ''' Rows are appended to the caller's list, so existing items stay, and an empty table leaves it
    ''' unchanged.
    ''' </summary>
    Protected Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of dato_crediticio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New dato_crediticio
                o.CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads into the O argument, not necessarily Me; the callers here pass the same object for
    ''' both.
    ''' </summary>
    Private Sub CargarFila(ByRef Fila As DataRow, ByRef O As dato_crediticio)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of dato_crediticio)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim TmpList As New List(Of dato_crediticio)

            With Comando
                ' The table name and prefix come from the shared properties; no rows are filtered,
                ' and one instance is made per row.
                .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, TmpList)
                Return TmpList
            End With
        End Using
    End Function
    Public Sub FillBydato_crediticio(entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM " & tabla & " " & prefijo & vbCrLf

                ' The id goes in as a parameter rather than as text, and LIMIT 1 keeps at most one
                ' row.
                .CommandText += " WHERE entidad_id = ?entidad_id LIMIT 1"
                .Parameters.AddWithValue("?entidad_id", entidad_id)


                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' With no match the instance is left as it was, so the caller cannot tell from the
                ' call whether a row was found.
                If Dt.Rows.Count > 0 Then
                    Me.CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub

#End Region


#Region "Inserts Updates Delete"

    ''' <summary>
    ''' Returns entidad_id as read after dbTABLAS.Insert, so any value set on the instance during
    ''' the insert is what the caller gets.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return entidad_id
    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return entidad_id
    End Function
    ''' <summary>
    ''' Update and Delete return dbTABLAS's Boolean unchanged; _tran is forwarded as given, and
    ''' Nothing is passed when it is omitted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region


End Class

Imports MySql.Data.MySqlClient

Imports modFunciones
Partial Public Class pago_detalle

#Region "Propiedades"

    Public Property id As Integer = 0
    Public Property cuota As Integer = 0
    Public Property importe As Decimal = 0
    Public Property vencimiento As Date = "1900-01-01 00:00:00"
    Public Property forma_pago_id As Integer = 0
    Public Property gasto_id As Integer = 0
    Public Property factura_id As Integer = 0
    Public Property EstadoFila As Char
#End Region

    Private _Factura As factura
    Private _Forma_pago As forma_pago
    Private _Gasto As gasto

    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Factura.FillByfactura(_factura_id, .getConn)
                    End With
                End If
                Return _Factura
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property
    Public Property Forma_pago As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                If _forma_pago_id > 0 Then
                   Dim FP As forma_pago = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = _forma_pago_id)
                    If FP IsNot Nothing Then
                        _Forma_pago = FP
                    End If
                End If
                Return _Forma_pago
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
    End Property
    Public Property Gasto As gasto
        Get
            If _Gasto Is Nothing Then
                _Gasto = New gasto
                If _gasto_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Gasto.FillBygasto(_gasto_id, .getConn)
                    End With
                End If
                Return _Gasto
            End If
            Return _Gasto
        End Get
        Set(value As gasto)
            _Gasto = value
        End Set
    End Property

#Region "CAMPOS"
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.cuota,p.importe,p.vencimiento,p.forma_pago_id,p.gasto_id,p.factura_id"
        End Get
    End Property
#End Region

    Public Function Clone() As pago_detalle
		Dim O As New pago_detalle
		O.id = id
		O.cuota = cuota
		O.importe = importe
		O.vencimiento = vencimiento
		O.forma_pago_id = forma_pago_id
		O.gasto_id = gasto_id
		O.factura_id = factura_id
        O.EstadoFila = EstadoFila
        Return O
	End Function
#Region "Funciones Generador"

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_detalle)

		Using Comm As New MySqlCommand
			Dim _Lista As New List(Of pago_detalle)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_detalle p"
            Comm.Connection = _Conexion
            Dim DtAdapter As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable
			DtAdapter.Fill(Dt)

			CargarLista(Dt, _Lista)
			Return _Lista

		End Using

	End Function
     
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_detalle)

		Using Comm As New MySqlCommand
			Dim _Lista As New List(Of pago_detalle)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_detalle p" & vbNewLine
            Comm.CommandText += "WHERE factura_id = ?factura_id"
            Comm.Parameters.AddWithValue("?factura_id", factura_id)
            Comm.Connection = _Conexion
            Dim DtAdapter As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable
			DtAdapter.Fill(Dt)

			CargarLista(Dt, _Lista)
			Return _Lista

		End Using

	End Function
     
    Public Shared Function FillListByForma_pago(ByVal forma_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_detalle)

		Using Comm As New MySqlCommand
			Dim _Lista As New List(Of pago_detalle)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_detalle p" & vbNewLine
            Comm.CommandText += "WHERE forma_pago_id = ?forma_pago_id"
            Comm.Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
            Comm.Connection = _Conexion
            Dim DtAdapter As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable
			DtAdapter.Fill(Dt)

			CargarLista(Dt, _Lista)
			Return _Lista

		End Using

	End Function
     
    Public Shared Function FillListByGasto(ByVal gasto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_detalle)

		Using Comm As New MySqlCommand
			Dim _Lista As New List(Of pago_detalle)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_detalle p" & vbNewLine
            Comm.CommandText += "WHERE gasto_id = ?gasto_id"
            Comm.Parameters.AddWithValue("?gasto_id", gasto_id)
            Comm.Connection = _Conexion
            Dim DtAdapter As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable
			DtAdapter.Fill(Dt)

			CargarLista(Dt, _Lista)
			Return _Lista

		End Using

	End Function
     
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_detalle))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New pago_detalle
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_detalle)
		If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
		If Fila("cuota") IsNot DBNull.Value Then O.cuota = Fila("cuota") Else O.cuota = 0
		If Fila("importe") IsNot DBNull.Value Then O.importe = Fila("importe") Else O.importe = 0
		If Fila("vencimiento") IsNot DBNull.Value Then O.vencimiento = DateTime.Parse(Fila("vencimiento").ToString) Else O.vencimiento = "1900-01-01 00:00:00"
		If Fila("forma_pago_id") IsNot DBNull.Value Then O.forma_pago_id = Fila("forma_pago_id") Else O.forma_pago_id = 0
		If Fila("gasto_id") IsNot DBNull.Value Then O.gasto_id = Fila("gasto_id") Else O.gasto_id = 0
		If Fila("factura_id") IsNot DBNull.Value Then O.factura_id = Fila("factura_id") Else O.factura_id = 0
    End Sub

    Public Sub FillBypago_detalle(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

		Using Comm As New MySqlCommand
			Comm.CommandText = "SELECT " & CAMPOS & " FROM pago_detalle p WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim DtAdapter As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable
			DtAdapter.Fill(Dt)

			If Dt.Rows.Count > 0 Then
				Dim Fila As DataRow = Dt.Rows(0)
				CargarFila(Fila, Me)
			End If
		End Using

    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If


            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "INSERT INTO pago_detalle (cuota,importe,vencimiento,forma_pago_id,gasto_id,factura_id) VALUES (?cuota,?importe,?vencimiento,?forma_pago_id,?gasto_id,?factura_id)"

                oParam = Comm.Parameters.Add("?cuota", MySqlDbType.UInt16, 3)
                oParam.Value = Me.cuota

                oParam = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                oParam.Value = Me.importe

                oParam = Comm.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                oParam.Value = Me.vencimiento

                oParam = Comm.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                oParam.Value = Me.forma_pago_id

                oParam = Comm.Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                If Me.gasto_id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.gasto_id
                End If

                oParam = Comm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If Me.factura_id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.factura_id
                End If

                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function


    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Comm.Transaction = tran
            Comm.Connection = _Conexion

            Try

                Comm.CommandText = "UPDATE pago_detalle SET cuota=?cuota,importe=?importe,vencimiento=?vencimiento,forma_pago_id=?forma_pago_id,gasto_id=?gasto_id,factura_id=?factura_id WHERE id=?id"

                oParam = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                oParam.Value = Me.id

                oParam = Comm.Parameters.Add("?cuota", MySqlDbType.UInt16, 3)
                oParam.Value = Me.cuota

                oParam = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                oParam.Value = Me.importe

                oParam = Comm.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                oParam.Value = Me.vencimiento

                oParam = Comm.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                oParam.Value = Me.forma_pago_id

                oParam = Comm.Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                If Me.gasto_id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.gasto_id
                End If

                oParam = Comm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If Me.factura_id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.factura_id
                End If

                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Comm.Transaction = tran
            Comm.Connection = _Conexion

            Try

                Comm.CommandText = "INSERT INTO pago_detalle (id,cuota,importe,vencimiento,forma_pago_id,gasto_id,factura_id) VALUES (?id,?cuota,?importe,?vencimiento,?forma_pago_id,?gasto_id,?factura_id)" & vbNewLine &
                " ON DUPLICATE KEY UPDATE cuota=?cuota,importe=?importe,vencimiento=?vencimiento,forma_pago_id=?forma_pago_id,gasto_id=?gasto_id,factura_id=?factura_id"

                oParam = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)

                If Me.id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.id
                End If

                oParam = Comm.Parameters.Add("?cuota", MySqlDbType.UInt16, 3)
                oParam.Value = Me.cuota

                oParam = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                oParam.Value = Me.importe

                oParam = Comm.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                oParam.Value = Me.vencimiento

                oParam = Comm.Parameters.Add("?forma_pago_id", MySqlDbType.UInt32, 10)
                oParam.Value = Me.forma_pago_id

                oParam = Comm.Parameters.Add("?gasto_id", MySqlDbType.UInt32, 10)
                If Me.gasto_id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.gasto_id
                End If

                oParam = Comm.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If Me.factura_id = 0 Then
                    oParam.Value = DBNull.Value
                Else
                    oParam.Value = Me.factura_id
                End If

                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            If Comm.LastInsertedId > 0 Then
                Me.id = Comm.LastInsertedId
            End If
            Return Me.id
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            Comm.Transaction = tran
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "DELETE FROM pago_detalle WHERE id=?id"

                Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = Me.id

                Comm.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

End Class

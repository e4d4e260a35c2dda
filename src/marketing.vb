' Adds a lookup that fills this object from the marketing row that a promocion's marketing_id
' points to. It reuses CargarFila, so NULL handling matches the other readers. With no match the
' object is left unchanged.
Imports MySql.Data.MySqlClient

Partial Public Class marketing
	#Region " Overloads "
	Public Sub FillByPromocion(promocion_id As Integer, ByRef _Conexion As MySqlConnection)
	
		Using Comando As New MySqlCommand
			With Comando
				.CommandText = "SELECT m.id as id,m.descripcion as descripcion,fecha FROM marketing m
 JOIN promocion p  ON p.marketing_id = m.id
 WHERE p.id = ?promocion_id
"
				.Parameters.AddWithValue("promocion_id", promocion_id)
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)
				End If
			End With
		End Using
		
	End Sub
	#End Region

	#Region " Metodos Modificador "

	#End Region
End Class

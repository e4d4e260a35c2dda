''' <summary>
''' The shared layer: a class mapped through dbTABLAS, its extra values, and the rules that the
''' table layer's users rest on.
''' </summary>
Public Class SharedTests

    Private Shared Function Escalar(conn As MySqlConnection, sql As String, valor As Object) As Object
        Using cmd As New MySqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("?v", valor)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub UnaClaseDbTablasInsertaCargaActualizaCopiaYBorra()
        Dim conn = Sesion.Conn()
        Dim linea = New Random().Next(100000, 999999)
        Dim o As New ordencompra_linea_comprobante_linea With {.ordencompra_linea_id = linea, .remito_linea_id = 5, .cantidad = 2.5D}

        Dim id = o.Insert(conn)
        Assert.True(id > 0)
        Assert.Equal(id, o.id)

        Dim leido As New ordencompra_linea_comprobante_linea
        leido.FillByordencompra_linea_comprobante_linea(id, conn)
        Assert.Equal(linea, leido.ordencompra_linea_id)
        Assert.Equal(5, leido.remito_linea_id)
        Assert.Equal(2.5D, leido.cantidad)

        leido.cantidad = 4
        Assert.True(leido.Update(conn))
        Assert.Equal(4D, ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(linea, conn).Single.cantidad)

        ' An upsert of a stored row updates it and keeps its key; of a new one, inserts it.
        leido.cantidad = 6
        Assert.Equal(id, leido.InsertUpdate(conn))
        Dim otro As New ordencompra_linea_comprobante_linea With {.ordencompra_linea_id = linea, .cantidad = 1}
        Dim otroId = otro.InsertUpdate(conn)
        Assert.True(otroId > id)
        Assert.Equal({1D, 6D}, ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(linea, conn).Select(Function(x) x.cantidad).OrderBy(Function(c) c))

        Dim copia = leido.Clone()
        Assert.NotSame(leido, copia)
        Assert.Equal(id, copia.id)
        Assert.Equal(6D, copia.cantidad)

        Assert.True(leido.Delete(conn))
        Assert.True(otro.Delete(conn))
        Assert.Empty(ordencompra_linea_comprobante_linea.FillListByOrdencompra_linea(linea, conn))
        Assert.False(leido.Delete(conn))
    End Sub

    <Fact>
    Public Sub UnValorVacioVaComoNullDondeLaColumnaLoAdmiteYVuelveVacio()
        Dim conn = Sesion.Conn()
        Dim o As New ordencompra_linea_comprobante_linea With {.ordencompra_linea_id = 1}
        Dim id = o.Insert(conn)
        Try
            ' factura_linea_id admits NULL: 0 goes in as NULL. cantidad does not: 0 goes in as 0.
            Assert.Equal(1L, Convert.ToInt64(Escalar(conn, "SELECT factura_linea_id IS NULL FROM ordencompra_linea_comprobante_linea WHERE id=?v", id)))
            Assert.Equal(0D, Convert.ToDecimal(Escalar(conn, "SELECT cantidad FROM ordencompra_linea_comprobante_linea WHERE id=?v", id)))
            Dim leido As New ordencompra_linea_comprobante_linea With {.factura_linea_id = 9}
            leido.FillByordencompra_linea_comprobante_linea(id, conn)
            Assert.Equal(0, leido.factura_linea_id)
        Finally
            o.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub UnValorExtraSeGuardaEnAdicionalesYLoLeeSfGetAdicional()
        Dim conn = Sesion.Conn()
        Dim s As New sucursal With {.nombre = "Prueba adicionales"}
        s.setAdicional("permiso", {"SIN_LOGIN", "OTRO"})
        s.setAdicional("orden", "3")
        s.setAdicional("orden", "4")
        Dim id = s.Insert(conn)
        Try
            Dim leida As New sucursal
            leida.FillBysucursal(id, conn)
            Assert.True(leida.hasAdicional("PERMISO", "SIN_LOGIN"))
            Assert.Equal("4", leida.getAdicional("orden"))
            Assert.Equal({"permiso", "orden"}, leida.vLstNombresAdicionales())
            Assert.Equal("", leida.getAdicional("no_esta"))
            Assert.Equal("SIN_LOGIN|OTRO", Escalar(conn, "SELECT sfGetAdicional(adicionales, 'permiso') FROM sucursal WHERE id=?v", id))
            leida.setAdicional("orden", "")
            Assert.Equal({"permiso"}, leida.vLstNombresAdicionales())
        Finally
            s.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaClaveQueNoEsAutoincrementalSeEscribeComoEstaYElUpsertLaRespeta()
        Dim conn = Sesion.Conn()
        Dim entidadId = New Random().Next(1000000, 9999999)
        Dim u As New usuario With {.entidad_id = entidadId, .ltj = "A"}
        Assert.Equal(entidadId, u.Insert(conn))
        Try
            u.ltj = "B"
            Assert.Equal(entidadId, u.InsertUpdate(conn))
            Dim leido As New usuario
            leido.FillByusuario(entidadId, conn)
            Assert.Equal(entidadId, leido.id)
            Assert.Equal("B", leido.ltj)
        Finally
            u.Delete(conn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaColumnaSinPropiedadQuedaEnManosDeLaBase()
        Dim conn = Sesion.Conn()
        ' log_acceso has an id column (auto-increment) and no id property: the row goes in, the
        ' database gives the key, and the class's own columns come back.
        Dim nombre = "prueba " & Guid.NewGuid.ToString("N")
        Dim l As New log_acceso With {.fechahora = New Date(2024, 5, 6, 7, 8, 9), .tipo = log_acceso.FORMULARIO, .nombre = nombre}
        l.Insert(conn)
        Dim leido = log_acceso.FillList(conn).Single(Function(x) x.nombre = nombre)
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), leido.fechahora)
        Assert.Equal("", leido.origen)
        Using cmd As New MySqlCommand("DELETE FROM log_acceso WHERE nombre=?n AND id > 0", conn)
            cmd.Parameters.AddWithValue("?n", nombre)
            Assert.Equal(1, cmd.ExecuteNonQuery())
        End Using
    End Sub

    <Fact>
    Public Sub UnParametroQueNoEstaSeGuardaConSuValorPorDefecto()
        Dim conn = Sesion.Conn()
        Dim nombre = "PRUEBA " & Guid.NewGuid.ToString("N")
        Assert.Equal("7", parametro.GetValor(nombre, "7", "Parámetro de prueba"))
        Assert.Equal("7", Convert.ToString(Escalar(conn, "SELECT valor FROM parametro WHERE nombre=?v", nombre)))
        parametro.SetValor(nombre, "9")
        Assert.Equal("9", parametro.GetValor(nombre, "7", "Parámetro de prueba"))
        Assert.Single(parametro.FillList(conn).FindAll(Function(p) p.nombre = nombre))
    End Sub

End Class

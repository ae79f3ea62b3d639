''' <summary>
''' Each test starts SQL Server's stand-in on a fresh SQLite file with src/schema.sql and its own rows,
''' points ABD's setting at it and calls a new RangoComprobante as a front end would.
''' </summary>
Public Class RangoComprobanteTests
    ''' <summary>
    ''' Each call writes the test's rows to a script next to a new temporary file and starts its own
    ''' server on a free port. Because ABD.Conexion is shared, the RangoComprobante and Leer calls
    ''' go to the server started last. This depends on the tests of one class not running at the
    ''' same time, which is xUnit's default.
    ''' </summary>
    Private Shared Function Nueva(filas As String) As RangoComprobante
        Dim archivo = Path.GetTempFileName(), datos = archivo & ".sql"
        File.WriteAllText(datos, filas)
        ' "schema.sql" is resolved against the current directory, so the schema must be present
        ' where the tests run. It runs before the data script, so the rows' tables already exist.
        Dim puerto = New Server(archivo, "schema.sql", datos).Start(0)
        ABD.Conexion = "Data Source=127.0.0.1," & puerto & ";User ID=prueba;Password=prueba"
        Return New RangoComprobante()
    End Function

    ''' <summary>Reads the database through the same client, for the checks.</summary>
    Private Shared Function Leer(sql As String) As DataTable
        Dim dt As New DataTable
        ' The adapter opens and closes its own connection, separate from any connection
        ' RangoComprobante holds.
        Call New SqlDataAdapter(sql, ABD.Conexion).Fill(dt)
        Return dt
    End Function

    ''' <summary>The rows as text: values joined by | and rows by ;.</summary>
    Private Shared Function Filas(dt As DataTable) As String
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(f) String.Join("|", f.ItemArray)))
    End Function

    <Fact>
    Public Sub Insertar_RegistraLaPcYRechazaLaIpRepetida()
        Dim r = Nueva("")
        Assert.True(r.Insertar("192.0.2.1", "Caja", "PC1", 7, 1, 3))
        ' Insertar's arguments run IP, description, name, user, company, branch. Passing Nothing
        ' for name and description must still store non-NULL values, as checked below.
        Assert.True(r.Insertar("192.0.2.2", Nothing, Nothing, 7, 1, 3))
        ' The repeated IP is rejected even with a different user and branch, so only the first two
        ' rows remain.
        Assert.False(r.Insertar("192.0.2.1", "Otra", "PC9", 8, 1, 4))
        Dim dt = Leer("SELECT IP, NOMBRE, DESCRIPCION, CODUSUARIO, CODSUCURSAL FROM PC WHERE CODEMPRESA = 1 ORDER BY IP")
        Assert.Equal("192.0.2.1|PC1|Caja|7|3;192.0.2.2|||7|3", Filas(dt))
        Assert.Equal(0, Leer("SELECT IP FROM PC WHERE FECGRA IS NULL OR NOMBRE IS NULL OR DESCRIPCION IS NULL").Rows.Count)
    End Sub

    <Fact>
    Public Sub Eliminar_BorraSoloLaPcDeLaEmpresa()
        ' The same IP is used in companies 1 and 2, so the delete must filter by company as well
        ' as by IP.
        Dim r = Nueva("INSERT INTO PC (CODEMPRESA, IP) VALUES (1, '192.0.2.1'), (2, '192.0.2.1'), (1, '192.0.2.2');")
        Assert.True(r.Eliminar("192.0.2.1", 1))
        Assert.Equal("1|192.0.2.2;2|192.0.2.1", Filas(Leer("SELECT CODEMPRESA, IP FROM PC ORDER BY CODEMPRESA")))
    End Sub

    <Fact>
    Public Sub Modificar_CambiaLaPcDeLaEmpresa()
        Dim r = Nueva("INSERT INTO PC VALUES (1, '192.0.2.1', 7, 1, 'PC1', 'Caja', NULL), (2, '192.0.2.1', 7, 1, 'PC1', 'Caja', NULL);")
        ' Modificar takes name before description, unlike Insertar. Only company 1's row changes;
        ' company 2's row with the same IP keeps 'PC1', 'Caja', 7 and 1.
        Assert.True(r.Modificar("192.0.2.1", "PC2", "Deposito", 8, 1, 2))
        Dim dt = Leer("SELECT CODEMPRESA, NOMBRE, DESCRIPCION, CODUSUARIO, CODSUCURSAL FROM PC ORDER BY CODEMPRESA")
        Assert.Equal("1|PC2|Deposito|8|2;2|PC1|Caja|7|1", Filas(dt))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_ListaLasPcPorSucursalEIp()
        Dim r = Nueva("INSERT INTO PC (CODEMPRESA, CODSUCURSAL, IP) VALUES (1, 2, '192.0.2.1'), (1, 1, '192.0.2.3'), (1, 1, '192.0.2.2'), (2, 1, '192.0.2.9');")
        Assert.Equal("192.0.2.2|1|1;192.0.2.3|1|1;192.0.2.1|2|1", Filas(r.DsRecorrerCodigo(1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_DaLaPcConSuSucursal()
        Dim r = Nueva("INSERT INTO PC VALUES (1, '192.0.2.1', 7, 1, 'PC1  ', 'Caja', NULL), (2, '192.0.2.1', 7, 1, 'PC9', 'Otra', NULL);" &
                      "INSERT INTO SUCURSAL VALUES (1, 1, 'Central', '001');")
        ' 'PC1  ' comes back trimmed to 'PC1'. The branch name and code are taken from SUCURSAL.
        Assert.Equal("192.0.2.1|PC1|Caja|1|Central|001", Filas(r.DsRecorrerDescripcion(1, "192.0.2.1", 1)))
    End Sub

    ''' <summary>Branches 1 to 3 of company 1, one of company 2, and ranges of both; type 99 does not exist.</summary>
    Private Const Rangos = "INSERT INTO SUCURSAL VALUES (1, 1, 'Central', '001'), (2, 1, 'Norte', '002'), (3, 1, 'Sur', '003'), (9, 2, 'Otra', '009');" &
        "INSERT INTO TIPOCOMPROBANTE VALUES (1, '01', 'Factura'), (2, '05', 'Nota de credito');" &
        "INSERT INTO RANGOSACTIVOS VALUES (10, 1, 1, 1, '192.0.2.1', 'Epson ', 1, 500, 20, '001', '12345678', '2027-03-31', 1)," &
        " (11, 1, 1, 2, '192.0.2.1', NULL, 1, 100, 0, NULL, NULL, NULL, 0), (12, 1, 1, 99, '192.0.2.1', NULL, 1, 9, 0, NULL, NULL, NULL, 1)," &
        " (13, 1, 2, 1, '192.0.2.2', NULL, 1, 9, 0, NULL, NULL, NULL, 1), (20, 2, 9, 1, '192.0.2.9', NULL, 1, 9, 0, NULL, NULL, NULL, 1);"

    <Fact>
    Public Sub DsRecorrerCodigoRANGOSACTIVOS_ListaTodasLasSucursales()
        ' Branch 3 has no range but is still listed, and company 2's branch 9 is not.
        Assert.Equal("1;2;3", Filas(Nueva(Rangos).DsRecorrerCodigoRANGOSACTIVOS(1)))
    End Sub

    <Fact>
    Public Sub recorrer_RANGOSACTIVOS_DaUnaFilaPorRango()
        ' Ranges 10, 11 and 12 belong to branch 1 and range 13 to branch 2, hence 1;1;1;2. Range
        ' 20 of company 2 is left out.
        Assert.Equal("1;1;1;2", Filas(Nueva(Rangos).recorrer_RANGOSACTIVOS(1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionRANGOSACTIVOS_DaLaSucursalPorCadaRango()
        ' Branch 1 repeats once for each of its three ranges, including range 12, whose type 99
        ' has no TIPOCOMPROBANTE row.
        Assert.Equal("1|Central|001;1|Central|001;1|Central|001", Filas(Nueva(Rangos).DsRecorrerDescripcionRANGOSACTIVOS(1, 1)))
    End Sub

    <Fact>
    Public Sub PANTALLA_RANGOS_MuestraLosRangosDeLaSucursal()
        Dim dt = Nueva(Rangos).PANTALLA_RANGOS(1, 1)
        ' The view is sorted so that the assertion does not depend on the order in which the query
        ' returns rows.
        dt.DefaultView.Sort = "CODRANGO"
        ' Range 12 is absent because its type 99 matches no TIPOCOMPROBANTE row. 'Epson ' is
        ' trimmed, '2027-03-31' is shown as 31/03/2027, the flags 1 and 0 become SI and NO, and
        ' NULLs show empty.
        Assert.Equal("1|01|Factura|Epson|1|500|20|Central|1|001|192.0.2.1|001|12345678|31/03/2027|SI|10;" &
                     "2|05|Nota de credito||1|100|0|Central|1|001|192.0.2.1||||NO|11", Filas(dt.DefaultView.ToTable()))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionRANGOSACTIVOS_BUSCAR_DaLaSucursalDelRango()
        ' Range 13 lies in branch 2, so Norte is returned.
        Assert.Equal("2|Norte|002", Filas(Nueva(Rangos).DsRecorrerDescripcionRANGOSACTIVOS_BUSCAR(13, 1)))
    End Sub

    ''' <summary>Suppliers 1 and 2 of company 1 hold stamps (2 twice, with no APELLIDO), 3 none; 9 is of company 2.</summary>
    Private Const Proveedores = "INSERT INTO PROVEEDOR VALUES (1, 1, '80001', 'Ana ', 'Gomez  '), (2, 1, '80002', 'Luis', NULL)," &
        " (3, 1, '80003', 'Sin', 'Timbre'), (9, 2, '80009', 'Otra', 'Empresa');" &
        "INSERT INTO PROVEEDORTIMBRADO VALUES (1, 1), (2, 1), (2, 1), (9, 2);"

    <Fact>
    Public Sub DsRecorrerCodigoPROVEEDORTIMBRADO_ListaTodosLosProveedores()
        ' Supplier 3 has no stamp but is still listed, while supplier 9 of company 2 is not.
        Assert.Equal("1;2;3", Filas(Nueva(Proveedores).DsRecorrerCodigoPROVEEDORTIMBRADO(1)))
    End Sub

    <Fact>
    Public Sub recorrer_PROVEEDORTIMBRADO_DaUnaFilaPorTimbrado()
        ' Supplier 2's two stamp rows give it two result rows.
        Assert.Equal("1;2;2", Filas(Nueva(Proveedores).recorrer_PROVEEDORTIMBRADO(1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionPROVEEDORTIMBRADO_UneNombreYApellido()
        Dim r = Nueva(Proveedores)
        ' 'Ana ' and 'Gomez  ' are trimmed and joined with one space.
        Assert.Equal("1|Ana Gomez|80001", Filas(r.DsRecorrerDescripcionPROVEEDORTIMBRADO(1, 1)))
        Dim dt = r.DsRecorrerDescripcionPROVEEDORTIMBRADO(2, 1)
        ' For supplier 2, 'Luis' joined to a NULL APELLIDO gives NULL, which shows empty. The row
        ' appears twice, once for each stamp.
        Assert.Equal("2||80002;2||80002", Filas(dt))
        Assert.True(IsDBNull(dt.Rows(0)("APELLIDO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionPROVEEDORTIMBRADO_BUSCAR_DaElApellido()
        ' Only the trimmed APELLIDO is returned, without NOMBRE.
        Assert.Equal("1|Gomez|80001", Filas(Nueva(Proveedores).DsRecorrerDescripcionPROVEEDORTIMBRADO_BUSCAR(1, 1)))
    End Sub
End Class

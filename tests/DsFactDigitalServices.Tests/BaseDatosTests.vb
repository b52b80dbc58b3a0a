Imports System.Data.SqlClient

''' <summary>
''' The lookups along the program's own path: configuracion.ini, LeerArchivoConfiguracionBD,
''' CadenaConex, BaseDatos and the SQL Server stand-in, one with the rows of datos.sql and one with
''' the schema alone.
''' </summary>
Public Class BaseDatosTests

    Private Shared ReadOnly PuertoConDatos As Integer = IniciarStandIn("schema.sql", "datos.sql")
    Private Shared ReadOnly PuertoVacio As Integer = IniciarStandIn("schema.sql")

    Private Shared Function IniciarStandIn(ByVal ParamArray scripts() As String) As Integer
        Dim servidor As New Stubs.SqlServerStandIn(0, Path.GetTempFileName())
        For Each script In scripts
            servidor.EjecutarScript(File.ReadAllText(script))
        Next
        Return servidor.Iniciar()
    End Function

    Private Shared Sub Conectar(ByVal puerto As Integer)
        File.WriteAllLines(ServicioTests.ARCHIVO_CONFIG, {"127.0.0.1," & puerto, "SaintDB", "sa", ServicioTests.CLAVE_CIFRADA, "False"})
        LeerArchivoConfiguracionBD()
    End Sub

    <Fact>
    Public Sub DatosSaint_SinFilaConservanSuValor()
        Conectar(PuertoConDatos)
        BuscarDatosSaint(CadenaConex)
        Assert.Equal("Empresa Demo", NombreSaint)
        Assert.Equal("SN-123", LicSaint)
        Assert.Equal("SN-123", LicSucursal)
        Assert.Equal(36.5, Factor)
        Assert.Equal(40.25, Factorm)
        Assert.Equal(9, VersionSaint)
        Assert.Equal(36.5, BuscarFactor())

        Conectar(PuertoVacio)
        BuscarDatosSaint(CadenaConex)
        Assert.Equal("Empresa Demo", NombreSaint)
        Assert.Equal(40.25, Factorm)
        Assert.Equal(9, VersionSaint)
        Assert.Equal(1, BuscarFactor())
    End Sub

    <Fact>
    Public Sub AjustesDeSincronizacion_SinFilaDanSusValoresPorDefecto()
        Conectar(PuertoConDatos)
        Assert.Equal(3, BuscarPrecioSinc())
        Assert.Equal("01", CodUbicSinc)
        Assert.Equal("V01", CodVendSinc)
        Assert.Equal("RIF", billing_tipodoc)
        Assert.Equal("J-123", billing_doc)
        Assert.False(incluirIva)
        Assert.True(conExistenSinc AndAlso esProdActivoSinc AndAlso esDescrip2 AndAlso esDescrip3)
        Assert.True(esUsdRef AndAlso esSaintRest AndAlso esDsPrecio AndAlso esBdUsd)
        Assert.Equal("ck_demo", BuscarTokenKey())
        Assert.Equal("cs_demo", BuscarTokenSecret())

        Conectar(PuertoVacio)
        Assert.Equal(1, BuscarPrecioSinc())
        Assert.Equal("01", CodUbicSinc)
        Assert.Equal("", BuscarTokenKey())
        Assert.Equal("", BuscarTokenSecret())
    End Sub

    <Fact>
    Public Sub DatosDeProducto_TamanoFechaPublicacionExistencia()
        Conectar(PuertoConDatos)
        Assert.Equal({"document", "normal", "medium", "big", "pallet", "document", "document", "document"},
                     {"P0", "P1", "P2", "P3", "P4", "P9", "PN", "NOEXISTE"}.Select(AddressOf Buscar_Size_Reference))
        Assert.Equal("2023-07-01", Buscar_Fecha_Activacion("P1"))
        Assert.Equal("2030-12-31", Buscar_Fecha_Activacion("P2"))
        Assert.Equal("2030-12-31", Buscar_Fecha_Activacion("P0"))
        Assert.True(buscarPublicar("P1"))
        Assert.False(buscarPublicar("P2"))
        Assert.False(buscarPublicar("NOEXISTE"))
        Assert.Equal(7.5, buscarExistenciaDepositos("P1"))
        Assert.Equal(0, buscarExistenciaDepositos("NOEXISTE"))
        Assert.True(ExisteProd("P1"))
        Assert.False(ExisteProd("P2"))
        Assert.Equal(77, BuscarSubCategoria_Id(3))
        Assert.Equal(0, BuscarSubCategoria_Id(4))
    End Sub

    <Fact>
    Public Sub DatosDeProducto_Descripciones()
        Conectar(PuertoConDatos)
        Assert.Equal("Producto uno", buscarDescripcion("P1"))
        Assert.Equal("Corta uno", buscarDescripcionCorta("P1"))
        Assert.Equal("Amplia uno", buscarDescripcionAmplia("P1"))
        Assert.Equal("", buscarDescripcion("P2"))
        Assert.Equal("", buscarDescripcionCorta("P2"))
        Assert.Equal("", buscarDescripcionAmplia("P2"))
        Assert.Null(buscarDescripcion("NOEXISTE"))
        Assert.Null(buscarDescripcionCorta("NOEXISTE"))
        Assert.Null(buscarDescripcionAmplia("NOEXISTE"))
        Assert.Equal("Bota O'Neil", buscarDescripcion("O'NEIL"))
        Assert.Equal("pallet", Buscar_Size_Reference("O'NEIL"))
    End Sub

    <Fact>
    Public Sub DatosDeFacturaDigital()
        Conectar(PuertoConDatos)
        Assert.Equal({"G", "R", "EXO", "E"}, {1, 2, 3, 4}.Select(AddressOf buscarCodigoImpuesto))
        Assert.Equal("Gracias por su compra en Empresa De", buscarBannerFac())
        Assert.Equal("Nota de credito emitida por Empresa", buscarBannerNC())
        Assert.Equal("Nota de debito", buscarBannerND())
        Assert.Equal(String.Concat(Enumerable.Repeat("0123456789", 28)).Substring(0, 255), buscarMensajeNC())

        Conectar(PuertoVacio)
        Assert.Equal("", buscarBannerFac())
        Assert.Equal("", buscarBannerNC())
        Assert.Equal("", buscarBannerND())
        Assert.Equal("", buscarMensajeNC())
    End Sub

    <Fact>
    Public Sub IngOpSyncher_GuardaOperacionClaveYDatos()
        Conectar(PuertoVacio)
        IngOpSyncher(7, "O'NEIL", "{'nombre':'Bota O''Neil'}")

        Dim dt = BaseDatos.HacerQuery("SELECT operacion, clave, data FROM syncher_buffer", CadenaConex)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(7L, dt.Rows(0)("operacion"))
        Assert.Equal("O'NEIL", dt.Rows(0)("clave"))
        Assert.Equal("{'nombre':'Bota O''Neil'}", dt.Rows(0)("data"))
    End Sub

    <Fact>
    Public Sub SentenciaRechazada_LlegaComoExcepcion()
        Conectar(PuertoConDatos)
        Assert.Throws(Of SqlException)(Sub() BaseDatos.NonQuery("INSERT INTO tabla_inexistente VALUES (1)", CadenaConex))
    End Sub

End Class

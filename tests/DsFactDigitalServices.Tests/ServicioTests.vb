<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The start of the service and the configuration readers. Under Mono each Windows path of the
''' code is one file name in the working directory.
''' </summary>
Public Class ServicioTests

    Friend Const ARCHIVO_CONFIG As String = "C:\Saint\DsFactDigital\configuracion.ini"
    Friend Const ARCHIVO_HORA As String = "C:\DsWooCommerce\horasyncher.ini"
    Friend Const ARCHIVO_LOG As String = "C:\Saint\DsFactDigital\DsFactDigital_Log.txt"
    ' "secreto", encrypted with the key text of ModulePrincipal's wrapper.
    Friend Const CLAVE_CIFRADA As String = "lu6dyRITpk1TL01bcGG9Kw=="

    Private Class ServicioDePrueba
        Inherits ServicioDsFactDigital

        Public Sub Iniciar()
            OnStart(New String() {})
        End Sub
    End Class

    <Fact>
    Public Sub OnStart_LeeLaConfiguracionYRegistraElInicio()
        File.WriteAllLines(ARCHIVO_CONFIG, {"srv,1433", "SaintDB", "usuario", CLAVE_CIFRADA, "True"})
        File.WriteAllLines(ARCHIVO_HORA, {"08:30", "\\sucursal\ruta"})
        File.Delete(ARCHIVO_LOG)

        Dim servicio As New ServicioDePrueba
        Assert.Equal("DsFactDigitalServices", servicio.ServiceName)
        servicio.Iniciar()

        Assert.Equal("Data Source=srv,1433;Initial Catalog=SaintDB;User ID =usuario;Password=secreto", CadenaConex)
        Assert.True(tipoEstacion)
        Assert.Equal("08:30", varHoraSyncher)
        Assert.Equal("\\sucursal\ruta", varRutaSucursal)
        Dim lineas = File.ReadAllLines(ARCHIVO_LOG)
        Assert.Single(lineas)
        Assert.Contains("srv,1433", lineas(0))
        Assert.Contains("SaintDB", lineas(0))
        Assert.DoesNotContain("secreto", lineas(0))
    End Sub

    <Fact>
    Public Sub QuintaLineaNoBooleana_ConservaLoLeidoYArmaLaCadena()
        tipoEstacion = False
        File.WriteAllLines(ARCHIVO_CONFIG, {"srv2", "OtraBD", "usr2", CLAVE_CIFRADA, "quizas"})

        LeerArchivoConfiguracionBD()

        Assert.False(tipoEstacion)
        Assert.Equal("Data Source=srv2;Initial Catalog=OtraBD;User ID =usr2;Password=secreto", CadenaConex)
    End Sub

    <Fact>
    Public Sub SinHoraSyncher_SesentaSegundosYAhora()
        File.Delete(ARCHIVO_HORA)
        varRutaSucursal = "ruta anterior"

        LeerArchivoHoraSyncher()

        Assert.Equal("60000", varTiempo)
        Assert.Equal("", varRutaSucursal)
        Assert.InRange(CDate(varHoraSyncher), Now.AddMinutes(-1), Now)
    End Sub

End Class

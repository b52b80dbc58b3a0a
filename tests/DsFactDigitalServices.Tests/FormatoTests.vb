Imports System.Net

''' <summary>
''' The log, the text and date formatting, and the machine address.
''' </summary>
Public Class FormatoTests

    <Fact>
    Public Sub RegistrarLog_AgregaUnaLineaPorLlamada()
        File.WriteAllLines(ServicioTests.ARCHIVO_LOG, {"linea previa"})
        RegistrarLog("uno")
        RegistrarLog("dos")
        Assert.Equal({"linea previa", "uno", "dos"}, File.ReadAllLines(ServicioTests.ARCHIVO_LOG))
    End Sub

    <Fact>
    Public Sub FormatoDeTextoYFechas()
        Assert.Equal("2024-03-15", FechaMysql("2024/03/15"))
        Assert.Equal("2024-03-15", FechaMysql("15/03/2024"))
        Assert.Equal("a  b", EliminarSaltosLinea("a" & vbCrLf & "b", " "))
        Assert.Equal({"00000001", "00000012", "00000123", "00001234", "00012345", "00123456", "01234567", "12345678", "123456789", ""},
                     {"1", "12", "123", "1234", "12345", "123456", "1234567", "12345678", "123456789", ""}.Select(AddressOf RellenarEspacios))
        Assert.True(EsEmailValido("  ventas@empresa.com.ve "))
        Assert.False(EsEmailValido("   "))
        Assert.False(EsEmailValido("ventas@empresa.v"))
        Assert.Equal("a%26b%25c d", parseString("a&b%c d"))
        Assert.Equal("a%20b.c-d%2F", parseStringSync("a b.c-d/"))
        Assert.Equal("a%0Ab%09c", parseStringSync("a" & vbLf & "b" & vbTab & "c"))
    End Sub

    <Fact>
    Public Sub ObtenerDatosMaquina_DaLaUltimaDireccionDelEquipo()
        Dim direcciones = Dns.GetHostEntry(Dns.GetHostName()).AddressList
        Assert.Equal(direcciones.Last().ToString(), ObtenerDatosMaquina())
    End Sub

End Class

Imports System.Net
Imports System.Threading.Tasks

''' <summary>
''' The HTTP helpers against an HttpListener on 127.0.0.1.
''' </summary>
Public Class InternetTests

    Private Shared Function PuertoLibre() As Integer
        Dim escucha As New Sockets.TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        PuertoLibre = CType(escucha.LocalEndpoint, IPEndPoint).Port
        escucha.Stop()
    End Function

    ''' <summary>
    ''' Answers one request with the given handler and returns the address it listens on.
    ''' </summary>
    Private Shared Function Servir(ByVal responder As Action(Of HttpListenerContext),
                                   Optional ByVal esquema As AuthenticationSchemes = AuthenticationSchemes.Anonymous) As String
        Dim url = "http://127.0.0.1:" & PuertoLibre() & "/"
        Dim servidor As New HttpListener With {.AuthenticationSchemes = esquema}
        servidor.Prefixes.Add(url)
        servidor.Start()
        Task.Run(Sub()
                     Dim contexto = servidor.GetContext()
                     responder(contexto)
                     contexto.Response.Close()
                 End Sub)
        Return url & "archivo.txt"
    End Function

    Private Shared Sub Escribir(ByVal contexto As HttpListenerContext, ByVal texto As String)
        Dim datos = Text.Encoding.UTF8.GetBytes(texto)
        contexto.Response.OutputStream.Write(datos, 0, datos.Length)
    End Sub

    Private Shared Function Leer(ByVal contexto As HttpListenerContext) As String
        Return New StreamReader(contexto.Request.InputStream).ReadToEnd()
    End Function

    <Fact>
    Public Sub GetResponsePost_EnviaElFormularioYGuardaLaRespuesta()
        Dim metodo = "", tipo = "", cuerpo = ""
        Dim url = Servir(Sub(c)
                             metodo = c.Request.HttpMethod
                             tipo = c.Request.ContentType
                             cuerpo = Leer(c)
                             Escribir(c, "respuesta ok")
                         End Sub)

        Assert.Equal("respuesta ok", GetResponse_POST(url, "a=1&b=dos"))
        Assert.Equal("respuesta ok", MensajeError)
        Assert.Equal("POST", metodo)
        Assert.Equal("application/x-www-form-urlencoded", tipo)
        Assert.Equal("a=1&b=dos", cuerpo)
    End Sub

    <Fact>
    Public Sub GetResponsePost_ServidorQueRechaza_LanzaExcepcion()
        Dim url = Servir(Sub(c) c.Response.StatusCode = 500)
        Dim ex = Assert.Throws(Of WebException)(Function() GetResponse_POST(url, "a=1"))
        Assert.Equal(HttpStatusCode.InternalServerError, CType(ex.Response, HttpWebResponse).StatusCode)
    End Sub

    <Fact>
    Public Sub DescargarArchivo_SobrescribeElDestino_YSinServidorDaFalse()
        Dim destino = Path.GetTempFileName()
        File.WriteAllText(destino, "contenido anterior")
        Dim url = Servir(Sub(c) Escribir(c, "contenido nuevo"))

        Assert.True(Descargar_Archivo(url, destino))
        Assert.Equal("contenido nuevo", File.ReadAllText(destino))
        Assert.False(Descargar_Archivo("http://127.0.0.1:" & PuertoLibre() & "/archivo.txt", destino))
    End Sub

    <Fact>
    Public Sub CargarArchivo_EntregaElArchivoConLasCredenciales_YRechazoDaFalse()
        Dim origen = Path.GetTempFileName()
        File.WriteAllText(origen, "factura 0001")
        Dim usuario = "", clave = "", cuerpo = ""
        Dim url = Servir(Sub(c)
                             Dim identidad = CType(c.User.Identity, HttpListenerBasicIdentity)
                             usuario = identidad.Name
                             clave = identidad.Password
                             cuerpo = Leer(c)
                         End Sub, AuthenticationSchemes.Basic)

        Assert.True(Cargar_Archivo(url, origen, "usuario", "clave"))
        Assert.Equal("usuario", usuario)
        Assert.Equal("clave", clave)
        Assert.Contains("factura 0001", cuerpo)

        url = Servir(Sub(c) c.Response.StatusCode = 403)
        Assert.False(Cargar_Archivo(url, origen, "usuario", "clave"))
    End Sub

End Class

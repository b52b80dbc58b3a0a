''' <summary>
''' The Windows service that ProjectInstaller installs. OnStart reads the configuration before
''' anything else, as every lookup depends on CadenaConex.
''' </summary>
Public Class ServicioDsFactDigital
    Inherits ServiceBase

    Public Sub New()
        ServiceName = "DsFactDigitalServices"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New ServicioDsFactDigital)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        LeerArchivoConfiguracionBD()
        LeerArchivoHoraSyncher()
        RegistrarLog(Now & " Servicio DsFactDigitalServices iniciado. Servidor: " & BDServerTelreLia & ", base de datos: " & BDNameTelreLia)
    End Sub

End Class

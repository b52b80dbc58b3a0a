Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Net

Module ModuloInternet

    ''' <summary>
    ''' Any error is turned into False instead of an exception. The timeout is 5000 ms, and an
    ''' existing destination file is overwritten.
    ''' </summary>
    Public Function Descargar_Archivo(ByVal Url As String, ByVal Path_Destino As String) As Boolean
        On Error Resume Next
        My.Computer.Network.DownloadFile(Url, Path_Destino, "", "", True, 5000, True)
        If Err.Number = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses a 5000 ms timeout. Any exception gives False, and the exception detail is discarded.
    ''' </summary>
    Public Function Cargar_Archivo(ByVal Url As String, ByVal Path_Archivo As String, _
                                   ByVal usuario As String, ByVal password As String) As Boolean
        Try
            My.Computer.Network.UploadFile(Path_Archivo, Url, usuario, _
                                           password, True, 5000, FileIO.UICancelOption.DoNothing)
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Hacer_Ping(ByVal URL As String) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Expect100Continue is turned off, so the body goes out without waiting for a 100 reply. Data
    ''' has to be form-encoded already. A non-success status throws from GetResponse before anything
    ''' is read.
    ''' </summary>
    Public Function GetResponse_POST(ByVal Url As String, ByVal Data As String) As String

        ServicePointManager.Expect100Continue = False

        Dim request As WebRequest = WebRequest.Create(Url)
        ' Set the Method property of the request to POST.
        request.Method = "POST"
        ' Create POST data and convert it to a byte array.
        Dim postData As String = Data
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        ' Set the ContentType property of the WebRequest.
        request.ContentType = "application/x-www-form-urlencoded"
        ' Set the ContentLength property of the WebRequest.
        request.ContentLength = byteArray.Length
        ' Get the request stream.
        Dim dataStream As Stream = request.GetRequestStream()
        ' Write the data to the request stream.
        dataStream.Write(byteArray, 0, byteArray.Length)
        ' Close the Stream object.
        dataStream.Close()
        ' Get the response.
        Dim response As WebResponse = request.GetResponse()
        Try
            ' Display the status.
            Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)
            ' Get the stream containing content returned by the server.
            dataStream = response.GetResponseStream()
            ' Open the stream using a StreamReader for easy access.
            Dim reader As New StreamReader(dataStream)
            ' Read the content.

            Dim responseFromServer As String = reader.ReadToEnd()
            ' Display the content.
            Console.WriteLine(responseFromServer)
            ' Holds the last response body, overwritten on every call.
            MensajeError = responseFromServer
            ' Clean up the streams.
            reader.Close()
            dataStream.Close()
            Return responseFromServer
        Finally
            response.Close()
        End Try

    End Function

    ''' <summary>
    ''' Appends one line per call and creates the file if it is missing. The folder must already
    ''' exist.
    ''' </summary>
    Public Sub RegistrarLog(ByVal varMensaje As String)
        Dim strRuta As String = "C:\Saint\DsFactDigital\DsFactDigital_Log.txt"

        'Crear nuestro StreamWriter, para agregar la información
        'al archivo de log
        Dim swrData As StreamWriter = File.AppendText(strRuta)


        'Escribimos el mensaje
        swrData.WriteLine(varMensaje)


        'Limpiamos el buffer del Streamwriter
        swrData.Flush()

        'Cerrar el archivo
        swrData.Close()
    End Sub


End Module

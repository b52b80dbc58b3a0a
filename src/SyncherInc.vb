' Queues sync operations and percent-encodes text. IngOpSyncher inserts an operation code, key and
' payload into syncher_buffer through CadenaConex, doubling single quotes first. parseString
' encodes only '%', '&' and characters above code 127. parseStringSync encodes everything except
' letters, digits, '.' and '-'.
Imports System.Web
Imports System.Security.Cryptography
Module SyncherInc

    Public varLineaTracking As String = ""
    Public varLineaGuiaDetalle As String = ""
    Dim clave As String = ""
    Dim res As String = ""

    Public Sub IngOpSyncher(ByVal codoperacion As Integer, ByVal clave As String, ByVal Data As String)
        Dim strQuery As String = ""

        ' Doubling quotes keeps a value such as O'Neil from ending the SQL literal early.
        clave = Replace(clave, "'", "''")
        Data = Replace(Data, "'", "''")

        strQuery = "INSERT INTO syncher_buffer (operacion, clave, data) VALUES ('" & codoperacion & "','" & clave & "','" & Data & "')"

        BaseDatos.NonQuery(strQuery, CadenaConex)

    End Sub

    Function parseString(ByVal elstring As String) As String
        Dim ret As String = ""
        Dim char1 As String = ""
        Dim char2 As String = ""
        Dim i As Integer = 0

        char2 = "%&"

        For i = 1 To Len(elstring)
            char1 = Mid(elstring, i, 1)
            ' Hex is not padded here. '%' becomes "%25" and '&' becomes "%26", and any code above
            ' 127 already has two hex digits.
            If Asc(char1) > 127 Or InStr(char2, char1) > 0 Then
                ret = ret & "%" & Hex(Asc(char1))
            Else
                ret = ret & char1
            End If
        Next
        parseString = ret
    End Function


    Function parseStringSync(ByVal elstring As String) As String
        Dim ret As String = ""
        Dim char1 As String = ""
        Dim char2 As String = ""
        Dim i As Integer = 0

        char2 = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789.-"

        For i = 1 To Len(elstring)
            char1 = Mid(elstring, i, 1)
            If (InStr(char2, char1) = 0) Then
                ' Padding keeps low codes at two digits. A space becomes "%20" and a line feed
                ' becomes "%0A".
                ret = ret & "%" & Hex(Asc(char1)).PadLeft(2, "0"c)
            Else
                ret = ret & char1
            End If
        Next
        parseStringSync = ret
    End Function

End Module

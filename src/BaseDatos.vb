Imports System.Data.SqlClient

''' <summary>
''' SQL Server access for the lookups. Each call opens its own connection on the connection string
''' it is given and closes it again; errors reach the caller.
''' </summary>
Public Class BaseDatos

    Public Shared Function HacerQuery(ByVal strQuery As String, ByVal strConexion As String) As DataTable
        Dim dtResultado As New DataTable
        Using objConexion As New SqlConnection(strConexion)
            Dim objAdaptador As New SqlDataAdapter(strQuery, objConexion)
            objAdaptador.Fill(dtResultado)
        End Using
        Return dtResultado
    End Function

    Public Shared Sub NonQuery(ByVal strQuery As String, ByVal strConexion As String)
        Using objConexion As New SqlConnection(strConexion)
            objConexion.Open()
            Dim objComando As New SqlCommand(strQuery, objConexion)
            objComando.ExecuteNonQuery()
        End Using
    End Sub

End Class

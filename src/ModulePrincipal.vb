' Holds the process-wide settings and shared lookups. LeerArchivoConfiguracionBD fills the
' database fields from a local ini file and builds CadenaConex. Every lookup except
' BuscarDatosSaint passes CadenaConex to BaseDatos.HacerQuery, so that routine must run first.
' Each lookup reads at most the first row of its result and returns a fixed default when there is
' none. BuscarDatosSaint and BuscarPrecioSinc store what they read in the public fields here
' instead of only returning it. The last group of functions formats strings and dates.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO

Module ModulePrincipal

    Public Cnn As New SqlConnection

    'Bases de datos 
    Public BDServerTelreLia As String = ""
    Public BDNameTelreLia As String = ""
    Public BDUserTelreLia As String = ""
    Public BDpassTelreLia As String = ""
    Public BDPortTelreLia As String = ""
    Public tipoEstacion As Boolean = False
    Public BDServerSyncher As String = ""
    Public BDNameSyncher As String = ""
    Public BDUserSyncher As String = ""
    Public BDpassSyncher As String = ""
    Public BDPortSyncher As String = ""
    Public BDRespaldo As String = ""
    Public BDIntervalo As String = ""
    Public BDPath_PHP As String = ""
    Public BDLogin As String = ""
    Public BDClave As String = ""

    ' Cadena de Conexion 

    Public CadenaConex = ""
    ''' <summary>
    ''' These fields are declared without a type, so they hold Object values. CadenaConex is the
    ''' only one of the three assigned in this module.
    ''' </summary>
    Public CadenaConexSucursales = ""
    Public CadenaConexBDSyncher = ""

    Public wrapper As New Simple3Des("CLAVE_3DES_PLACEHOLDER")

    Public Cnnn As New SqlConnection
    Public strSqlSelect As SqlCommand

    Public MensajeError As String = ""

    'Global Google Maps 
    Public varUrl As String = ""
    Public varTiempo As String = ""
    'Global Saint
    Public LicSaint As String = ""
    Public LicSucursal As String = ""
    Public NombreSaint As String = ""
    Public NombreSaintSucursal As String = ""
    Public VersionSaint As Integer = 0
    Public Factor As Double = 0.0
	Public Factorm As Double = 0.0
    'Global WEB
    Public FechaActivacionWEB2 As String = ""
    Public FechaVencimientoWEB2 As String = ""
    Public FechaDiaWEB2 As String = ""
    Public FechaActivacionWEB As DateTime
    Public FechaVencimientoWEB As DateTime
    Public FechaDiaWEB As DateTime
    Public FechaVerifyWEB As DateTime
    Public varDiasActivos As Integer = 0
    Public CodUsuarioWEB As Integer = 0
    Public UrlWeb As String = "http://admlicencia.example/"
    'Global Pyme License 
    Public DiasDisponibles As Integer = 0
    Public varTipoServidor As Integer
    Public valor As String = ""

    'Varaibles Gobales para la Sync
    Public varHoraSyncher As String = ""
    Public varRutaSucursal As String = ""
    'variable token de woocommerce
    Public Token As String = ""

    'variables para la sincro de woocommerce
    Public PrecioSinc As Integer = 1
    Public CodUbicSinc As String = ""
    Public conExistenSinc As Boolean = False
    Public esProdActivoSinc As Boolean = False
    Public incluirIva As Boolean = True
    Public esDescrip2 As Boolean = False
    Public esDescrip3 As Boolean = False
    Public CodVendSinc As String = ""
    Public consumer_key As String = ""
    Public consumer_secret As String = ""
    Public billing_tipodoc As String = ""
    Public billing_doc As String = ""
    Public esUsdRef As Boolean = False
    Public esSaintRest As Boolean = False
	Public esDsPrecio As Boolean = False
    Public esBdUsd As Boolean = False

    'Funciones y Procedimientos globales 
    Public Sub LeerArchivoConfiguracionBD()
        ' When this file is missing, nothing is assigned, and CadenaConex keeps its previous
        ' value, which starts as "".
        Dim strRuta As String = "C:\Saint\DsFactDigital\configuracion.ini"

        If Not File.Exists(strRuta) Then
        Else

            Dim objReader As New StreamReader(strRuta)

            ' The file is read positionally: server, database name, user, encrypted password and
            ' the station flag, one per line. The port and the second database's fields are not
            ' read here.
            Try
                BDServerTelreLia = objReader.ReadLine
                BDNameTelreLia = objReader.ReadLine
                BDUserTelreLia = objReader.ReadLine
                BDpassTelreLia = EncryptionHelper.Decrypt(objReader.ReadLine)
                ' The text line is implicitly converted to Boolean. A value that cannot be
                ' converted throws, and the Catch logs it.
                tipoEstacion = objReader.ReadLine

            Catch ex As Exception
                objReader.Close()
                RegistrarLog(Now & " Error al leer configuracion.ini: " & ex.Message)
            End Try

            ' Built even after a read failure, from whatever fields were assigned. BDPortTelreLia
            ' is not part of this string.
            CadenaConex = "Data Source=" & BDServerTelreLia & ";Initial Catalog=" & BDNameTelreLia & ";User ID =" & BDUserTelreLia & ";Password=" & BDpassTelreLia & ""
            objReader.Close()
        End If
    End Sub

    ''' <summary>
    ''' Loads the sync time and branch path from a second ini file.
    ''' </summary>
    Public Sub LeerArchivoHoraSyncher()
        Dim strRuta As String = "C:\DsWooCommerce\horasyncher.ini"

        ' Without the file, the interval becomes "60000" and varHoraSyncher gets the current time
        ' as text. When the file exists, varTiempo is left unchanged.
        If Not File.Exists(strRuta) Then
            varTiempo = "60000"
            varHoraSyncher = Now
            varRutaSucursal = ""
        Else

            Dim objReader As New StreamReader(strRuta)

            Try
                ' ReadLine returns Nothing if the file has fewer lines, so either field can end up
                ' Nothing.
                varHoraSyncher = objReader.ReadLine
                varRutaSucursal = objReader.ReadLine
            Catch ex As Exception
                objReader.Close()
            End Try
            objReader.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reorders a date string into year-month-day form by picking characters at fixed positions.
    ''' The separators in the input are ignored.
    ''' </summary>
    Public Function FechaMysql(ByVal mskFecha As String) As String

		Dim FechaHoraMysql As String = mskFecha
		Dim strAno As String = ""

        strAno = Microsoft.VisualBasic.Left(mskFecha, 4)

		' A numeric first four characters means the year comes first. "1234/56/78" becomes
		' "1234-56-78", and "12/34/5678" goes to the Else branch and becomes "5678-34-12".
		If IsNumeric(strAno) Then
			FechaHoraMysql = Microsoft.VisualBasic.Left(mskFecha, 4) & "-" & Mid(mskFecha, 6, 2) & "-" & Microsoft.VisualBasic.Right(mskFecha, 2)
		Else
			FechaHoraMysql = Microsoft.VisualBasic.Right(mskFecha, 4) & "-" & Mid(mskFecha, 4, 2) & "-" & Microsoft.VisualBasic.Left(mskFecha, 2)
		End If
        FechaMysql = FechaHoraMysql
		
	End Function

	''' <summary>
	''' Resolves the local host name and returns the text of the last address in the entry's list,
	''' or "" when the list is empty. Which address that is depends on the order the resolver
	''' returns.
	''' </summary>
	Public Function ObtenerDatosMaquina() As String

		Dim StrHostName As String = ""
		Dim strHostIp As String = ""
		Dim strHostnameLocal As String = System.Net.Dns.GetHostName    ' Nombre de la Computadora
		Dim objIpHost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strHostnameLocal)

		StrHostName = objIpHost.HostName.ToString

		Dim IpAddress As System.Net.IPAddress() = objIpHost.AddressList
		Dim lHostIP As System.Net.IPAddress

		For Each lHostIP In IpAddress
			strHostIp = lHostIP.ToString
		Next

		Return strHostIp
	End Function

	''' <summary>
	''' Uses the connection string passed in rather than CadenaConex. With no configuration row, the
	''' fields below keep their earlier values.
	''' </summary>
	Public Sub BuscarDatosSaint(ByVal CadenaConexSuc As String)
		Dim DtDatosSaint As New DataTable
		Dim strQuery As String = "SELECT Descrip,NroSerial,Factor,FactorM,IdVersion FROM SACONF"
		DtDatosSaint = BaseDatos.HacerQuery(strQuery, CadenaConexSuc).Copy
		If DtDatosSaint.Rows.Count > 0 Then
            NombreSaint = DtDatosSaint.Rows(0).Item("Descrip")
            LicSaint = DtDatosSaint.Rows(0).Item("NroSerial")
            ' LicSaint and LicSucursal both receive the same serial from this database.
            LicSucursal = DtDatosSaint.Rows(0).Item("NroSerial")
            Factor = DtDatosSaint.Rows(0).Item("Factor")
			Factorm = DtDatosSaint.Rows(0).Item("FactorM")
			VersionSaint = DtDatosSaint.Rows(0).Item("IdVersion")
		End If
	End Sub

	''' <summary>
	''' Maps a category code to the stored remote id. It returns 0 when no mapping row exists.
	''' </summary>
	Public Function BuscarSubCategoria_Id(ByVal CodInst As Integer) As Integer
		Dim dtDataSubCategory As New DataTable
		Dim strQuery As String = "SELECT Id_Woo FROM Ds_WooCommerce_Insta WHERE CodInsta='" & CodInst & "' "
		dtDataSubCategory = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy

		If dtDataSubCategory.Rows.Count > 0 Then
            Return dtDataSubCategory.Rows(0).Item("Id_Woo")
        Else
            Return 0
        End If
	End Function

	''' <summary>
	''' Stored codes 0 to 4 map to the names below. A missing product, a NULL code or any other
	''' code gives "document".
	''' </summary>
	Public Function Buscar_Size_Reference(ByVal CodProd As String) As String
		Dim dtSize_Reference As New DataTable
		Dim strQuery As String = "SELECT IsNull(gd_size_reference,0) As gd_size_reference FROM SAPROD_11 WHERE CodProd='" & Replace(CodProd, "'", "''") & "' "
		dtSize_Reference = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy

		If dtSize_Reference.Rows.Count > 0 Then
			If dtSize_Reference.Rows(0).Item("gd_size_reference") = 0 Then
				Return "document"
			ElseIf dtSize_Reference.Rows(0).Item("gd_size_reference") = 1 Then
				Return "normal"
			ElseIf dtSize_Reference.Rows(0).Item("gd_size_reference") = 2 Then
				Return "medium"
			ElseIf dtSize_Reference.Rows(0).Item("gd_size_reference") = 3 Then
				Return "big"
			ElseIf dtSize_Reference.Rows(0).Item("gd_size_reference") = 4 Then
				Return "pallet"
			End If
		End If

		Return "document"

	End Function
	''' <summary>
	''' Returns the first literal only when VisibleWeb equals 1. A NULL column becomes '0' and a
	''' missing product has no row, so both fall through to the second literal.
	''' </summary>
	Public Function Buscar_Fecha_Activacion(ByVal CodProd As String) As String
		Dim dtRVisibleWeb As New DataTable
		Dim strQuery As String = "SELECT IsNull(VisibleWeb,'0') As VisibleWeb FROM SAPROD_11 WHERE CodProd='" & Replace(CodProd, "'", "''") & "' "

		dtRVisibleWeb = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtRVisibleWeb.Rows.Count > 0 Then
			If dtRVisibleWeb.Rows(0).Item("VisibleWeb") = 1 Then
				Return "2023-07-01"
			End If
		End If
		Return "2030-12-31"

	End Function

	''' <summary>
	''' Loads every sync option from the first configuration row into the public fields and returns
	''' TipoPvp. With no row, it returns 1 and leaves all those fields unchanged. The consumer key
	''' and secret are read separately by BuscarTokenKey and BuscarTokenSecret.
	''' </summary>
	Public Function BuscarPrecioSinc() As Integer
		Dim dtTipoPrecio As New DataTable
		Dim strQuery As String = "SELECT TipoPvp,CodUbic,conExisten,esProdActivo,conIva,esDescrip2,esDescrip3,CodVend,billing_tipodoc,billing_doc,esUsdRef,esSaintRest,esDsPrecio,esBdUsd FROM Ds_WooCommerce_Conf "

		dtTipoPrecio = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtTipoPrecio.Rows.Count > 0 Then
			CodUbicSinc = dtTipoPrecio.Rows(0).Item("CodUbic")
			conExistenSinc = dtTipoPrecio.Rows(0).Item("conExisten")
			esProdActivoSinc = dtTipoPrecio.Rows(0).Item("esProdActivo")
			incluirIva = dtTipoPrecio.Rows(0).Item("conIva")
			esDescrip2 = dtTipoPrecio.Rows(0).Item("esDescrip2")
			esDescrip3 = dtTipoPrecio.Rows(0).Item("esDescrip3")
			CodVendSinc = dtTipoPrecio.Rows(0).Item("CodVend")
			billing_tipodoc = dtTipoPrecio.Rows(0).Item("billing_tipodoc")
			billing_doc = dtTipoPrecio.Rows(0).Item("billing_doc")
			esUsdRef = dtTipoPrecio.Rows(0).Item("esUsdRef")
            esSaintRest = dtTipoPrecio.Rows(0).Item("esSaintRest")
            esDsPrecio = dtTipoPrecio.Rows(0).Item("esDsPrecio")
            esBdUsd = dtTipoPrecio.Rows(0).Item("esBdUsd")
			Return dtTipoPrecio.Rows(0).Item("TipoPvp")
		Else
			Return 1
		End If
	End Function

	''' <summary>
	''' Reads the same Factor column as BuscarDatosSaint, but from the CadenaConex database. It only
	''' returns the value and does not update the Factor field. The fallback is 1, not 0.
	''' </summary>
	Public Function BuscarFactor() As Double
		Dim dtFactor As New DataTable
		Dim strQuery As String = "SELECT Factor FROM SACONF "
		dtFactor = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtFactor.Rows.Count > 0 Then
            Return dtFactor.Rows(0).Item("Factor")
        Else
            Return 1
        End If
	End Function

	''' <summary>
	''' Returns "" when the configuration table is empty, the same as BuscarTokenSecret.
	''' </summary>
	Public Function BuscarTokenKey() As String
		Dim dtTokenKey As New DataTable
		Dim strQuery As String = "SELECT consumer_key FROM Ds_WooCommerce_Conf "
		dtTokenKey = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtTokenKey.Rows.Count > 0 Then
            Return dtTokenKey.Rows(0).Item("consumer_key")
        Else
            Return ""
        End If
	End Function
	Public Function BuscarTokenSecret() As String
		Dim dtTokenSecret As New DataTable
		Dim strQuery As String = "SELECT consumer_secret FROM Ds_WooCommerce_Conf "
		dtTokenSecret = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtTokenSecret.Rows.Count > 0 Then
            Return dtTokenSecret.Rows(0).Item("consumer_secret")
        Else
            Return ""
        End If
	End Function
	''' <summary>
	''' A product with no row in the table is treated as not published.
	''' </summary>
	Public Function buscarPublicar(ByVal CodProd As String) As Boolean
		Dim dtPublicar As New DataTable
		Dim strQuery As String = "SELECT Publicar FROM SAPROD_11 WHERE CodProd ='" & Replace(CodProd, "'", "''") & "' "
		dtPublicar = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtPublicar.Rows.Count > 0 Then
            Return dtPublicar.Rows(0).Item("Publicar")
        Else
            Return False
        End If
	End Function

	''' <summary>
	''' Adds stock across all locations except '05', '12' and '15'. For example, 10 units in '01'
	''' plus 5 in '05' gives 10. An aggregate without GROUP BY always yields one row, and IsNull
	''' turns "no matching rows" into 0.
	''' </summary>
	Public Function buscarExistenciaDepositos(ByVal CodProd As String) As Double
		Dim dtExist As New DataTable
		Dim strQuery As String = "SELECT IsNull(SUM(Existen),0) as Existen FROM SAEXIS WHERE CodProd ='" & Replace(CodProd, "'", "''") & "' AND CodUbic NOT IN ('05','12','15') "
		dtExist = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtExist.Rows.Count > 0 Then
			Return dtExist.Rows(0).Item("Existen")
		Else
			Return 0
		End If
	End Function

	''' <summary>
	''' Checks only whether the code is already recorded in the product sync table, not in the main
	''' product table.
	''' </summary>
	Public Function ExisteProd(ByVal CodProd As String) As Boolean
		Dim dtProd As New DataTable
		Dim strQuery As String = "SELECT CodProd FROM Ds_WooCommerce_Prod WHERE CodProd ='" & Replace(CodProd, "'", "''") & "' "
		dtProd = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtProd.Rows.Count > 0 Then
			Return True
		Else
			Return False
		End If
	End Function

    ''' <summary>
    ''' IsNull turns a NULL column into "", so Nothing is returned only when the product row itself
    ''' is missing. The same holds for the two functions below.
    ''' </summary>
    Public Function buscarDescripcionAmplia(ByVal CodProd As String) As String
        Dim dtDescAm As New DataTable
        Dim strQuery As String = "SELECT IsNull(Descripcion_Amplia,'') As Descripcion_Amplia  FROM SAPROD_11 WHERE CodProd ='" & Replace(CodProd, "'", "''") & "' "
        dtDescAm = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
        If dtDescAm.Rows.Count > 0 Then
			Return dtDescAm.Rows(0).Item("Descripcion_Amplia")
        Else
            Return Nothing
        End If

    End Function
    Public Function buscarDescripcionCorta(ByVal CodProd As String) As String
        Dim dtDescCort As New DataTable
        Dim strQuery As String = "SELECT IsNull(Descripcion_Corta,'') As Descripcion_Corta  FROM SAPROD_11 WHERE CodProd ='" & Replace(CodProd, "'", "''") & "' "
        dtDescCort = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
        If dtDescCort.Rows.Count > 0 Then
            Return dtDescCort.Rows(0).Item("Descripcion_Corta")
        Else
            Return Nothing
        End If
    End Function
	Public Function buscarDescripcion(ByVal CodProd As String) As String
		Dim dtDescrip As New DataTable
		Dim strQuery As String = "SELECT IsNull(Descripcion,'') As Descripcion FROM SAPROD_11 WHERE CodProd ='" & Replace(CodProd, "'", "''") & "' "
		dtDescrip = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtDescrip.Rows.Count > 0 Then
			Return dtDescrip.Rows(0).Item("Descripcion")
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' Replaces LF first and then CR, so a CRLF pair becomes two copies of the replacement. For
	''' example, "a" &amp; vbCrLf &amp; "b" with " " gives "a  b".
	''' </summary>
	Public Function EliminarSaltosLinea(texto As String, caracterReemplazar As String) As String
		EliminarSaltosLinea = Replace(Replace(texto, vbLf, caracterReemplazar), vbCr, caracterReemplazar)
	End Function

	''' <summary>
	''' Left-pads with zeros to eight characters. For example, "123" becomes "00000123". An empty
	''' string or one longer than eight characters is returned unchanged.
	''' </summary>
	Public Function RellenarEspacios(ByVal varValor As String) As String
		Select Case Len(varValor)
			Case Is = 1
				varValor = "0000000" & varValor
			Case Is = 2
				varValor = "000000" & varValor
			Case Is = 3
				varValor = "00000" & varValor
			Case Is = 4
				varValor = "0000" & varValor
			Case Is = 5
				varValor = "000" & varValor
			Case Is = 6
				varValor = "00" & varValor
			Case Is = 7
				varValor = "0" & varValor
			Case Is = 8
				varValor = varValor
		End Select
		Return varValor
	End Function
    Public Function EsEmailValido(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then Return False

        ' Patrón simple y potente (cubre el 99% de emails reales)
        Dim patron As String =
        "^[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}$"

        Return System.Text.RegularExpressions.Regex.IsMatch(email.Trim(), patron)
    End Function

    ''' <summary>
    ''' Takes the tax code of the first tax row for the document: 'IVA' becomes 'G', 'IVA8' becomes
    ''' 'R', and any other code is returned as stored. A document with no tax rows gives "E". With
    ''' several rows and no ORDER BY, which row comes first is up to the database.
    ''' </summary>
    Public Function buscarCodigoImpuesto(nroppal As Integer) As String
        Dim dtSaTaxs As New DataTable
        Dim strQuery As String = "
            SELECT 
                CASE WHEN CodTaxs='IVA' THEN 'G' ELSE CASE WHEN CodTaxs='IVA8' THEN 'R' ELSE CodTaxs END END as CodigoTotalImp,
                MtoTax as alicuotaImp,
                TGravable As baseImponibleImp,
                Monto As valorTotalImp
            FROM SATAXCXC 
            WHERE NroPpal='" & nroppal & "' "
        dtSaTaxs = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
        If dtSaTaxs.Rows.Count > 0 Then
			Return dtSaTaxs.Rows(0).Item("CodigoTotalImp")
        Else
            Return "E"
        End If
    End Function

    ''' <summary>
    ''' Mid keeps at most the first 35 characters, and shorter text is returned whole. The NC and ND
    ''' banners below are cut the same way.
    ''' </summary>
    Public Function buscarBannerFac() As String
		Dim dtBanner As New DataTable
		Dim strQuery As String = "SELECT bannerFac FROM Ds_FactDigital_Conf "
        dtBanner = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
        If dtBanner.Rows.Count > 0 Then
            Return Mid(dtBanner.Rows(0).Item("bannerFac"), 1, 35)
        Else
            Return ""
        End If
    End Function

	Public Function buscarBannerNC() As String
		Dim dtBanner As New DataTable
		Dim strQuery As String = "SELECT bannerNC FROM Ds_FactDigital_Conf "
		dtBanner = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtBanner.Rows.Count > 0 Then
			Return Mid(dtBanner.Rows(0).Item("bannerNC"), 1, 35)
		Else
			Return ""
		End If
	End Function

	Public Function buscarBannerND() As String
		Dim dtBanner As New DataTable
		Dim strQuery As String = "SELECT bannerND FROM Ds_FactDigital_Conf "
		dtBanner = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtBanner.Rows.Count > 0 Then
			Return Mid(dtBanner.Rows(0).Item("bannerND"), 1, 35)
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' Same pattern as the banners, but the limit is 255 characters.
	''' </summary>
	Public Function buscarMensajeNC() As String
		Dim dtMensaje As New DataTable
		Dim strQuery As String = "SELECT mensajeNC FROM Ds_FactDigital_Conf "
		dtMensaje = BaseDatos.HacerQuery(strQuery, CadenaConex).Copy
		If dtMensaje.Rows.Count > 0 Then
			Return Mid(dtMensaje.Rows(0).Item("mensajeNC"), 1, 255)
		Else
			Return ""
		End If
	End Function
End Module

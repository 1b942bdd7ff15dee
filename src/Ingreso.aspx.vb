Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
Public Class Ingreso
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The passphrase given to DecryptByPassPhrase so that stored encrypted passwords can be
    ''' compared with the typed one.
    ''' </summary>
    Public LaFraseDeEmpleados As String = "PLACEHOLDER_PASSPHRASE"

    Public ElIPDelEquipo As String = ""
    Public laVersion As String = My.Settings.Version

    ''' <summary>
    ''' ChecaTablas runs on every load. On the first request, the WBUUID cookie is expired and the
    ''' session is emptied so each login starts clean.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cc As New ComanderaClass
        cc.ChecaTablas()
        ElIPDelEquipo = Request.ServerVariables("REMOTE_ADDR")
        If (Not IsPostBack) Then
            If (Request.Cookies("WBUUID") IsNot Nothing) Then
                ' Setting an expiry in the past makes the browser drop the cookie.
                Response.Cookies("WBUUID").Expires = DateTime.Now.AddDays(-1D)
            End If
            Session.Contents.RemoveAll()
        End If
    End Sub

    ''' <summary>
    ''' Login. A password match loads the employee, their permissions, the general parameters, the
    ''' till, the EnProduccion check and the screen configuration; the session is filled only if an
    ''' employee was found.
    ''' </summary>
    Protected Sub Adelante_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Adelante.Click

        Dim cn As New SqlConnection(My.Settings.InfocajaConnectionString)

        Dim cmd As New SqlCommand
        Dim sqlLector As SqlDataReader = Nothing
        cmd.Connection = cn

        Dim idL As Integer = 0
        Dim nombreL As String = ""
        ' Indexed directly by IdFuncion and IdParametro, so the ids must fall between 0 and 10000;
        ' otherwise the exception passes through the Finally, which only closes the connection.
        Dim permisosFuncionesUsuario(10000) As Integer
        Dim parametrosGeneral(10000) As String
        Dim laCaja As Integer = 0
        Dim tieneElCampoEnProduccion As Integer = 0
        Dim parametrosPantalla As String()

        Try
            cn.Open()
            ' Decryption and comparison happen in SQL with parameters; each matching row is one
            ' function permission of the employee.
            cmd.CommandText = "SELECT * FROM vPermisos WHERE (Inactivo = 0 OR Inactivo IS NULL) AND DecryptByPassPhrase(@Frase, PassEncriptado) = @Password"
            cmd.Parameters.Add("@Frase", SqlDbType.VarChar).Value = LaFraseDeEmpleados
            cmd.Parameters.Add("@Password", SqlDbType.VarChar).Value = Password.Text
            sqlLector = cmd.ExecuteReader()
            If (sqlLector.HasRows) Then
                ' The id and name are taken from the last row read.
                While (sqlLector.Read())
                    idL = CInt(sqlLector("IdEmpleado"))
                    nombreL = sqlLector("Nombre") & " " & sqlLector("Apellidos")
                    permisosFuncionesUsuario(CInt(sqlLector("IdFuncion"))) = CInt(sqlLector("Permitido"))
                End While
            End If
            sqlLector.Close()
            ' Cleared so the later commands do not carry the login parameters.
            cmd.Parameters.Clear()

            cmd.CommandText = "SELECT * FROM Parametros"
            sqlLector = cmd.ExecuteReader()
            If (sqlLector.HasRows) Then
                Dim index As Integer
                Dim valorTmp As String
                While (sqlLector.Read())
                    valorTmp = ""
                    If (Not IsDBNull(sqlLector("Valor"))) Then
                        valorTmp = CStr(sqlLector("Valor"))
                    End If
                    index = CInt(sqlLector("IdParametro"))
                    parametrosGeneral(index) = valorTmp
                End While
            End If
            sqlLector.Close()

            'Lee cual caja es
            cmd.CommandText = "SELECT * FROM Cajas WHERE Descripcion = '" & My.Computer.Name & "' "
            ' The till is the Cajas row whose Descripcion equals the web server's machine name; a
            ' failure leaves laCaja at 0.
            Try
                sqlLector = cmd.ExecuteReader()
                If (sqlLector.HasRows) Then
                    While (sqlLector.Read())
                        laCaja = CInt(sqlLector("IdCaja"))
                    End While
                End If
                sqlLector.Close()
            Catch ex As Exception
                sqlLector.Close()
            End Try


            'Lee si el campo EnProduccion existe
            cmd.CommandText = "SELECT COUNT(*) FROM sys.columns 
          WHERE Name = N'EnProduccion'
          AND Object_ID = Object_ID(N'Comandas')"
            ' Counts a column named EnProduccion on Comandas, giving 1 or 0; any failure is
            ' treated as 0.
            Try
                tieneElCampoEnProduccion = CInt(cmd.ExecuteScalar())
            Catch ex As Exception
                tieneElCampoEnProduccion = 0
            End Try

            Dim cc As New ComanderaClass
            Dim elID As String = ""
            If (Request.Cookies("WBUUID") IsNot Nothing) Then
                elID = Request.Cookies("WBUUID").Value
            End If

            ' The screen configuration is keyed by the WBUUID cookie value, or by an empty string
            ' when there is no cookie.
            parametrosPantalla = cc.LeeConfiguracion(elID)

            ' Entry 29 is used as the retention in hours, and finished records that old are purged
            ' on login.
            cmd.CommandText = "DELETE Comanderas_ComandasTerminadas WHERE DATEDIFF(hh,Terminada,GETDATE()) >= " & parametrosPantalla(29)
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try

        Finally
            cn.Close()
        End Try

        ' idL stays 0 when no row matched the password.
        If (idL > 0) Then
            Session.Contents.RemoveAll()
            Session("C_IdEmpleado") = idL
            Session("C_NombreCompleto") = nombreL
            Session("C_Permisos") = permisosFuncionesUsuario
            Session("C_Parametros") = parametrosPantalla
            Session("C_Caja") = laCaja
            Session("C_TieneElCampoEnProduccion") = tieneElCampoEnProduccion
            Session("C_HayNuevaVersion") = VersionPublicada()
            ' Redirect ends the current response here.
            Response.Redirect("Default.aspx")
        Else
            Errores.Text = "Clave incorrecta !!!"
        End If

    End Sub

    ''' <summary>
    ''' Reads the published version from an XML document and compares it with My.Settings.Version;
    ''' returns a message when the published one is higher, otherwise an empty string.
    ''' </summary>
    Private Function VersionPublicada() As String
        Dim txt As String = ""

        Dim miVersion As String = My.Settings.Version

        Dim versionPortal As String = "0.0"
        Dim elPortal As String = "http://www.portal.example/IIS/ComanderaWeb/Version.xml"
        ' Without a network, or on any read error, versionPortal stays "0.0", which computes to 0.
        If (My.Computer.Network.IsAvailable) Then
            Try
                Using reader As XmlReader = XmlReader.Create(elPortal)
                    While reader.Read()
                        ' Each non-empty element's text overwrites versionPortal, so the last one
                        ' read wins.
                        If reader.IsStartElement AndAlso Not reader.IsEmptyElement Then
                            reader.Read() 'Lee al texto dentro de la etiqueta
                            reader.IsStartElement()
                            versionPortal = reader.ReadString()
                            versionPortal = versionPortal.Trim()
                        End If
                    End While
                End Using
            Catch ex As Exception
            End Try
        End If

        Dim calculoQueTengo As Double = 0
        Dim calculoQuePublicado As Double = 0

        Dim queTengo As String() = My.Settings.Version.Split(".")
        Dim quePublicado As String() = versionPortal.Split(".")
        ' Each dotted part is weighted by a falling power of 100 from 10^6, so "1.2.3" gives
        ' 1,000,000 + 20,000 + 300 = 1,020,300; a part over 99 spills into the next place, and a
        ' non-numeric part makes CInt throw.
        Dim exponente As Integer = 6

        For Each valor As String In queTengo
            calculoQueTengo += CInt(valor) * 10 ^ exponente
            exponente -= 2
        Next

        exponente = 6
        For Each valor As String In quePublicado
            calculoQuePublicado += CInt(valor) * 10 ^ exponente
            exponente -= 2
        Next

        If (calculoQuePublicado > calculoQueTengo) Then
            txt = "Existe una nueva versión: " & versionPortal
        End If
        Return txt
    End Function

End Class

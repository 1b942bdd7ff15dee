' Builds the shared master layout: each load fills the year and version labels, shows a countdown
' to the next refresh from session parameters, copies any new-version notice from session, then
' calls Tiempos. Tiempos loads configuration for the browser's WBUUID cookie, queries the average
' and longest minutes between sending and serving a comanda, and colours both labels against two
' limits from that configuration. Session values are only read here, never written.
Imports System.Web.UI


Public Class Comanderas
    Inherits System.Web.UI.MasterPage
    Public laVersion As String = ""
    Public Servidor As String = My.Settings.Servidor

    ''' <summary>
    ''' Reset on every load: it takes the session value C_HayNuevaVersion when present, otherwise
    ''' empty.
    ''' </summary>
    Public AvisoVersion As String = ""

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The " - year" suffix appears only after 2016, so the label stays unchanged in 2016 or
        ' earlier.
        If Now.Year > 2016 Then
            Anio.Text = " - " & Now.Year
        End If
        laVersion = My.Settings.Version
        Version.Text = "Versión: " & My.Settings.Version
        'Mostrar barra de estado
        If Me.Session("C_Parametros") IsNot Nothing Then
            ' Element 1 is read as whole seconds; a missing or non-numeric value makes CInt throw
            ' and the load fails.
            Dim lasconstantes() As String = Me.Session("C_Parametros")

            Dim ts As New TimeSpan(0, 0, CInt(lasconstantes(1)))
            ' Example: 125 seconds gives mins 2 by integer division and secs 5, shown as "02:05"
            ' inside the span with id falta.
            Dim mins As Integer = ts.TotalSeconds \ 60
            Dim secs As Integer = ts.TotalSeconds - (mins * 60)

            actualizado.InnerHtml = "siguiente actualización en <span class=""text-info"" id=""falta"">" & mins.ToString("00") _
                & ":" & secs.ToString("00") & "</span> mins"


        End If

        If Me.Session("C_HayNuevaVersion") IsNot Nothing Then
            AvisoVersion = Me.Session("C_HayNuevaVersion")
        Else
            AvisoVersion = ""
        End If


        'Estadisticas,  leer tiempos
        Tiempos()


    End Sub

    Private Sub Tiempos()
        Dim elID As String = ""
        ' Without the cookie, an empty id is passed to LeeConfiguracion.
        If Request.Cookies("WBUUID") IsNot Nothing Then
            elID = Request.Cookies("WBUUID").Value
        End If
        Dim Appinfocaja As New ComanderaClass
        Dim parametros = Appinfocaja.LeeConfiguracion(elID)

        ' An empty configuration skips the query, leaving both labels as the markup defines them.
        If parametros.Count() <> 0 Then
            Dim promedio As Double = 0
            Dim maximo As Double = 0


            Dim conn As New SqlClient.SqlConnection(My.Settings.InfocajaConnectionString)
            Dim comm As New SqlClient.SqlCommand
            Dim Sqlrd As SqlClient.SqlDataReader = Nothing
            Dim fallo As Boolean = False
            comm.Connection = conn
            ' Both aggregates cover every served comanda in a single row; with none served they
            ' come back as DBNull, which the loop turns into 0.
            comm.CommandText = "SELECT AVG(DATEDIFF(mi, Enviada, Servida)) as Promedio, MAX(DATEDIFF(mi,Enviada, Servida)) as Maximo FROM Comandas WHERE Servida Is Not NULL "
            comm.Connection = conn
            Try
                conn.Open()
                Sqlrd = comm.ExecuteReader
                If Sqlrd.HasRows Then
                    While Sqlrd.Read()

                        promedio = 0
                        If Not IsDBNull(Sqlrd.Item("Promedio")) Then
                            promedio = Sqlrd.Item("Promedio")
                        End If

                        maximo = 0
                        If Not IsDBNull(Sqlrd.Item("Maximo")) Then
                            maximo = Sqlrd.Item("Maximo")
                        End If

                    End While
                End If

            Catch ex As Exception
                ' fallo tells the colouring step below to leave the "?" placeholders in place.
                fallo = True
                promedioLbl.Text = "?"
                maximoLbl.Text = "?"
                promedioLbl.ToolTip = "Error al calcular tiempos: " & ex.Message

            Finally
                ' Closing in Finally releases the connection whether the query succeeded or threw.
                If conn.State = ConnectionState.Open Then conn.Close()

            End Try

            ' When this request's query failed, colouring is skipped so the "?" and the error text
            ' stay visible.
            If fallo Then


            Else

                ' Items 3 and 2 are divided by 60 before being compared with minutes, so they are
                ' treated as seconds: with limiteRojo 600 and limiteAmarillo 300, an average of 12
                ' is red, 7 gets the middle colour and 4 is green.
                Dim limiteRojo As Integer = parametros(3)
                Dim limiteAmarillo As Integer = parametros(2)


                promedioLbl.Text = "Promedio: "
                ' A zero, whether from no served rows or a true zero-minute average, shows the
                ' label without a value and keeps its existing colour.
                If promedio <> 0 Then
                    promedioLbl.Text &= promedio & " mins"
                    If promedio > limiteRojo / 60 Then
                        promedioLbl.ForeColor = Drawing.Color.Red
                    ElseIf promedio > limiteAmarillo / 60 Then
                        promedioLbl.ForeColor = Drawing.Color.FromArgb(1, Convert.ToInt32("FF", 16), _
                                                                       Convert.ToInt32("C1", 16), _
                                                                       Convert.ToInt32("07", 16))
                    Else
                        promedioLbl.ForeColor = Drawing.Color.Green
                    End If

                End If
                maximoLbl.Text = "Máximo: "
                ' The same thresholds and colours as the average apply to the longest wait.
                If maximo <> 0 Then
                    maximoLbl.Text &= maximo & " mins"
                    If maximo > limiteRojo / 60 Then
                        maximoLbl.ForeColor = Drawing.Color.Red
                    ElseIf maximo > limiteAmarillo / 60 Then
                        maximoLbl.ForeColor = Drawing.Color.FromArgb(1, Convert.ToInt32("FF", 16), _
                                                                      Convert.ToInt32("C1", 16), _
                                                                      Convert.ToInt32("07", 16))
                    Else
                        maximoLbl.ForeColor = Drawing.Color.Green
                    End If


                End If

            End If

        End If

    End Sub

End Class

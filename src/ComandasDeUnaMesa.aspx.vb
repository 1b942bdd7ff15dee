' Renders an ASP.NET page that lists open tables and, after one is picked and the page posts back,
' shows that table's orders as HTML blocks. Page_Load checks a cookie and an employee check first,
' fills the drop-down on the first request, and on postback passes the selected table id to
' LeeComandasDeMesa. LeeComandasDeMesa reads the order lines with one joined SQL query and groups
' consecutive rows into one block per order number and table. It colors each block by elapsed time
' and lays the blocks out in Bootstrap columns. Its thresholds and layout switches come from a
' string array held in session, and it sets the public fields comandasMismaAltura and
' EstiloServido as a side effect.
Imports System.Data.SqlClient
Public Class ComandasDeUnaMesa
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set to "true" or "false" by LeeComandasDeMesa from parametros(21); stays empty on requests
    ''' where no table is rendered or the rows could not be read.
    ''' </summary>
    Public comandasMismaAltura As String = ""
    ''' <summary>
    ''' Inline CSS built from parametros(30) to (32) (background color, text color, font size in
    ''' px); empty until LeeComandasDeMesa runs.
    ''' </summary>
    Public EstiloServido As String = ""

    ''' <summary>
    ''' Value of the WBUUID cookie; an empty value sends the user back to Ingreso.aspx.
    ''' </summary>
    Dim WBUUID As String = ""


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim laLogica As New ComanderaClass

        ' A missing cookie leaves WBUUID empty, which the length check below turns into a
        ' redirect.
        If Request.Cookies("WBUUID") IsNot Nothing Then
            WBUUID = Request.Cookies("WBUUID").Value
        End If

        ' The array returned by ChecaSeguridadEmpleado must have an upper bound above 100, or the
        ' request is sent to Ingreso.aspx. Response.Redirect ends the response, so the lines after
        ' it do not run.
        If laLogica.ChecaSeguridadEmpleado.GetUpperBound(0) <= 100 Then
            Response.Redirect("Ingreso.aspx")
        End If


        If WBUUID.Length = 0 Then
            Response.Redirect("Ingreso.aspx")
        End If

        ' The drop-down is filled only on the first request, so the list of open tables is not
        ' refreshed on postback.
        If Not IsPostBack Then
            LeeMesasActivas()
        Else
            If MesasList.SelectedValue IsNot Nothing Then
                ' "0" is the placeholder item added by LeeMesasActivas, so no orders are rendered
                ' until a real table is chosen.
                If MesasList.SelectedValue <> "0" Then
                    ' The string SelectedValue is converted to the Integer parameter. The returned
                    ' HTML replaces the container's whole content.
                    LasComandas.InnerHtml = LeeComandasDeMesa(MesasList.SelectedValue)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the drop-down from the rows returned by FillByMesasAbiertas, after a leading
    ''' placeholder item of value "0".
    ''' </summary>
    Private Sub LeeMesasActivas()
        Dim acceso As New ComanderaDataSetTableAdapters.MesasTableAdapter
        Dim mesas As New ComanderaDataSet.MesasDataTable

        ' The same setting is put in OLE DB form here: a Provider=SQLOLEDB prefix, and SSPI in
        ' place of Integrated Security=True. LeeComandasDeMesa uses the setting unchanged with
        ' SqlConnection.
        acceso.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.Settings.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")
        acceso.FillByMesasAbiertas(mesas)

        MesasList.Items.Clear()
        MesasList.Items.Add(New ListItem("Seleccionar Mesa", "0"))

        For Each quien As ComanderaDataSet.MesasRow In mesas.Rows
            ' Text is the table name and value is its IdMesa, which Page_Load later passes to
            ' LeeComandasDeMesa.
            MesasList.Items.Add(New ListItem(quien.Mesa, quien.IdMesa))
        Next
    End Sub

    ''' <summary>
    ''' Builds the column markup for one table's orders plus the auto-reload script. If reading
    ''' fails, the markup built before the exception is returned, followed by the error.
    ''' </summary>
    Private Function LeeComandasDeMesa(idMesa As Integer)
        Dim resultado = ""
        ' Both start at -1 so the first row differs from them and opens the first block, unless
        ' its order number and table id are both -1.
        Dim NumComandaActual As Integer = -1
        Dim IdMesaActual As Integer = -1
        Dim numComanda = 0
        Dim idMesa_ = 0
        ' tiempoActual is the course currently open in tablaDeUnTiempo. It is reset to 0 at each
        ' new block so that the block's first nonzero course gets a heading.
        Dim tiempoActual = 0
        Dim tiempo = 0
        Dim tiempoEnServir = 0

        Dim encabezadoComanda As String = ""
        Dim tablaDeUnTiempo As String = ""
        Dim estiloComandaServida As String = ""
        ' Set to True before it is written into comandaTerminada, so that attribute reads True in
        ' every header.
        Dim hayAlMenosUnaComanda As Boolean = False

        Dim conteoColumnas = 0

        ''Carga parámetros
        Dim parametros As String() = Session.Item("C_Parametros")
        ' Index 1 is the reload period in seconds (multiplied by 1000 for setInterval). Indices 2
        ' and 3 are the warning and late limits, compared below against elapsed seconds.
        Dim tiempoActualizaPantalla As Integer = CInt(parametros(1))
        Dim tiempoAviso As Integer = CInt(parametros(2))
        Dim tiempoTarde As Integer = CInt(parametros(3))
        Me.EstiloServido = "background-color: " & parametros(30) & "; color: " & parametros(31) & "; font-size: " & parametros(32) & "px;"

        Dim acceso As New ComanderaDataSetTableAdapters.Comanderas_ComandasTerminadasTableAdapter
        With acceso

            Dim Conexion As New SqlConnection()
            Dim Comando As New SqlCommand()

            Conexion.ConnectionString = My.Settings.InfocajaConnectionString
            Comando.CommandType = CommandType.Text
            Comando.CommandText = "SELECT IdComanda, C.IdProducto, NumComanda, NumCheque, Cantidad, NomProducto, Modificadores, Enviada, Mesa, Tiempo, Nombre + ' ' + Apellidos as Empleado, StatusMesa, Servida, C.IdMesa "

            ' EnProduccion is selected only when this session flag is 1. That column is later read
            ' inside its own Try, so its absence does not stop rendering.
            If Session.Item("C_TieneElCampoEnProduccion") = 1 Then
                Comando.CommandText &= ", EnProduccion "
            End If
            Comando.CommandText &= "FROM Comandas C INNER JOIN Mesas M ON C.IdMesa = M.IdMesa INNER JOIN Productos P ON C.IdProducto = P.IdProducto INNER JOIN Empleados E ON C.IdEmpleado = E.IdEmpleado "
            Comando.CommandText &= " WHERE M.IdMesa = " & idMesa
            ' Rows arrive newest order first and by course within an order. The loop relies on
            ' this order: a block is closed whenever the order number or the table changes from
            ' the previous row.
            Comando.CommandText &= " ORDER BY NumComanda DESC, C.IdMesa,  Tiempo  "

            Comando.Connection = Conexion

            Dim clasesTarde As String = ""
            Dim alerta As String = ""
            Dim htmlComandas As String = ""
            Dim hayComandas As Boolean = False
            ' If parametros(22) is empty or not numeric, these defaults give 3 columns of
            ' Bootstrap width 3.
            Dim anchoColumna As String = "3"
            Dim columnasEn As Integer = 3
            Dim prefijoTiempo As String = ""

            ' Column count for the layout. anchoColumna is the Bootstrap width per column, e.g. 3
            ' columns gives floor(12/3) = 4 and 5 gives floor(12/5) = 2.
            If parametros(22).Length > 0 Then
                If IsNumeric(parametros(22)) Then
                    columnasEn = CInt(parametros(22))
                    anchoColumna = Math.Floor(12 / CInt(parametros(22)))
                End If
            End If

            Try
                Conexion.Open()
                Dim numColumna As Integer = 1
                ' Finished order blocks (header, course tables, closing div) are collected here
                ' and laid out only after all rows are read.
                Dim bloquesComanda As New List(Of String)

                Using reader As SqlClient.SqlDataReader = Comando.ExecuteReader()

                    While reader.Read()
                        ' Reset on each row so that a DBNull order number or table id compares as
                        ' 0.
                        numComanda = 0
                        idMesa_ = 0

                        If Not IsDBNull(reader("NumComanda")) Then
                            numComanda = reader("NumComanda")
                        End If

                        If Not IsDBNull(reader("IdMesa")) Then
                            idMesa_ = reader("IdMesa")
                        End If

                        ' Elapsed seconds run from Enviada to now for unserved rows, and from
                        ' Enviada to Servida for served ones. E.g. sent at 10:00:00 and served at
                        ' 10:13:00 gives 780 s, shown as "Tardó 13 min(s)".
                        If IsDBNull(reader("Servida")) Then
                            prefijoTiempo = "Lleva "
                            tiempoEnServir = CInt(DateDiff(DateInterval.Second, CDate(reader("Enviada")), Now))
                        Else
                            prefijoTiempo = "Tardó "
                            tiempoEnServir = CInt(DateDiff(DateInterval.Second, CDate(reader("Enviada")), CDate(reader("Servida"))))
                        End If

                        If hayComandas = False Then
                            hayComandas = True
                        End If

                        ' The color class is decided only from the first row of each order, so
                        ' later rows of the same order do not change the block's color.
                        If NumComandaActual <> numComanda Or IdMesaActual <> idMesa_ Then

                            If NumComandaActual <> numComanda Then
                                NumComandaActual = reader("NumComanda")
                                tiempoActual = 0
                            End If

                            If IdMesaActual <> idMesa_ Then
                                IdMesaActual = reader("IdMesa")
                                tiempoActual = 0
                            End If

                            ' Both limits are exclusive. E.g. with tiempoAviso 600 and tiempoTarde
                            ' 900, 700 s gives " alerta"/amarillo and 950 s gives " tarde"/rojo.
                            If tiempoEnServir > tiempoTarde Then
                                clasesTarde = " tarde"
                                alerta = "rojo"
                            ElseIf tiempoEnServir > tiempoAviso Then
                                clasesTarde = " alerta"
                                alerta = "amarillo"
                            Else
                                clasesTarde = ""
                                alerta = ""
                            End If

                            ' Reading EnProduccion throws when the column was not selected; the
                            ' empty Catch treats that case as not in production.
                            Try
                                If Not IsDBNull(reader("EnProduccion")) Then
                                    clasesTarde &= " enProduccion"
                                End If
                            Catch ex As Exception

                            End Try

                            ' Closes the previous order's course table and block, if there is one,
                            ' before the new header is started.
                            If tablaDeUnTiempo.Length > 0 Then
                                tablaDeUnTiempo &= "</table>"
                            End If
                            ' For the first block, encabezadoComanda is still empty, so nothing is
                            ' added here.
                            If encabezadoComanda.Length > 0 Then bloquesComanda.Add(encabezadoComanda & tablaDeUnTiempo & "</div>")
                            tablaDeUnTiempo = ""


                            ' Outer div of the block. Its closing tag is appended when the block
                            ' is pushed to bloquesComanda.
                            encabezadoComanda = "<div idmesa=""" & reader("IdMesa") & """ comanda=""" & NumComandaActual & """ class=""unaComanda" & clasesTarde & """>"

                            hayAlMenosUnaComanda = True

                            encabezadoComanda &= "<div comandaTerminada=""" & hayAlMenosUnaComanda & """ idmesa=""" & reader("IdMesa") & """ numComanda=""" & reader("NumComanda") & """ class=""encabezado"">"

                            ' When parametros(27) is "1", a one-line compact header is written:
                            ' table, first 15 characters of the employee name, and minutes.
                            ' Otherwise parametros(12) to (14) each toggle one heading, followed
                            ' by the send date, the elapsed time and the check number.
                            If parametros(27) = "1" Then
                                encabezadoComanda &= "<p class=""" & alerta & """>M:" & Server.HtmlEncode(reader("Mesa").ToString()) & "," & Server.HtmlEncode(Left(reader("Empleado").ToString, 15)) & "," & (tiempoEnServir / 60).ToString("##") & "m</p>"
                            Else


                                If parametros(12) = "1" Then
                                    encabezadoComanda &= "<h3>Mesa " & Server.HtmlEncode(reader("Mesa").ToString()) & "</h3>"
                                End If
                                If parametros(13) = "1" Then
                                    encabezadoComanda &= "<h3>Comanda No. " & reader("NumComanda") & "</h3>"
                                End If

                                If parametros(14) = "1" Then
                                    encabezadoComanda &= "<h4>" & Server.HtmlEncode(reader("Empleado").ToString()) & "</h4>"
                                End If

                                ' The month name comes from the server's current culture.
                                encabezadoComanda &= "<h4>" & CDate(reader("Enviada")).ToString("MMMM dd") & " " & CDate(reader("Enviada")).ToString("HH:mm") & "</h4>"

                                ' Format "##" prints no digits for a value that rounds to 0, so
                                ' under about 30 seconds the minute count is blank.
                                encabezadoComanda &= "<h4 class=""" & alerta & """>" & prefijoTiempo & (tiempoEnServir / 60).ToString("##") & " min(s)</h4>"

                                ' The check number is shown only when it is present and nonzero.
                                If Not IsDBNull(reader("NumCheque")) Then
                                    If reader("NumCheque") <> 0 Then
                                        encabezadoComanda &= "<h4>Cheque no. " & reader("NumCheque") & "</h4>"
                                    End If

                                End If


                            End If

                            ' StatusMesa 2 adds the paid banner in either header style.
                            If reader("StatusMesa") = 2 Then
                                encabezadoComanda &= "<h4 class=""pagada"">*** Pagada ***</h4>"
                            End If
                            encabezadoComanda &= "</div>"
                            tiempoActual = 0

                        End If

                        ' A DBNull course is treated as 0, the same value tiempoActual has after a
                        ' new block, so it gets no heading.
                        tiempo = 0
                        If Not IsDBNull(reader("Tiempo")) Then
                            tiempo = reader("Tiempo")
                        End If

                        ' Course headings are written only when parametros(15) is 1 and the
                        ' course changes; otherwise the order's first item opens its table.
                        If tiempoActual <> tiempo And parametros(15) = 1 Then

                            tiempoActual = reader("Tiempo")
                            If tablaDeUnTiempo.Length > 0 Then
                                tablaDeUnTiempo &= "</table>"
                            End If

                            tablaDeUnTiempo &= "<h4 class=""tiempo"">Tiempo " & tiempoActual & "</h4><table class=""table"">"

                        ElseIf tablaDeUnTiempo.Length = 0 Then
                            tablaDeUnTiempo = "<table class=""table"">"
                        End If

                        estiloComandaServida = ""
                        ' Each item row is styled by its own Servida value, unlike the block
                        ' color, which comes only from the first row.
                        If Not IsDBNull(reader("Servida")) Then
                            estiloComandaServida = "servido"
                        End If

                        ''Modificadores
                        Dim aqModificador As String = ""
                        ' Modifiers are HTML-encoded before line breaks become <br>, so the <br>
                        ' tags are the only markup that comes from them.
                        If Not IsDBNull(reader("Modificadores")) Then
                            If Not String.IsNullOrEmpty(reader("Modificadores")) Then
                                aqModificador &= Server.HtmlEncode(reader("Modificadores").ToString())
                                aqModificador = Replace(aqModificador, vbNewLine, "<br>")
                            End If
                        End If
                        ' The row holds the quantity, plus the product name in a cell that carries
                        ' the idComanda attribute. The row and cell are closed below, after any
                        ' modifiers.
                        tablaDeUnTiempo &= "<tr class=""" & estiloComandaServida & """>" & "<td>" & reader("Cantidad") & "</td>" & "<td idComanda=""" & reader("IdComanda") & """>" & Server.HtmlEncode(reader("NomProducto").ToString()) 'Producto
                        If aqModificador.Length > 0 Then
                            tablaDeUnTiempo &= "<br>" & aqModificador
                        End If

                        tablaDeUnTiempo &= "</td></tr>"

                    End While
                    ' The last order is never closed inside the loop, so its table and block are
                    ' flushed here, when a row was read.
                    tablaDeUnTiempo &= "</table>"
                    If hayComandas Then bloquesComanda.Add(encabezadoComanda & tablaDeUnTiempo & "</div>")

                    ' When parametros(21) is "1", each block becomes its own grid cell. Otherwise
                    ' the blocks are dealt round-robin into columnasEn stacked columns.
                    If parametros(21) = "1" Then
                        For Each bloque As String In bloquesComanda
                            htmlComandas &= "<div class=""col-sm-12 col-md-4 col-lg-" & anchoColumna & """>" & bloque & "</div>"
                        Next
                    Else
                        conteoColumnas = 1
                        Dim columna As Integer = 0
                        Dim columnas As New List(Of String)
                        For numColumna = 1 To columnasEn
                            columnas.Add("")
                        Next
                        ' Round-robin: with 3 columns, blocks 1 to 7 go to columns 0,1,2,0,1,2,0,
                        ' so the newest orders sit across the top.
                        For Each bloque As String In bloquesComanda
                            If conteoColumnas > columnasEn Then
                                columna = 0
                                conteoColumnas = 1
                            End If
                            columnas.Item(columna) &= "<div class=""col-sm-12 col-md-12 col-lg-12"">" & bloque & "</div>"

                            columna += 1
                            conteoColumnas += 1
                        Next

                        ' Every column is emitted even when it is empty, so the grid always has
                        ' columnasEn columns.
                        For numColumna = 0 To columnasEn - 1
                            htmlComandas &= "<div class=""col-sm-12 col-md-" & anchoColumna & " col-lg-" & anchoColumna & """><div class=""row"" style=""margin-right: 0px;"">" & columnas.Item(numColumna) & "</div></div>"
                        Next

                    End If

                    ' The page reloads itself every parametros(1) seconds; e.g. 30 gives
                    ' setInterval(..., 30000).
                    htmlComandas &= vbCrLf & "<script>" & vbCrLf &
                                      "setInterval(function() { location.reload(); }, " & tiempoActualizaPantalla * 1000 & ");" & vbCrLf
                    ' The global avisa = true is emitted only when at least one row was read.
                    If hayComandas Then
                        htmlComandas &= "var avisa = true;" & vbCrLf
                    End If
                    Me.comandasMismaAltura = IIf(parametros(21) = "1", "true", "false")
                    htmlComandas &= "</script>"


                End Using
            Catch ex As Exception
                ' A failure during Open or the row loop happens before htmlComandas is written, so
                ' then only this message is returned, with no reload script.
                htmlComandas &= "<p class=""text-danger"">Error al leer las comandas: " & Server.HtmlEncode(ex.Message) & "</p>"
            Finally
                ' Closes the connection on both the success and the error path; the Using has
                ' already disposed the reader.
                If Conexion.State = ConnectionState.Open Then Conexion.Close()
            End Try


            resultado = htmlComandas

        End With
        Return resultado
    End Function

End Class

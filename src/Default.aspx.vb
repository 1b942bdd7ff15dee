''' <summary>
''' Renders a grid of open orders, read from the Comandas table and its joined tables, as HTML for
''' the page. Page_Load first requires the WBUUID cookie and a large enough result from
''' ChecaSeguridadEmpleado, and redirects to Ingreso.aspx otherwise. It can rewrite the stored
''' server name from the query string, then loads a positional configuration array with
''' LeeConfiguracion and stores it in Session("C_Parametros"). LeeComandasNueva reads that session
''' array, so it must run after the array is stored. It builds and runs one query, groups
''' consecutive rows into order blocks, lays them out in columns, and returns the markup that fills
''' LasComandas. The public fields are set along the way for the page's markup.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds "true" or "false" taken from Parametros(21). It is set only after the order query has
    ''' been read, so it stays empty if that query throws.
    ''' </summary>
    Public comandasMismaAltura As String = ""
    ''' <summary>
    ''' Copied unchanged from Parametros(29), at the same point as comandasMismaAltura.
    ''' </summary>
    Public retieneComandasTerminadas As String = ""
    ''' <summary>
    ''' Inline CSS built from Parametros(30) to (32). For example, "#fff", "#000" and "14" give
    ''' "background-color: #fff; color: #000; font-size: 14px;".
    ''' </summary>
    Public estiloServido As String = ""

    Dim WBUUID As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cc As New ComanderaClass

        If Request.Cookies("WBUUID") IsNot Nothing Then WBUUID = Request.Cookies("WBUUID").Value

        ' Redirects when the array's upper bound is 100 or less, that is, when it has 101 or fewer
        ' elements. Response.Redirect(url) ends the response, so nothing below it runs.
        If cc.ChecaSeguridadEmpleado.GetUpperBound(0) <= 100 Then Response.Redirect("Ingreso.aspx")

        ' This check runs after the security check, so an empty cookie still triggers that call
        ' first.
        If WBUUID.Length = 0 Then Response.Redirect("Ingreso.aspx")

        If Request.QueryString("Servidor") IsNot Nothing Then
            My.Settings("Servidor") = Request.QueryString("Servidor")
            ' Swaps ".\SQLExpress" for the given server. Once it has been swapped, that text is no
            ' longer in the stored string, so a later Servidor value leaves the connection string
            ' unchanged.
            My.Settings("CyravanConnectionString") = My.Settings("CyravanConnectionString").replace(".\SQLExpress", Request.QueryString("Servidor"))
            My.Settings.Save()
        End If

        ' Every option later in this class is read by position from this array, keyed by the
        ' cookie value.
        Dim Parametros() As String = cc.LeeConfiguracion(WBUUID)

        If Parametros.Count = 0 Then
            ' The redirect ends the response, so the fixed indexes used just below never run on an
            ' empty array.
            Response.Redirect("Configuracion.aspx")
        End If
        estiloServido = "background-color: " & Parametros(30) & "; color: " & Parametros(31) & "; font-size: " & Parametros(32) & "px;"

        ' Must happen before LeeComandasNueva, which reads the array back from this session key.
        Session("C_Parametros") = Parametros


        ' Called with the default idMesa of 0, so the cash-register, group and product filters
        ' apply.
        LasComandas.InnerHtml = LeeComandasNueva()

    End Sub
    ''' <summary>
    ''' Returns HTML for all matching orders, or for a single table when idMesa is not 0; the caja,
    ''' grupo and producto lists are then ignored. Rows arrive sorted by order number, table and
    ''' Tiempo. A new block starts whenever the order number or the table changes. A block is kept
    ''' only if it shows an unserved item or is still awaiting "Terminar". Any exception becomes an
    ''' error paragraph appended to whatever HTML was already built.
    ''' </summary>
    Function LeeComandasNueva(Optional idMesa As Integer = 0) As String
        ' These start at -1 so the first row always counts as a new block.
        Dim NumComandaTmp As Integer = -1
        Dim IdMesaTmp As Integer = -1
        Dim NumComandaNum As Integer = 0
        Dim IdMesaNum As Integer = 0
        Dim TiempoTmp As Integer = 0
        Dim TiempoActual As Integer = 0
        Dim qvModificadores As String = ""

        ' Primera stays True while the current block has shown no unserved row. GuardaTerminada is
        ' False only when the block awaits "Terminar". Together they decide whether a finished
        ' block is kept.
        Dim Primera As Boolean = True


        Dim GuardaTerminada As Boolean = True

        Dim NuevaCnx As New SqlClient.SqlConnection
        Dim NuevoCmd As New SqlClient.SqlCommand
        Dim AvisosCmd As New SqlClient.SqlCommand
        Dim htmlComandas As String = ""

        Dim clasesTarde As String = ""

        Dim Columnas As String = "3"
        Dim ColumnasTmp As Integer = 3

        Dim dr1 As SqlClient.SqlDataReader = Nothing
        Dim dr2 As SqlClient.SqlDataReader = Nothing

        Dim Parametros() As String = Session("C_Parametros")

        ' These thresholds are compared with elapsed seconds and multiplied by 1000 for the reload
        ' timer, so they act as seconds.
        Dim minEnVerde As Integer = CInt(Parametros(1))
        Dim minEnAmarillo As Integer = CInt(Parametros(2))
        Dim minEnRojo As Integer = CInt(Parametros(3))

        Dim IDsCaja As String = Parametros(4)
        Dim IDsGrupo As String = Parametros(5)
        Dim IDsProducto As String = Parametros(20)

        ' Turns the stored "[1][2][3]" form into a SQL list. Mid drops the outer brackets to give
        ' "1][2][3", then the two replaces give "1,2,3". An empty value becomes "[-1]" and so
        ' yields "-1".
        If Len(IDsCaja) = 0 Then
            IDsCaja = "[-1]"
        End If
        IDsCaja = Mid(IDsCaja, 2, Len(IDsCaja) - 2)
        IDsCaja = IDsCaja.Replace("]", ",")
        IDsCaja = IDsCaja.Replace("[", "")

        If Len(IDsGrupo) = 0 Then
            IDsGrupo = "[-1]"
        End If
        IDsGrupo = Mid(IDsGrupo, 2, Len(IDsGrupo) - 2)
        IDsGrupo = IDsGrupo.Replace("]", ",")
        IDsGrupo = IDsGrupo.Replace("[", "")

        If Len(IDsProducto) = 0 Then
            IDsProducto = "[-1]"
        End If
        IDsProducto = Mid(IDsProducto, 2, Len(IDsProducto) - 2)
        IDsProducto = IDsProducto.Replace("]", ",")
        IDsProducto = IDsProducto.Replace("[", "")


        ' Queried once per block, and only when Parametros(28) is "1".
        Dim CTAdapter As New ComanderaDataSetTableAdapters.Comanderas_ComandasTerminadasTableAdapter

        NuevaCnx.ConnectionString = My.Settings.CyravanConnectionString

        NuevoCmd.CommandType = CommandType.Text
        NuevoCmd.CommandText = "SELECT IdComanda, C.IdProducto, NumComanda, NumCheque, Cantidad, NomProducto, Modificadores, Enviada, Mesa, Tiempo, Nombre + ' ' + Apellidos as Empleado, StatusMesa, Servida, C.IdMesa "
        ' EnProduccion is selected only when this session flag is 1. Where the reader uses that
        ' column below, it is wrapped in Try, so its absence is silently ignored.
        If Session("C_TieneElCampoEnProduccion") = 1 Then NuevoCmd.CommandText &= ", EnProduccion "

        ' The WHERE clause opens a parenthesis that the take-away branch closes. For example,
        ' Parametros(19) = "1" and Parametros(16) = "1" give "WHERE (QueHizo IN (1,6)  OR QueHizo
        ' = 2) ".
        NuevoCmd.CommandText &= "FROM Comandas C INNER JOIN Mesas M ON C.IdMesa = M.IdMesa INNER JOIN Productos P ON C.IdProducto = P.IdProducto INNER JOIN Empleados E ON C.IdEmpleado = E.IdEmpleado "
        'Quita o pone las encabezadas 
        If Parametros(19) = "1" Then
            NuevoCmd.CommandText &= "WHERE (QueHizo IN (1,6) "
        Else
            NuevoCmd.CommandText &= "WHERE (QueHizo IN (0,1,6) "
        End If

        'Pone o quita las para llevar
        If Parametros(16) = "1" Then
            NuevoCmd.CommandText &= " OR QueHizo = 2) "
        Else
            NuevoCmd.CommandText &= ") "
        End If

        'Deja solo las que están en producción
        If Session("C_TieneElCampoEnProduccion") = 1 And Parametros(24) = "1" Then
            ' If Parametros(24) and Parametros(25) are both "1", both conditions are appended
            ' together.
            NuevoCmd.CommandText &= "AND (NOT EnProduccion IS NULL) "
        End If

        'Deja solo las que no están en producción
        If Session("C_TieneElCampoEnProduccion") = 1 And Parametros(25) = "1" Then
            NuevoCmd.CommandText &= "AND (EnProduccion IS NULL) "
        End If



        If idMesa = 0 Then
            NuevoCmd.CommandText &= " AND M.IdCaja IN (" + IDsCaja + ") AND (IdGrupo IN (" + IDsGrupo + ") OR C.IdProducto IN (" + IDsProducto + ")) "
        Else
            NuevoCmd.CommandText &= " AND M.IdMesa = " & idMesa
        End If
        ' Parametros(33) sets the sort direction for NumComanda. Sorting next by IdMesa and Tiempo
        ' keeps each block's rows adjacent, which the grouping depends on.
        NuevoCmd.CommandText &= " ORDER BY NumComanda " + Parametros(33) & ", C.IdMesa,  Tiempo  "

        NuevoCmd.Connection = NuevaCnx
        ' Both commands share one connection, so the alerts reader is closed before the order
        ' reader opens.
        AvisosCmd.Connection = NuevaCnx

        Dim encabezadoComanda As String = ""
        Dim tablaDeUnTiempo As String = ""
        Dim Alerta As String = ""
        Dim estiloComandaServida As String = ""


        Dim hayAviso As Boolean = False

        ' Divides the 12-column grid by the configured count. For example, "4" gives 4 columns of
        ' width "3", and "5" gives Floor(2.4) = 2. An empty or non-numeric value keeps 3 and "3".
        Columnas = "3"
        ColumnasTmp = 3
        If Parametros(22).Length > 0 Then
            If IsNumeric(Parametros(22)) Then
                ColumnasTmp = CInt(Parametros(22))
                Columnas = Math.Floor(12 / CInt(Parametros(22)))
            End If
        End If

        Try
            NuevaCnx.Open()

            'aqui leemos los avisos de KDS no leidos
            If Parametros(26) = "1" Then
                ' Lists unread alerts newest first. The time shown on each is the render time, not
                ' a stored value.
                AvisosCmd.CommandText = "SELECT * FROM AvisosAKDS WHERE Leido IS NULL ORDER BY IdAvisoKDS DESC"
                Try
                    dr2 = AvisosCmd.ExecuteReader
                    If dr2.HasRows Then
                        While dr2.Read
                            htmlComandas &= "<div class=""text-center col-sm-12 col-md-4 col-lg-" & Columnas & """>
                                                <div class=""unaviso"" idaviso=""" & dr2("IdAvisoKDS") & """>
                                                <h4>" & Server.HtmlEncode(dr2("Mensaje").ToString()) & "</h4><p>Leído a las: " & Now.ToLongTimeString & "</div></div>"
                        End While
                    End If
                    dr2.Close()
                Catch ex As Exception
                    ' A failure here is swallowed so the orders still render.
                    If dr2 IsNot Nothing Then dr2.Close()
                End Try

                ' Wraps the alert row only when at least one alert produced HTML.
                If htmlComandas.Length > 0 Then htmlComandas = "<div class=""row"" style=""padding-left: 15px; padding-right: 15px;"">" & htmlComandas & "</div>"
            End If


            dr1 = NuevoCmd.ExecuteReader

            Dim ColNueva As Integer = 1
            Dim ColObj As New List(Of String)

            Using (dr1)
                While dr1.Read

                    ' NULL order numbers and table ids are treated as 0 for grouping.
                    NumComandaNum = 0
                    IdMesaNum = 0
                    If Not IsDBNull(dr1("NumComanda")) Then
                        NumComandaNum = dr1("NumComanda")
                    End If
                    If Not IsDBNull(dr1("IdMesa")) Then
                        IdMesaNum = dr1("IdMesa")
                    End If


                    ' Seconds since the row was sent. It is computed for every row, and hayAviso
                    ' turns on if any row is within minEnVerde. The header below uses this age,
                    ' because TiempoActual is overwritten with the course number only later.
                    TiempoActual = DateDiff(DateInterval.Second, CDate(dr1("Enviada")), Now)
                    If TiempoActual <= minEnVerde Then
                        hayAviso = True
                    End If

                    ' For example, rows with (order, table) of (5,2), (5,2) and (5,3) give one
                    ' block for the first two rows and a new block at the third.
                    If Not (NumComandaTmp = NumComandaNum And IdMesaTmp = IdMesaNum) Then

                        If NumComandaTmp <> NumComandaNum Then
                            NumComandaTmp = dr1("NumComanda")
                            TiempoTmp = 0
                        End If
                        If IdMesaTmp <> IdMesaNum Then
                            IdMesaTmp = dr1("IdMesa")
                            TiempoTmp = 0
                        End If

                        ' The block's colour comes from its first row's age. For example, with
                        ' amarillo 600 and rojo 900, an age of 700 gives " alerta".
                        If TiempoActual > minEnRojo Then
                            clasesTarde = " tarde"
                            Alerta = "rojo"
                        ElseIf TiempoActual > minEnAmarillo Then
                            clasesTarde = " alerta"
                            Alerta = "amarillo"
                        Else
                            clasesTarde = ""
                            Alerta = ""
                        End If

                        Try
                            If Not IsDBNull(dr1("EnProduccion")) Then clasesTarde &= " enProduccion"

                        Catch ex As Exception

                        End Try


                        ' Settles the previous block. It is dropped if it showed no unserved row
                        ' and was not awaiting "Terminar"; otherwise its open table is closed and
                        ' it is queued. On the first row the initial True values emit nothing.
                        If Primera And GuardaTerminada Then 'cierra la comanda anterior y la agrega al string
                            tablaDeUnTiempo = ""
                            encabezadoComanda = ""
                        Else
                            If tablaDeUnTiempo.Length > 0 Then tablaDeUnTiempo &= "</table>"
                            ColObj.Add(encabezadoComanda + tablaDeUnTiempo & "</div>")
                            tablaDeUnTiempo = ""
                        End If

                        ' This outer div is closed only when the block is queued.
                        encabezadoComanda = "<div idmesa=""" & dr1("IdMesa") & """ comanda=""" & NumComandaTmp & """ class=""unaComanda" & clasesTarde & """>"
                        GuardaTerminada = True
                        If Parametros(28) = "1" Then
                            ' A scalar result of 0 keeps GuardaTerminada True, so no "Terminar"
                            ' header is added.
                            GuardaTerminada = CTAdapter.ScalarQueryComandaTerminada(CInt(dr1("IdMesa")), CInt(dr1("NumComanda"))) = 0
                        End If


                        If Parametros(23) = "1" Then
                            Try
                                If IsDBNull(dr1("EnProduccion")) Then
                                    encabezadoComanda &= "<h4><button name=""aProduccion"" class=""btn btn-primary"">A Producción</button></h4>"
                                End If
                            Catch ex As Exception

                            End Try
                        End If


                        If Parametros(28) = "1" And Not GuardaTerminada Then
                            encabezadoComanda &= "<h4 class=""terminada"" name=""terminar"">Terminar</h4>"
                        End If


                        ' The Boolean is written as "True" or "False".
                        encabezadoComanda &= "<div comandaTerminada=""" & GuardaTerminada & """ idmesa=""" & dr1("IdMesa") & """ numComanda=""" & dr1("NumComanda") & """ class=""encabezado"">"
                        If Parametros(27) = "1" Then
                            ' Compact header: the waiter name is cut to 15 characters and the age
                            ' is shown in minutes. For example, 125 s gives "2", while 20 s rounds
                            ' to 0 and "##" prints nothing.
                            encabezadoComanda &= "<p class=""" & Alerta & """>M:" & Server.HtmlEncode(dr1("Mesa").ToString()) & "," & Server.HtmlEncode(Left(dr1("Empleado").ToString, 15)) & "," & (TiempoActual / 60).ToString("##") & "m</p>"
                        Else

                            If Parametros(12) = "1" Then
                                encabezadoComanda &= "<h3>Mesa " & Server.HtmlEncode(dr1("Mesa").ToString()) & "</h3>"
                            End If

                            If Parametros(13) = "1" Then
                                encabezadoComanda &= "<h3>Comanda No. " & dr1("NumComanda") & "</h3>"
                            End If

                            If Parametros(14) = "1" Then
                                encabezadoComanda &= "<h4>" & Server.HtmlEncode(dr1("Empleado").ToString()) & "</h4>"
                            End If

                            encabezadoComanda &= "<h4>" & CDate(dr1("Enviada")).ToString("MMMM dd") & " " & CDate(dr1("Enviada")).ToString("HH:mm") & "</h4>"

                            ' Blocks awaiting "Terminar" omit the elapsed time.
                            If Parametros(28) = "0" Or GuardaTerminada Then
                                encabezadoComanda &= "<h4 class=""" & Alerta & """>Lleva " & (TiempoActual / 60).ToString("##") & " min(s)</h4>"
                            End If

                            If Not IsDBNull(dr1("NumCheque")) Then
                                If dr1("NumCheque") <> 0 Then
                                    encabezadoComanda &= "<h4>Cheque no. " & dr1("NumCheque") & "</h4>"
                                End If
                            End If
                        End If


                        If dr1("StatusMesa") = 2 Then
                            encabezadoComanda &= "<h4 class=""pagada"">*** Pagada ***</h4>"
                        End If


                        encabezadoComanda &= "</div>" 'cierra encabezado

                        'hay que mover los tiempos una vez que se está haciendo tabla nueva;
                        TiempoTmp = 0
                        ' The new block counts as empty until an unserved row is added.
                        Primera = True
                    End If

                    ' Served rows are skipped unless Parametros(17) is "1". Served rows that are
                    ' shown get the "servido" class but leave Primera True, so a block with only
                    ' served rows is later dropped unless it awaits "Terminar".
                    If IsDBNull(dr1("Servida")) Or Parametros(17) = "1" Then 'si los servidos vienen

                        TiempoActual = 0
                        If Not IsDBNull(dr1("Tiempo")) Then
                            TiempoActual = dr1("Tiempo")
                        End If

                        ' Course grouping adds a heading and a new table each time Tiempo changes;
                        ' for example, 1, 1, 2 gives headings "Tiempo 1" and "Tiempo 2". TiempoTmp
                        ' starts at 0 in each block, so a first row with Tiempo 0 gets no heading.
                        If TiempoTmp <> TiempoActual And Parametros(15) = 1 Then   'si parametros(15)=1 agrupa por tiempo
                            TiempoTmp = CInt(dr1("Tiempo"))
                            If tablaDeUnTiempo.Length > 0 Then tablaDeUnTiempo &= "</table>"
                            tablaDeUnTiempo &= "<h4 class=""tiempo"">Tiempo " & TiempoTmp & "</h4><table class=""table"">"
                        ElseIf tablaDeUnTiempo.Length = 0 Then
                            tablaDeUnTiempo = "<table class=""table"">"
                        End If

                        estiloComandaServida = ""
                        If Not IsDBNull(dr1("Servida")) Then
                            estiloComandaServida = "servido"
                        End If

                        qvModificadores = ""

                        If Not IsDBNull(dr1("Modificadores")) Then
                            If Not String.IsNullOrEmpty(dr1("Modificadores")) Then
                                ' Encoding happens before the line breaks are replaced, so only
                                ' the inserted <br> tags become markup.
                                qvModificadores &= Server.HtmlEncode(dr1("Modificadores").ToString())
                                qvModificadores = Replace(qvModificadores, vbCrLf, "<br>")
                            End If
                        End If

                        tablaDeUnTiempo &= "<tr class=""" & estiloComandaServida & """><td>" & dr1("Cantidad") & "</td>" &
                                                "<td idComanda=""" & dr1("IdComanda") & """>" & Server.HtmlEncode(dr1("NomProducto").ToString())

                        If qvModificadores.Length > 0 Then tablaDeUnTiempo &= "<br>" + qvModificadores

                        tablaDeUnTiempo &= "</td></tr>"


                        If IsDBNull(dr1("Servida")) Then Primera = False
                        If Parametros(6) = "1" Then

                        End If

                    End If


                End While

                ' Closes the last table. With no rows at all, both flags are still True, so
                ' nothing is queued.
                tablaDeUnTiempo &= "</table>"

                If Not Primera Or Not GuardaTerminada Then
                    ColObj.Add(encabezadoComanda + tablaDeUnTiempo + "</div>")
                End If

                ' Either one cell per block in read order, or a round-robin spread into
                ' ColumnasTmp columns. For example, 5 blocks in 3 columns gives column 1 blocks 1
                ' and 4, column 2 blocks 2 and 5, and column 3 block 3.
                If Parametros(21) = "1" Then
                    For Each q As String In ColObj
                        htmlComandas &= "<div class=""col-sm-12 col-md-4 col-lg-" + Columnas & """>" & q & "</div>"
                    Next

                Else
                    ColNueva = 1
                    Dim cuantas As Integer = 0
                    Dim arrColumnas As New List(Of String)
                    For cuantasCol As Integer = 1 To ColumnasTmp
                        arrColumnas.Add("")
                    Next


                    For Each q As String In ColObj
                        ' cuantas is the 0-based column index and advances together with ColNueva.
                        ' Both wrap after ColumnasTmp.
                        If ColNueva > ColumnasTmp Then
                            cuantas = 0
                            ColNueva = 1
                        End If

                        arrColumnas(cuantas) &= "<div class=""col-sm-12 col-md-12 col-lg-12"">" & q & "</div>"

                        cuantas += 1
                        ColNueva += 1

                    Next

                    ' Every column is emitted, even an empty one.
                    For cuantasCol As Integer = 0 To ColumnasTmp - 1
                        htmlComandas &= "<div class=""col-sm-12 col-md-" + Columnas & " col-lg-" & Columnas & """><div class=""row"" style=""margin-right: 0px;"">" & arrColumnas(cuantasCol) & "</div></div>"
                    Next


                End If

                ' The page reloads every minEnVerde seconds; for example, 60 becomes 60000 ms.
                htmlComandas &= "
<script>
setInterval(function() { location.reload(); }, " & minEnVerde * 1000 & ");
"
                htmlComandas &= vbCrLf & "var cuantoFalta = " & minEnVerde & "; " & vbCrLf

                ' avisa is declared only when some row was younger than minEnVerde.
                If hayAviso Then
                    htmlComandas &= "var avisa = true;" & vbCrLf
                End If

                comandasMismaAltura = IIf(Parametros(21) = "1", "true", "false")

                retieneComandasTerminadas = Parametros(29)


                htmlComandas &= "</script>"

            End Using

        Catch ex As Exception
            ' Appended after any alerts already built, so partial output remains ahead of the
            ' message.
            htmlComandas &= "<p class=""text-danger"">Error al leer las comandas: " & Server.HtmlEncode(ex.Message) & "</p>"
        Finally
            ' Runs on success and on failure alike.
            If NuevaCnx.State = ConnectionState.Open Then
                NuevaCnx.Close()
            End If
        End Try

        Return htmlComandas
    End Function
End Class

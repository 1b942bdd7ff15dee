Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A browser of one screen: its own WBUUID cookie, GETs, postbacks that carry the form's fields as
''' the page rendered them, and JSON calls to ComanderaWeb.asmx.
''' </summary>
Public Class Pantalla
    Public Const Sitio As String = "http://127.0.0.1:8080/"
    Public ReadOnly Id As String
    Public Html As String = ""
    Public Url As Uri
    Private ReadOnly Cookies As New CookieContainer

    Public Sub New(id As String)
        Me.Id = id
    End Sub

    ''' <summary>What Ingreso.aspx's script does before the form posts.</summary>
    Public Sub PonCookie()
        Cookies.Add(New Cookie("WBUUID", Id, "/", "127.0.0.1"))
    End Sub

    Private Function Pide(ruta As String, cuerpo As String, tipo As String) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(Sitio & ruta), HttpWebRequest)
        req.CookieContainer = Cookies
        If cuerpo IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = tipo
            Dim datos As Byte() = Encoding.UTF8.GetBytes(cuerpo)
            Using s As Stream = req.GetRequestStream()
                s.Write(datos, 0, datos.Length)
            End Using
        End If
        Using r As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), lector As New StreamReader(r.GetResponseStream())
            Url = r.ResponseUri
            Return lector.ReadToEnd()
        End Using
    End Function

    Public Function Abre(ruta As String) As String
        Html = Pide(ruta, Nothing, Nothing)
        Return Html
    End Function

    ''' <summary>Posts the page last opened: its inputs, checked boxes and selects, with the given name/value pairs in place of theirs.</summary>
    Public Function Envia(ParamArray campos() As String) As String
        Dim datos As New List(Of KeyValuePair(Of String, String))
        ' Each match is either a single input tag, or a whole select with its name in group 1 and
        ' its options' markup in group 2. Singleline lets the options span lines, and fields are
        ' collected in page order.
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>|<select[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            If m.Value.StartsWith("<select") Then
                ' Only the alternative that matches fills its group and the other stays empty, so
                ' joining both groups gives that option's value.
                Dim opcion As Match = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*value=""([^""]*)""|<option[^>]*value=""([^""]*)""")
                If opcion.Success Then datos.Add(Par(m.Groups(1).Value, opcion.Groups(1).Value & opcion.Groups(2).Value))
                Continue For
            End If
            Dim nombre As String = Atributo(m.Value, "name"), tipo As String = Atributo(m.Value, "type")
            ' Unnamed inputs, submit buttons and unchecked checkboxes or radios are left out, as a
            ' browser leaves them. A button the test needs is added through campos.
            If nombre = "" OrElse tipo = "submit" OrElse ((tipo = "checkbox" OrElse tipo = "radio") AndAlso Not m.Value.Contains("checked")) Then Continue For
            ' Atributo returns Nothing only for a missing value. A checked box with no value then
            ' posts "on", and any other input with no value posts "".
            datos.Add(Par(nombre, If(Atributo(m.Value, "value"), If(tipo = "checkbox", "on", ""))))
        Next
        ' Every rendered field with a given name is removed first, so the new pair replaces all
        ' copies. For example, Envia("Password", "x") drops the page's Password before adding "x".
        For i As Integer = 0 To campos.Length - 1 Step 2
            Dim nombre As String = campos(i)
            datos.RemoveAll(Function(d) d.Key = nombre)
        Next
        ' A pair whose value is Nothing only removes the field. campos must have an even length,
        ' because an odd one makes campos(i + 1) throw.
        For i As Integer = 0 To campos.Length - 1 Step 2
            If campos(i + 1) IsNot Nothing Then datos.Add(Par(campos(i), campos(i + 1)))
        Next
        ' The post goes to the last segment of the page last loaded. Names and values are
        ' percent-encoded and joined with & in collected order.
        Html = Pide(Url.Segments.Last(), String.Join("&", datos.Select(Function(d) Uri.EscapeDataString(d.Key) & "=" & Uri.EscapeDataString(d.Value))), "application/x-www-form-urlencoded")
        Return Html
    End Function

    Private Shared Function Par(k As String, v As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(k, v)
    End Function

    Private Shared Function Atributo(etiqueta As String, nombre As String) As String
        ' The name must follow whitespace and take a double-quoted value, so single-quoted or
        ' unquoted attributes are not found.
        Dim m As Match = Regex.Match(etiqueta, "\s" & nombre & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), If(nombre = "value", Nothing, ""))
    End Function

    Public Function Ingresa(clave As String) As String
        ' The login page is fetched first so Envia has its form. The cookie goes in after that GET
        ' but before the post, the same order as the page's script.
        Abre("Ingreso.aspx")
        PonCookie()
        Return Envia("Password", clave, "Adelante", "Adelante")
    End Function

    ''' <summary>What the display's script sends on a click.</summary>
    Public Function Actualiza(EsteIdComanda As Integer, listaDeProductos As String, numeroDeComanda As Integer, idMesa As Integer, Optional enviaAProduccion As Integer = 0, Optional terminaComanda As Integer = 0) As String
        ' The JSON is built by hand and listaDeProductos goes between quotes unescaped, so it must
        ' contain no quote or backslash. retieneComandasTerminadas is always sent as 12.
        Return Pide("ComanderaWeb.asmx/Actualiza", String.Format("{{""EsteIdComanda"":{0},""listaDeProductos"":""{1}"",""numeroDeComanda"":{2},""enviaAProduccion"":{3},""terminaComanda"":{4},""idMesa"":{5},""retieneComandasTerminadas"":12}}",
                                                                 EsteIdComanda, listaDeProductos, numeroDeComanda, enviaAProduccion, terminaComanda, idMesa), "application/json; charset=utf-8")
    End Function

    ''' <summary>
    ''' Gives tests the raw request: Nothing as cuerpo makes a GET, anything else a POST with that
    ''' content type. Html is left untouched.
    ''' </summary>
    Public Function Llama(ruta As String, cuerpo As String, tipo As String) As String
        Return Pide(ruta, cuerpo, tipo)
    End Function

    ''' <summary>The class attribute of an order's block on the display, Nothing when it is not shown.</summary>
    Public Function ClaseDeComanda(num As Integer) As String
        ' Only matches when the comanda attribute is followed directly by class, separated by one
        ' space.
        Dim m As Match = Regex.Match(Html, "comanda=""" & num & """ class=""([^""]*)""")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function
End Class

''' <summary>The stand-in's data, read and written through SqlClient.</summary>
Public Module Datos
    Public Const Conexion As String = "Data Source=127.0.0.1;Initial Catalog=Infocaja;User ID=comandera;Password=comandera"
    ''' <summary>
    ''' Shared by every caller in the process. The first id handed out is 1001 and each call adds
    ''' one, so ids do not repeat within a run.
    ''' </summary>
    Private siguiente As Integer = 1000

    Public Function Consulta(sql As String, ParamArray valores() As Object) As Object
        Using cn As New SqlConnection(Conexion), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Nuevo() As Integer
        siguiente += 1
        Return siguiente
    End Function

    ''' <summary>A table in a caja of its own, so a screen that monitors that caja sees only the test's orders.</summary>
    Public Function NuevaMesa(Optional status As Integer = 1) As Integer
        Dim id As Integer = Nuevo()
        Consulta("INSERT INTO Cajas VALUES (@p0, @p1)", id, "Caja " & id)
        ' @p0 fills two columns, so the table and its caja share one id and the table sits alone
        ' in its caja.
        Consulta("INSERT INTO Mesas VALUES (@p0, @p1, @p2, @p0)", id, "T" & id, status)
        Return id
    End Function

    ''' <summary>An order sent minutos ago by Ana López; returns its number, and its items are number + 1, + 2...</summary>
    Public Function NuevaComanda(idMesa As Integer, minutos As Integer, queHizo As Integer, ParamArray productos() As Integer) As Integer
        Dim num As Integer = Nuevo()
        For Each producto As Integer In productos
            ' One row per product, all with NumComanda num. The time is set minutos back so the
            ' order shows that age.
            Consulta("INSERT INTO Comandas (IdComanda, IdProducto, NumComanda, NumCheque, Cantidad, Enviada, Tiempo, IdMesa, IdEmpleado, QueHizo) VALUES (@p0, @p1, @p2, 0, 1, @p3, 1, @p4, 1, @p5)",
                     Nuevo(), producto, num, Now.AddMinutes(-minutos), idMesa, queHizo)
        Next
        Return num
    End Function

    Public Sub Configura(pantalla As Pantalla, ParamArray pares() As Object)
        For i As Integer = 0 To pares.Length - 1 Step 2
            ' Values are stored as text. Being an UPDATE, a pair whose IdParametro has no row for
            ' this machine changes nothing.
            Consulta("UPDATE Comanderas_Configuracion SET Valor = @p0 WHERE Maquina = @p1 AND IdParametro = @p2", CStr(pares(i + 1)), pantalla.Id, pares(i))
        Next
    End Sub

    ''' <summary>A signed-in screen that monitors the caja of mesa, every group, yellow at 5 and red at 15 minutes.</summary>
    Public Function PantallaDe(id As String, mesa As Integer, ParamArray pares() As Object) As Pantalla
        Dim p As New Pantalla(id)
        ' Signing in sets the WBUUID cookie under which this screen's configuration rows are keyed
        ' by Id.
        p.Ingresa("1234")
        Configura(p, 4, "[" & mesa & "]", 5, "[1][2][3]", 2, 300, 3, 900)
        ' The caller's pairs run after the defaults, so they override them.
        Configura(p, pares)
        ' The display is opened last so it renders with the final configuration.
        p.Abre("Default.aspx")
        Return p
    End Function
End Module

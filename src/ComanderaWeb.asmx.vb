Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.HttpContext
Imports System.Data.SqlClient


<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<System.Web.Script.Services.ScriptService()> _
Public Class Funciones
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "HelloWorld"
    End Function

    ''' <summary>
    ''' Runs in two stages. First, any unserved line of a product in
    ''' Comanderas_ProductosNoMonitoreados is stamped as served. Then one action is chosen from the
    ''' arguments in this order: a notice marked read, a finished-order cleanup, an order sent to
    ''' production, one line served, a list of lines served, or a whole order served. The result is
    ''' the error text serialized as JSON, which is empty on success; "No hizo nada" is returned
    ''' unserialized when nothing identifies the lines.
    ''' </summary>
    <WebMethod(), ScriptMethod(ResponseFormat:=ResponseFormat.Json, UseHttpGet:=False, XmlSerializeString:=False)> _
    Public Function Actualiza(ByVal EsteIdComanda As Integer, ByVal listaDeProductos As String, ByVal numeroDeComanda As Integer, ByVal enviaAProduccion As Integer, ByVal terminaComanda As Integer, ByVal idMesa As Integer, ByVal retieneComandasTerminadas As Integer) As String
        Dim serial As JavaScriptSerializer
        Dim txtMensaje As String = ""
        Dim cn As New SqlClient.SqlConnection(My.Settings.InfocajaConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim cmd2 As String

        'Quita los productos no monitoreados 
        cmd.Connection = cn
        ' This first pass opens and closes the connection on its own, and its errors are swallowed
        ' so the chosen action below still runs.
        Try
            cmd.CommandText = "UPDATE Comandas SET Servida = GETDATE() WHERE Servida IS NULL AND Idproducto IN (SELECT IdProducto FROM Comanderas_ProductosNoMonitoreados)"
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            cn.Close()
        End Try

        ' cmd2 holds an optional second statement that runs after the main one on the same open
        ' connection; an empty string means none.
        cmd2 = ""
        cmd.CommandText = ""
        ' The literal "Aviso" in listaDeProductos turns EsteIdComanda into an IdAvisoKDS.
        If (listaDeProductos = "Aviso") Then
            cmd.CommandText = "UPDATE AvisosAKDS SET Leido = GETDATE() WHERE IdAvisoKDS = " & EsteIdComanda
        ElseIf (terminaComanda = 1) Then
            ' Removes this table's finished record and every record finished
            ' retieneComandasTerminadas or more hours ago; with 4, a record finished 5 hours ago
            ' is deleted.
            cmd.CommandText = "DELETE Comanderas_ComandasTerminadas WHERE (IdMesa = " & idMesa & " AND NumComanda = " & numeroDeComanda & ") OR (DATEDIFF(hh,Terminada,GETDATE()) >= " & retieneComandasTerminadas & ") "
        Else
            Dim qrComandasListas As New ComanderaDataSetTableAdapters.Comanderas_ProductosListosTableAdapter
            ' The OLE DB adapter needs a Provider prefix and takes SSPI where the SqlClient string
            ' says True.
            qrComandasListas.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.Settings.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")
            If (enviaAProduccion = 1) Then
                ' QueHizo 0 becomes 6 and any other value is kept; the clause added after the
                ' branches limits this to unserved lines.
                cmd.CommandText = "UPDATE Comandas SET QueHizo = CASE WHEN QueHizo = 0 THEN 6 ELSE QueHizo END, EnProduccion = '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE NumComanda = " & numeroDeComanda & " AND IdMesa = " & idMesa
            Else
                If (EsteIdComanda <> 0) Then
                    cmd.CommandText = "UPDATE Comandas SET Servida = '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "', QueHizo = CASE WHEN QueHizo = 0 THEN 6 ELSE QueHizo END WHERE IdComanda = " & EsteIdComanda
                    ' Records the order as finished only when no line of it is left unserved; it
                    ' runs after the main update, so the line just served already counts.
                    cmd2 = "IF ((SELECT COUNT(*) FROM Comandas WHERE IdMesa = " & idMesa & " AND NumComanda = " & numeroDeComanda & " AND Servida IS NULL) = 0) INSERT Comanderas_ComandasTerminadas VALUES(" & idMesa & "," & numeroDeComanda & ", GETDATE())"
                    ' The adapter insert runs right away on its own connection, before either SQL
                    ' statement built here.
                    qrComandasListas.InsertQueryPorIdComanda(EsteIdComanda)
                Else
                    If (listaDeProductos.Length > 0) Then
                        ' Non-numeric entries are dropped, so "12,x,15" yields the ids 12 and 15.
                        Dim txt = listaDeProductos.Split(",")
                        Dim idsValidos As New List(Of String)
                        For Each elemento As String In txt
                            Dim idValido As Integer
                            If (Integer.TryParse(elemento, idValido)) Then
                                idsValidos.Add(idValido.ToString())
                            End If
                        Next

                        cmd.CommandText = "UPDATE Comandas SET Servida = '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "', QueHizo = CASE WHEN QueHizo = 0 THEN 6 ELSE QueHizo END WHERE IdComanda IN (" & String.Join(",", idsValidos) & ") "
                        cmd2 = "IF ((SELECT COUNT(*) FROM Comandas WHERE IdMesa = " & idMesa & " AND NumComanda = " & numeroDeComanda & " AND Servida IS NULL) = 0) INSERT Comanderas_ComandasTerminadas VALUES(" & idMesa & "," & numeroDeComanda & ", GETDATE())"

                        For ind As Integer = 0 To idsValidos.Count - 1
                            If (idsValidos(ind) <> "") Then
                                qrComandasListas.InsertQueryPorIdComanda(CInt(idsValidos(ind)))
                            End If
                        Next
                    Else
                        If (numeroDeComanda <> 0) Then
                            ' Whole order: QueHizo is forced to 6, and the finished record is
                            ' inserted without checking for unserved lines.
                            cmd.CommandText = "UPDATE Comandas SET Servida = '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "', QueHizo = 6 WHERE NumComanda = " & numeroDeComanda & " AND IdMesa = " & idMesa
                            cmd2 = "INSERT Comanderas_ComandasTerminadas VALUES(" & idMesa & "," & numeroDeComanda & ", GETDATE())"
                            qrComandasListas.InsertQueryPorNumComanda(numeroDeComanda)
                        Else
                            Return "No hizo nada"
                        End If
                    End If
                End If
            End If
            ' Added in every branch except the notice and delete branches, so only lines without a
            ' Servida value are stamped.
            cmd.CommandText += " AND Servida IS NULL; "

        End If

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' The second statement runs only if the first did not throw, and both share the
            ' connection opened above.
            If (cmd2.Length > 0) Then
                cmd.CommandText = cmd2
                cmd.ExecuteNonQuery()
            End If
            cn.Close()
            txtMensaje = ""
        Catch ex As Exception
            ' The exception text goes back to the caller in place of the empty success string.
            txtMensaje = "Comanderas: error en Actualiza " & ex.Message
        Finally
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
            End If
        End Try

        ' Serializing a plain string yields a JSON string literal, for example "" on success.
        serial = New JavaScriptSerializer()
        Return serial.Serialize(txtMensaje)
    End Function

    ''' <summary>
    ''' Returns a fixed list of two Employee objects as a JSON array of {Name, Company} objects.
    ''' </summary>
    <WebMethod(), ScriptMethod(ResponseFormat:=ResponseFormat.Json, UseHttpGet:=False, XmlSerializeString:=False)> _
    Public Function ListaDeCoches() As String
        Dim oListEmp As New List(Of Employee)()
        Dim emp As New Employee()
        emp.Name = "Nombre 1"
        emp.Company = "Compañía 1"

        oListEmp.Add(emp)
        emp = New Employee()
        emp.Name = "Nombre 2"
        emp.Company = "Compañía 2"
        oListEmp.Add(emp)
        Dim ser As New JavaScriptSerializer
        Return ser.Serialize(oListEmp)
    End Function

End Class

''' <summary>
''' Public fields, which JavaScriptSerializer writes out as JSON properties.
''' </summary>
Public Class Employee
    Public Name As String
    Public Company As String
End Class

Imports System.Data
Imports System.Data.SqlClient
Public Class ProductosNoMonitoreados
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The lists are built on the first request only.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (Not IsPostBack) Then
            Refresca()
        End If
    End Sub
    ''' <summary>
    ''' Builds a group selector, with option 0 for all groups, and one checkbox per active product.
    ''' Each product div carries an idgrupo attribute matching the selector values, and names are
    ''' HTML-encoded.
    ''' </summary>
    Private Sub Refresca()
        Dim qrGruposProductos As New ComanderaDataSetTableAdapters.GrupoProductosTableAdapter
        Dim grupos As New ComanderaDataSet.GrupoProductosDataTable
        qrGruposProductos.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.Settings.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")
        qrGruposProductos.FillByOrdenado(grupos)
        Dim losGrupos As String = ""
        Dim elFiltroDeGrupos As String = "<option value=""0"">Todos</option>"
        For Each grupo As ComanderaDataSet.GrupoProductosRow In grupos
            elFiltroDeGrupos += "<option value=""" & grupo.IdGrupo & """>" & Server.HtmlEncode(grupo.NomGrupo) & "</option>"
        Next
        FiltraGrupos.InnerHtml = "<select id=""elGrupo"" class=""form-control"">" & elFiltroDeGrupos & "</select>"

        losGrupos = ""
        Dim qr As New ComanderaDataSetTableAdapters.productosTableAdapter
        Dim productos As New ComanderaDataSet.productosDataTable
        qr.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.Settings.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")
        qr.FillByActivos(productos)
        For Each producto As ComanderaDataSet.productosRow In productos.Rows
            losGrupos += "<div class=""col-sm-12 col-md-3 col-lg-3"" name=""losProductos"" idgrupo=""" & producto.IdGrupo & """><div class=""checkbox""><label><input type=""checkbox"" name=""Productos"" value=""" & producto.IdProducto & """"
            ' A product starts checked when its OrdenEnPantalla is 1.
            If (producto.OrdenEnPantalla = 1) Then
                losGrupos += " checked "
            End If
            losGrupos += " />" & Server.HtmlEncode(producto.NomProducto) & "</label></div></div>"
        Next
        Me.Productos.InnerHtml = losGrupos
    End Sub
    ''' <summary>
    ''' Checked boxes post their values as a comma-separated Productos field. Valid integers become
    ''' a UNION ALL chain, so "3,7" gives "SELECT 3 UNION ALL SELECT 7", and the table is then
    ''' replaced with those ids in one batch.
    ''' </summary>
    Protected Sub GuardaPNM_Click(sender As Object, e As EventArgs) Handles GuardaPNM.Click
        Dim Productos As String = If(Me.Request.Form("Productos"), "")
        Dim cn As New SqlConnection(My.Settings.InfocajaConnectionString)
        Dim cmd As New SqlCommand
        cmd.CommandText = ""
        For Each producto As String In Productos.Split(",")
            Dim idProducto As Integer
            If (Integer.TryParse(producto, idProducto)) Then
                If (cmd.CommandText.Length() > 0) Then
                    cmd.CommandText += " UNION ALL "
                End If
                cmd.CommandText += "SELECT " & idProducto
            End If
        Next
        ' The success text is set first and overwritten if the batch throws.
        resultado.InnerHtml = "<p class=""text-success"">Productos actualizados correctamente !!!</p>"
        ' With no product checked the list is emptied: the INSERT selects no row.
        If (cmd.CommandText.Length() = 0) Then cmd.CommandText = "SELECT IdProducto FROM Productos WHERE 1 = 0"
        If (cmd.CommandText.Length() > 0) Then
            ' The delete and the insert go out as one batch, so the table ends up holding exactly
            ' the selected ids.
            cmd.CommandText = "DELETE Comanderas_ProductosNoMonitoreados; INSERT Comanderas_ProductosNoMonitoreados " & cmd.CommandText
            Try
                cmd.Connection = cn
                cn.Open()
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                resultado.InnerHtml = "<p class=""text-danger"">Error al actualizar:<br>" & ex.Message & "</p>"
            Finally
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                End If
            End Try
        End If
    End Sub
End Class

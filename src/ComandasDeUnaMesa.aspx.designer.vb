Option Strict On
Option Explicit On


Partial Public Class ComandasDeUnaMesa

    '''<summary>
    '''MesasList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MesasList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''LasComandas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LasComandas As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class

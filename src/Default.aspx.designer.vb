Option Strict On
Option Explicit On

Partial Public Class _Default

    '''<summary>
    '''Control LasComandas.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents LasComandas As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class

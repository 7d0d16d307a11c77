Partial Public Class EditaPaquete
    
    '''<summary>
    '''Control Version.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Version As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''Control cualPaquete.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents cualPaquete As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''Control mainsubmenu.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents mainsubmenu As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''Control Nuevo.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Nuevo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''Control alaMesa.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents alaMesa As Global.System.Web.UI.HtmlControls.HtmlAnchor
    
    '''<summary>
    '''Control EstaMesa.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents EstaMesa As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''Control EsteProducto.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents EsteProducto As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''Control olEdita.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents olEdita As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''Control IdMesa.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents IdMesa As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control IdComanda.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents IdComanda As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control IdProductoDelPaquete.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents IdProductoDelPaquete As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control NumComanda.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents NumComanda As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control OndeVoy.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents OndeVoy As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control Cantidades.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Cantidades As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control PrecioPaquete.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents PrecioPaquete As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''Control Mensaje.
    '''</summary>
    '''<remarks>
    '''Campo generado automáticamente.
    '''Para modificarlo, mueva la declaración del campo del archivo del diseñador al archivo de código subyacente.
    '''</remarks>
    Protected WithEvents Mensaje As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class

Partial Public Class Inventory_DocumentTemplate_EditMultiMaterials

    '''<summary>
    '''responseText control.
    '''</summary>
    Protected WithEvents responseText As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblMaterialCode control.
    '''</summary>
    Protected WithEvents lblMaterialCode As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMaterialName control.
    '''</summary>
    Protected WithEvents lblMaterialName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAmount control.
    '''</summary>
    Protected WithEvents lblAmount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPricePerUnit control.
    '''</summary>
    Protected WithEvents lblPricePerUnit As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDiscount control.
    '''</summary>
    Protected WithEvents lblDiscount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDiscountAmount control.
    '''</summary>
    Protected WithEvents lblDiscountAmount As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDiscountPercent control.
    '''</summary>
    Protected WithEvents lblDiscountPercent As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblUnitName control.
    '''</summary>
    Protected WithEvents lblUnitName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblVAT control.
    '''</summary>
    Protected WithEvents lblVAT As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMaterialSupplier control.
    '''</summary>
    Protected WithEvents lblMaterialSupplier As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblStock control.
    '''</summary>
    Protected WithEvents lblStock As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSuccess control.
    '''</summary>
    Protected WithEvents lblSuccess As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblError control.
    '''</summary>
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMsgRecvUpTo control.
    '''</summary>
    Protected WithEvents lblMsgRecvUpTo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkRemoveZeroAmount control.
    '''</summary>
    Protected WithEvents chkRemoveZeroAmount As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnDoload control.
    '''</summary>
    Protected WithEvents btnDoload As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''btnCancel control.
    '''</summary>
    Protected WithEvents btnCancel As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''btnClose control.
    '''</summary>
    Protected WithEvents btnClose As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''hdfDocumentID control.
    '''</summary>
    Protected WithEvents hdfDocumentID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdfDocumentShopID control.
    '''</summary>
    Protected WithEvents hdfDocumentShopID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdfTemplateDocumentID control.
    '''</summary>
    Protected WithEvents hdfTemplateDocumentID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdfTemplateDocumentShopID control.
    '''</summary>
    Protected WithEvents hdfTemplateDocumentShopID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdfIndexList control.
    '''</summary>
    Protected WithEvents hdfIndexList As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdfTotalrecord control.
    '''</summary>
    Protected WithEvents hdfTotalrecord As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''condition control.
    '''</summary>
    Protected WithEvents condition As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''msgResponse control.
    '''</summary>
    Protected WithEvents msgResponse As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

End Class

Partial Public Class HandoutSettings

    '''<summary>
    '''plModuleID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plModuleID As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpModuleID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpModuleID As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plSuggestedUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plSuggestedUsername As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtSuggestedUsername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSuggestedUsername As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valUsernameIsValid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valUsernameIsValid As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''plCategories control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plCategories As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''lstCategoryMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstCategoryMode As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''lstCategories control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstCategories As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lblSelectMultiple control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSelectMultiple As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dshSecuritySettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshSecuritySettings As Global.DotNetNuke.UI.UserControls.SectionHeadControl

    '''<summary>
    '''tblSecuritySettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblSecuritySettings As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plPermissions As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''grdPermissions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdPermissions As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''dshPdfSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshPdfSettings As Global.DotNetNuke.UI.UserControls.SectionHeadControl

    '''<summary>
    '''tblPdfSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblPdfSettings As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plPageSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plPageSize As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpPageSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpPageSize As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plPageOrientation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plPageOrientation As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpPageOrientation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpPageOrientation As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plPageCompression control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plPageCompression As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpPageCompression control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpPageCompression As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''plMarginLeft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMarginLeft As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtMarginLeft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMarginLeft As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valMarginLeft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginLeft As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valMarginLeftIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginLeftIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''plMarginRight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMarginRight As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtMarginRight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMarginRight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valMarginRight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginRight As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valMarginRightIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginRightIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''plMarginBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMarginBottom As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtMarginBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMarginBottom As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valMarginBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginBottom As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valMarginBottomIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginBottomIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''plMarginTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plMarginTop As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtMarginTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMarginTop As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valMarginTop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginTop As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valMarginTopIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valMarginTopIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''dshHeaderSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshHeaderSettings As Global.DotNetNuke.UI.UserControls.SectionHeadControl

    '''<summary>
    '''tblHeaderSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblHeaderSettings As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plShowHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plShowHeader As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''lstHeaderOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstHeaderOptions As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''plHeaderCoverPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHeaderCoverPage As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''chkHeaderCoverPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkHeaderCoverPage As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trHeaderHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHeaderHeight As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plHeaderHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHeaderHeight As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtHeaderHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHeaderHeight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valHeaderHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valHeaderHeight As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valHeaderHeightIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valHeaderHeightIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''trHeaderText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHeaderText As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plHeaderText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHeaderText As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHeader As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trHeaderTextFont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHeaderTextFont As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plHeaderTextFont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHeaderTextFont As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpHeaderFont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpHeaderFont As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''trHeaderTextColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHeaderTextColor As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plHeaderTextColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHeaderTextColor As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpHeaderColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpHeaderColor As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''trHeaderTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trHeaderTextSize As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plHeaderTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plHeaderTextSize As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtHeaderTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHeaderTextSize As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valHeaderTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valHeaderTextSize As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valHeaderTextSizeIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valHeaderTextSizeIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''dshFooterSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dshFooterSettings As Global.DotNetNuke.UI.UserControls.SectionHeadControl

    '''<summary>
    '''tblFooterSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblFooterSettings As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''plShowFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plShowFooter As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''lstFooterOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstFooterOptions As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''trFooterCoverPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterCoverPage As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterCoverPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterCoverPage As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''chkFooterCoverPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkFooterCoverPage As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''trFooterHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterHeight As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterHeight As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtFooterHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFooterHeight As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valFooterHeight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valFooterHeight As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valFooterHeightIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valFooterHeightIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''trFooterText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterText As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterText control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterText As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtFooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFooter As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trFooterTextFont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterTextFont As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterTextFont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterTextFont As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpFooterTextFont control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpFooterTextFont As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''trFooterTextColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterTextColor As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterTextColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterTextColor As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''drpFooterColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpFooterColor As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''trFooterTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterTextSize As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterTextSize As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''txtFooterTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFooterTextSize As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''valFooterTextSize control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valFooterTextSize As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''valFooterTextSizeIsNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents valFooterTextSizeIsNumber As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''trFooterPageNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trFooterPageNumber As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''plFooterPageNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents plFooterPageNumber As Global.DotNetNuke.UI.UserControls.LabelControl

    '''<summary>
    '''chkFooterPageNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkFooterPageNumber As Global.System.Web.UI.WebControls.CheckBox
End Class

Partial Public Class Radiology_Dashboards

    '''<summary>
    '''divLoadMessage control.
    '''</summary>
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''divDash control.
    '''</summary>
    Protected WithEvents divDash As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divRightInner control.
    '''</summary>
    Protected WithEvents divRightInner As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''diDashRight control.
    '''</summary>
    Protected WithEvents diDashRight As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''hidCurpage control.
    '''</summary>
    Protected WithEvents hidCurpage As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''btnNext control.
    '''</summary>
    Protected WithEvents btnNext As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btnPrev control.
    '''</summary>
    Protected WithEvents btnPrev As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''divButtons control.
    '''</summary>
    Protected WithEvents divButtons As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

End Class

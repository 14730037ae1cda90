Namespace Cylaza.Sysatro.CAS.Domain

    Public Class LabResultBLL

        ''' <summary>
        ''' GRP_KEY of the user's dashboard groups at the hospital, by GRP_KEY.
        ''' </summary>
        Public Function GetGroupCodeForUser(ByVal userCode As String, ByVal hoCode As String) As DataTable
            Return Db.GetTable("SELECT GRP_KEY FROM USERGROUPS WHERE USERCODE = @user AND HOCODE = @ho ORDER BY GRP_KEY",
                               "user", userCode, "ho", hoCode)
        End Function

        ''' <summary>
        ''' The group's charts of the module, by DB_ORDER.
        ''' </summary>
        Public Function GetDashboardSettings(ByVal grpCode As String, ByVal moduleName As String) As DataTable
            Return Db.GetTable("SELECT d.DB_CODE, c.DBC_UNIQUEID, c.DBC_DISPLAYNAME, c.DBC_DASHBOARDNOTE, d.GRAPHTYPE, d.GRAPHDIMENSION " &
                               "FROM DASHBOARD d JOIN DASHBOARDCATALOG c ON c.DBC_CODE = d.DBC_CODE " &
                               "WHERE d.GRP_KEY = @grp AND c.DBC_MODULE = @module ORDER BY d.DB_ORDER, d.DB_CODE",
                               "grp", grpCode, "module", moduleName)
        End Function

    End Class

End Namespace

Namespace Cylaza.Mediware.CAS.Domain
    Public Class MenuBLL
        ''' <summary>The menu rights (CMENU_UNIQUEID) that the user has in the module at the hospital.</summary>
        Public Function GetUserMenuData(ByVal MhCode As String, ByVal UserCode As String, ByVal UserName As String, ByVal ModuleCode As String, ByVal MenuType As String, ByVal ParentId As String) As DataTable
            Return Db.Query("SELECT CMENU_UNIQUEID FROM USERMENU WHERE MH_CODE = @p0 AND US_CODE = @p1 AND CMENU_MODULE = @p2", MhCode, UserCode, ModuleCode)
        End Function
    End Class
End Namespace

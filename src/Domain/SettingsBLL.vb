Namespace Cylaza.Mediware.CAS.Domain
    Public Class HospitalSettingsDto
        ''' <summary>Where patient photos are served from.</summary>
        Public Property WebImagePath As String
    End Class

    Public Class SettingsBLL
        ''' <summary>The settings of the hospital, the first one as HospitalBLL.Retrieve lists them.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim dt As DataTable = Db.Query("SELECT HOC_WEBIMAGEPATH FROM HOSPITAL ORDER BY MH_CODE LIMIT 1")
            Return New HospitalSettingsDto With {.WebImagePath = If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")}
        End Function
    End Class
End Namespace

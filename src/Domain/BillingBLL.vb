Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The billing screen's discount look-ups.</summary>
    Public Class BillingBLL
        ''' <summary>
        ''' Matches case-insensitively anywhere in DAC_DESC. A Nothing search goes in as NULL, and
        ''' COALESCE turns it into '', so the pattern becomes '%%' and every authority with a
        ''' description is returned.
        ''' </summary>
        Public Function GetDiscAuthorityList(ByVal SearchVal As String) As DataTable
            Return Db.Query("SELECT DA_CODE, DAC_DESC FROM DISCAUTHORITY WHERE UPPER(DAC_DESC) LIKE '%' || UPPER(COALESCE(@p0, '')) || '%' ORDER BY DAC_DESC", SearchVal)
        End Function

        Public Function GetDiscCategoryList(ByVal SearchVal As String, ByVal DcCode As String) As DataTable
            Return Db.Query("SELECT DC_CODE, DCC_DESC FROM DISCCATEGORY WHERE UPPER(DCC_DESC) LIKE '%' || UPPER(COALESCE(@p0, '')) || '%' ORDER BY DCC_DESC", SearchVal)
        End Function
    End Class
End Namespace

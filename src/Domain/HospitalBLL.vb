Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>What a hospital look-up is limited by; an empty one takes every hospital.</summary>
    Public Class Criteria
    End Class

    Public Class HospitalDto
        ''' <summary>The number of decimals that amounts are shown with.</summary>
        Public Property HospitalDecimal As Decimal
    End Class

    Public Class HospitalBLL
        Public Function Retrieve(ByVal crit As Criteria) As List(Of HospitalDto)
            Dim list As New List(Of HospitalDto)
            For Each row As DataRow In Db.Query("SELECT HON_DECIMAL FROM HOSPITAL ORDER BY MH_CODE").Rows
                list.Add(New HospitalDto With {.HospitalDecimal = row("HON_DECIMAL")})
            Next
            Return list
        End Function
    End Class
End Namespace

Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL
        ''' <summary>The typed patient number as PATIENT stores it, whatever its case; as typed when no patient has it.</summary>
        Public Function PatientNumberConvert(ByVal PtNo As String) As String
            Dim dt As DataTable = Db.Query("SELECT PT_NO FROM PATIENT WHERE UPPER(PT_NO) = UPPER(@p0)", PtNo)
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), PtNo)
        End Function
    End Class
End Namespace

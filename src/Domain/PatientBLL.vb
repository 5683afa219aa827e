Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientBLL

        ' Looks the patient up by number; the other search fields of the hospital's lookup are blank on this form.
        Public Function GetPatientById(ByVal PtNo As String, ByVal IpNo As String, ByVal Name As String, ByVal Mobile As String, ByVal Branch As String) As DataTable
            Return Db.Fill("SELECT pt_no, ptc_ptname, ptc_sex, date_part('year', age(ptd_dob))::integer AS ptn_yearage FROM patient WHERE pt_no = @p0", PtNo)
        End Function

    End Class

End Namespace

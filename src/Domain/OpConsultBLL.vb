Namespace Cylaza.Mediware.CAS.Domain

    Public Class OpConsultBLL

        ' The doctor's out-patient consultation of the visit; OpnKey is 0 while the visit has none.
        Public Function GetOpConsultation(ByVal VisitNo As String, ByVal PtNo As String, ByVal DoCode As String, ByVal Mode As String) As OpConsultDto
            Dim dto As New OpConsultDto
            Dim dt As DataTable = Db.Fill("SELECT opn_key, visit_date FROM opconsult WHERE visit_slno = @p0 AND pt_no = @p1 AND do_code = @p2", VisitNo, PtNo, DoCode)
            If dt.Rows.Count > 0 Then
                dto.OpnKey = dt.Rows(0)("opn_key")
                dto.VisitDate = dt.Rows(0)("visit_date")
            End If
            Return dto
        End Function

    End Class

End Namespace

Namespace Cylaza.Mediware.CAS.Domain

    Public Class InfertilityBLL

        Public Function GetInfertilityData(ByVal PtNo As String, ByVal VisitNo As String, ByVal OpnKey As String, ByVal DoCode As String) As DataTable
            ' OpnKey comes in as text and CInt converts it, so an empty or non-numeric key throws
            ' here rather than matching nothing.
            Return Db.Fill("SELECT * FROM infertility WHERE pt_no = @p0 AND visit_slno = @p1 AND opn_key = @p2 AND do_code = @p3", PtNo, VisitNo, CInt(OpnKey), DoCode)
        End Function

        Public Function GetSemen_Data(ByVal PtNo As String, ByVal VisitNo As String, ByVal OpnKey As String, ByVal DoCode As String) As DataTable
            ' Result rows carry only opn_key, so they are found through the matching infertility
            ' record and come back sorted by isn_slno.
            Return Db.Fill("SELECT s.* FROM infertility_semen s JOIN infertility i ON i.opn_key = s.opn_key WHERE i.pt_no = @p0 AND i.visit_slno = @p1 AND i.opn_key = @p2 AND i.do_code = @p3 ORDER BY s.isn_slno", PtNo, VisitNo, CInt(OpnKey), DoCode)
        End Function

        ' Creates the visit's consultation when it has none, then the couple's record and its result rows.
        Public Function Create(ByVal Infertility As InfertilityDto, ByVal OpConsult As OpConsultDto, ByVal ObstList As List(Of InfertilityObstDto), ByVal SemenList As List(Of InfertilitySemenDto), ByVal Section As String) As Boolean
            Try
                ' Every write of the save runs in this one transaction; if any statement throws,
                ' disposal without Commit rolls it all back, so no consultation is left without
                ' its record.
                Using con = Db.Open(), tran = con.BeginTransaction()
                    If OpConsult.OpnKey = 0 Then
                        ' The key from RETURNING is written into the caller's OpConsultDto, so the
                        ' following statements and the caller see the new consultation.
                        OpConsult.OpnKey = Db.Execute(tran, "INSERT INTO opconsult (pt_no, visit_slno, do_code, visit_date, user_code) VALUES (@p0, @p1, @p2, @p3, @p4) RETURNING opn_key",
                                                      OpConsult.PatientNo, OpConsult.VisitSlNo, OpConsult.DoctorCode, OpConsult.VisitDate, OpConsult.UserCode)
                    End If
                    ' Only the keys are inserted; SaveDetails then fills the couple's fields by
                    ' UPDATE, the same path Update uses.
                    Db.Execute(tran, "INSERT INTO infertility (opn_key, pt_no, visit_slno, do_code) VALUES (@p0, @p1, @p2, @p3)", OpConsult.OpnKey, Infertility.PtNo, Infertility.VisitSlno, Infertility.DoCode)
                    SaveDetails(tran, OpConsult.OpnKey, Infertility, SemenList)
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim gen As New GenFunction
                gen.AddToLogFile("Method : Create , Exception: " & ex.Message, ex, "", "")
                ' Failures are logged and reported as False, so the caller never receives the
                ' exception.
                Return False
            End Try
        End Function

        ' Rewrites the couple's record and its result rows.
        Public Function Update(ByVal Infertility As InfertilityDto, ByVal OpConsult As OpConsultDto, ByVal ObstList As List(Of InfertilityObstDto), ByVal SemenList As List(Of InfertilitySemenDto), ByVal Section As String) As Boolean
            Try
                Using con = Db.Open(), tran = con.BeginTransaction()
                    ' Works on the record Create made for this OpnKey; only its fields and result
                    ' rows are rewritten.
                    SaveDetails(tran, OpConsult.OpnKey, Infertility, SemenList)
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim gen As New GenFunction
                gen.AddToLogFile("Method : Update , Exception: " & ex.Message, ex, "", "")
                Return False
            End Try
        End Function

        Private Sub SaveDetails(ByVal tran As NpgsqlTransaction, ByVal OpnKey As Integer, ByVal dto As InfertilityDto, ByVal SemenList As List(Of InfertilitySemenDto))
            ' OpnKey is @p0 and the fields follow in column order; NULLIF turns an empty age into
            ' NULL before the integer cast, while text such as "3x" makes the cast fail and the
            ' whole save roll back.
            Db.Execute(tran, "UPDATE infertility SET in_husname = @p1, in_husocc = @p2, in_husedu = @p3, in_husage = NULLIF(@p4, '')::integer, in_wifename = @p5, in_wifeocc = @p6, in_wifeedu = @p7, in_wifeage = NULLIF(@p8, '')::integer, in_semremarks = @p9, in_morphology = @p10, in_morphologydata = @p11 WHERE opn_key = @p0",
                       OpnKey, dto.IN_HUSNAME, dto.IN_HUSOCC, dto.IN_HUSEDU, dto.IN_HUSAGE, dto.IN_WIFENAME, dto.IN_WIFEOCC, dto.IN_WIFEEDU, dto.IN_WIFEAGE, dto.IN_SEMREMARKS, dto.IN_MORPHOLOGY, dto.IN_MORPHOLOGYDATA)
            ' Result rows are replaced, not merged: all are deleted and the list reinserted, so a
            ' row left out of SemenList disappears and an empty list leaves none.
            Db.Execute(tran, "DELETE FROM infertility_semen WHERE opn_key = @p0", OpnKey)
            For Each s In SemenList
                Db.Execute(tran, "INSERT INTO infertility_semen (opn_key, isn_slno, isd_date, isc_volume, isc_viscosity, isc_totspermcnt, isn_activemot, isn_sluggmot, isn_dead, isc_pus, isc_rbc, isn_normal, isn_abnormal) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, NULLIF(@p11, '')::numeric, NULLIF(@p12, '')::numeric)",
                           OpnKey, s.ISN_SLNO, s.ISD_DATE, s.ISC_VOLUME, s.ISC_VISCOSITY, s.ISC_TOTSPERMCNT, s.ISN_ACTIVEMOT, s.ISN_SLUGGMOT, s.ISN_DEAD, s.ISC_PUS, s.ISC_RBC, s.ISN_NORMAL, s.ISN_ABNORMAL)
            Next
        End Sub

    End Class

End Namespace

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain

Public Class EMR_InfertilitySemenanalysis
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set to "N" on the first load of the page; nothing in the code-behind reads it back.
    ''' </summary>
    Protected WithEvents hdnchanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Chooses the save path: "Y" makes Save call Create, and any other value makes it call Update.
    ''' LoadData sets it to "N" whenever a stored header or stored semen rows exist for the
    ''' consultation.
    ''' </summary>
    Protected WithEvents hdnnew As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the OPN_KEY of the loaded infertility header, filled by LoadData only when a header
    ''' row exists.
    ''' </summary>
    Protected WithEvents hdnopnkey As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents txthusname As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txthusoccupation As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txthusqalification As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txthusage As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents divhus As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtwifename As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtwifeoccupation As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtwifequalification As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtwifeage As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents divwife As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Receives the serial number given to a row newly appended by the AddRow command.
    ''' </summary>
    Protected WithEvents hdnitemno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Hidden1 As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Edit flag for the footer entry row: EditItem sets it to "E", and AddRow clears it once it
    ''' has written the footer values back into the matching row.
    ''' </summary>
    Protected WithEvents hdnMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents HidPrevReqNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnErx As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnedit As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdneditnumber As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Lists the semen analysis rows. Its footer item is the entry row that the AddRow, EditItem
    ''' and ClearItem commands read and write, found each time as the last child control of the
    ''' repeater.
    ''' </summary>
    Protected WithEvents rptranalysis As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents divsemenanalysis As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtremarks As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents selmorphology As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtmorphoabnormal As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents btnPrint As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents infertilitysemen As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' All setup runs only on the first request. Postbacks rely on view state for the repeater and
    ''' fields, and on the button and item command handlers.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            If Not IsPostBack Then
                ' The session check runs before any patient data is read.
                Dim gen As New GenFunction
                gen.CheckSession()
                btnPrint.Visible = False
                ' Binds an empty table first so the repeater builds its footer entry row even when
                ' the consultation has no stored semen rows.
                FillRepeater()
                ' FillNameage runs before LoadData so that a stored infertility header, when one
                ' exists, overwrites the name and age taken from the patient master record.
                FillNameage()
                LoadData()
                hdnchanged.Value = "N"
                RunScript("resetpage();")
            Else
                hdnchanged.Value = "1"
            End If
            RunScript("resetpage();")
        End If
    End Sub
    ''' <summary>
    ''' Emits a client script block in the page response. Save and the item command handlers use it
    ''' to show warnings, errors and success, and to call resetpage().
    ''' </summary>
    Private Sub RunScript(ByVal Script As String)
        ' The key is a second-resolution timestamp plus a random number. Because of this, several
        ' blocks registered in the same request still get different keys and are all emitted,
        ' instead of being dropped as duplicates of one type/key pair.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
    ''' <summary>
    ''' Always binds a new table with zero rows and the fifteen columns the item template and AddRow
    ''' use, regardless of the dt argument. The result is always True.
    ''' </summary>
    Private Function FillRepeater(Optional ByVal dt As DataTable = Nothing) As Boolean
        ' The Saved, Removed and Edited columns carry the per-row flags that DeleteItem,
        ' ItemDataBound and Save depend on.
        Dim newdt As New DataTable
        newdt.Columns.Add("ISN_SLNO")
        newdt.Columns.Add("ISD_DATE")
        newdt.Columns.Add("ISC_VOLUME")
        newdt.Columns.Add("ISC_VISCOSITY")
        newdt.Columns.Add("ISC_TOTSPERMCNT")
        newdt.Columns.Add("ISN_ACTIVEMOT")
        newdt.Columns.Add("ISN_SLUGGMOT")
        newdt.Columns.Add("ISN_DEAD")
        newdt.Columns.Add("ISC_PUS")
        newdt.Columns.Add("ISC_RBC")
        newdt.Columns.Add("ISN_NORMAL")
        newdt.Columns.Add("ISN_ABNORMAL")
        newdt.Columns.Add("Saved")
        newdt.Columns.Add("Removed")
        newdt.Columns.Add("Edited")
        rptranalysis.DataSource = newdt
        rptranalysis.DataBind()
        Return True
    End Function
    ''' <summary>
    ''' Pre-fills one partner's name and age from the patient master record of the PT_NO request
    ''' value. It returns False after logging any exception.
    ''' </summary>
    Public Function FillNameage() As Boolean
        Dim dtPatientDetails As New DataTable
        Dim PBL As New PatientBLL
        Try
            ' Request(...) looks the key up across the query string, form, cookies and server
            ' variables, in that order.
            dtPatientDetails = PBL.GetPatientById(Request("PT_NO"), "", "", "", "")
            If dtPatientDetails.Rows.Count > 0 Then
                ' The sex column decides which side is filled. "F" fills the wife fields, and any
                ' other value fills the husband fields. The other partner's fields are left for
                ' the user.
                If dtPatientDetails.Rows(0)("PTC_SEX") = "F" Then
                    ' IIf evaluates both branches, but reading a DBNull cell does not throw, so a
                    ' null column simply becomes an empty string.
                    txtwifename.Value = IIf(IsDBNull(dtPatientDetails.Rows(0)("PTC_PTNAME")), "", dtPatientDetails.Rows(0)("PTC_PTNAME"))
                    txtwifeage.Value = IIf(IsDBNull(dtPatientDetails.Rows(0)("PTN_YEARAGE")), "", dtPatientDetails.Rows(0)("PTN_YEARAGE"))
                Else
                    txthusname.Value = IIf(IsDBNull(dtPatientDetails.Rows(0)("PTC_PTNAME")), "", dtPatientDetails.Rows(0)("PTC_PTNAME"))
                    txthusage.Value = IIf(IsDBNull(dtPatientDetails.Rows(0)("PTN_YEARAGE")), "", dtPatientDetails.Rows(0)("PTN_YEARAGE"))
                End If
            End If
            Return True
        Catch ex As Exception
            Dim gen As New GenFunction
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reloads the stored infertility header and semen rows for the current visit, patient and
    ''' doctor into the form. Page_Load calls it on the first request, and Save calls it again after
    ''' saving. It returns False after logging any exception.
    ''' </summary>
    Public Function LoadData() As Boolean
        Dim gen As New GenFunction
        Dim objInfertility As New InfertilityBLL
        Dim dto As New Cylaza.Mediware.CAS.Core.OpConsultDto
        Dim objOpConsult As New OpConsultBLL
        Dim dt As New DataTable
        Dim dtSemen As New DataTable
        Try
            ' The consultation lookup supplies OpnKey. A value of 0 means no consultation exists,
            ' so nothing is loaded and the fields keep whatever FillNameage or the user put there.
            dto = objOpConsult.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")
            If dto.OpnKey <> 0 Then
                ' Both the header and the semen rows are keyed by patient, visit, consultation key
                ' and doctor.
                dt = objInfertility.GetInfertilityData(Request("pt_no"), Request("VisitNo"), CStr(dto.OpnKey), Request("DoCode"))
                dtSemen = objInfertility.GetSemen_Data(Request("pt_no"), Request("VisitNo"), CStr(dto.OpnKey), Request("DoCode"))
                ' Only the first header row is used.
                If dt.Rows.Count > 0 Then
                    btnPrint.Visible = False
                    hdnopnkey.Value = IIf(IsDBNull(dt.Rows(0)("OPN_KEY")), "", dt.Rows(0)("OPN_KEY"))
                    txthusname.Value = IIf(IsDBNull(dt.Rows(0)("IN_HUSNAME")), "", dt.Rows(0)("IN_HUSNAME"))
                    txthusoccupation.Value = IIf(IsDBNull(dt.Rows(0)("IN_HUSOCC")), "", dt.Rows(0)("IN_HUSOCC"))
                    txthusqalification.Value = IIf(IsDBNull(dt.Rows(0)("IN_HUSEDU")), "", dt.Rows(0)("IN_HUSEDU"))
                    txthusage.Value = IIf(IsDBNull(dt.Rows(0)("IN_HUSAGE")), "", dt.Rows(0)("IN_HUSAGE"))
                    txtwifename.Value = IIf(IsDBNull(dt.Rows(0)("IN_WIFENAME")), "", dt.Rows(0)("IN_WIFENAME"))
                    txtwifeoccupation.Value = IIf(IsDBNull(dt.Rows(0)("IN_WIFEOCC")), "", dt.Rows(0)("IN_WIFEOCC"))
                    txtwifequalification.Value = IIf(IsDBNull(dt.Rows(0)("IN_WIFEEDU")), "", dt.Rows(0)("IN_WIFEEDU"))
                    txtwifeage.Value = IIf(IsDBNull(dt.Rows(0)("IN_WIFEAGE")), "", dt.Rows(0)("IN_WIFEAGE"))
                    txtremarks.Value = IIf(IsDBNull(dt.Rows(0)("IN_SEMREMARKS")), "", dt.Rows(0)("IN_SEMREMARKS"))
                    ' Morphology detail text is loaded only when the stored selection is
                    ' "Abnormal", so any stored detail for other selections stays hidden.
                    selmorphology.Value = IIf(IsDBNull(dt.Rows(0)("IN_MORPHOLOGY")), "", dt.Rows(0)("IN_MORPHOLOGY"))
                    If selmorphology.Value = "Abnormal" Then
                        txtmorphoabnormal.Value = IIf(IsDBNull(dt.Rows(0)("IN_MORPHOLOGYDATA")), "", dt.Rows(0)("IN_MORPHOLOGYDATA"))
                    End If
                    hdnnew.Value = "N"
                End If
                ' When no semen rows are stored, the repeater is not rebound and keeps its current
                ' items. This means a reload after saving leaves the on-screen rows in place.
                If dtSemen.Rows.Count > 0 Then
                    ' The flags are added as typed columns with default values. Rows already in
                    ' the table take those defaults, so every stored row comes in marked Saved
                    ' "1", Removed "0" and Edited "0". Because of the Saved flag, DeleteItem later
                    ' flags these rows as removed instead of dropping them.
                    Dim column1 As DataColumn = New DataColumn("Saved", GetType(System.String))
                    column1.DefaultValue = "1"
                    Dim column2 As DataColumn = New DataColumn("Removed", GetType(System.String))
                    column2.DefaultValue = "0"
                    Dim column3 As DataColumn = New DataColumn("Edited", GetType(System.String))
                    column3.DefaultValue = "0"
                    dtSemen.Columns.Add(column1)
                    dtSemen.Columns.Add(column2)
                    dtSemen.Columns.Add(column3)
                    rptranalysis.DataSource = dtSemen
                    rptranalysis.DataBind()
                    hdnnew.Value = "N"
                End If
            End If
            RunScript("resetpage();")
            Return True
        Catch ex As Exception
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The save button only delegates; the outcome is reported to the user through the scripts that
    ''' Save registers.
    ''' </summary>
    Protected Sub btSave_Click(sender As Object, e As EventArgs) Handles btSave.Click
        Save()
    End Sub
    ''' <summary>
    ''' Builds an infertility header and a list of semen rows from the form and repeater, then
    ''' creates or updates them through InfertilityBLL with section code "SEM". The obstetric list
    ''' passed along is always empty. It returns True only when the business call was reached and
    ''' the data was reloaded; validation failures and exceptions return False after showing a
    ''' message.
    ''' </summary>
    Public Function Save() As Boolean
        Dim VisitDate As DateTime
        Dim SemenDate As DateTime
        Dim objInfertility As New InfertilityBLL
        Dim dto As New Cylaza.Mediware.CAS.Core.InfertilityDto
        Dim gen As New GenFunction
        Dim Count As Integer = 1
        Dim ObstList As New List(Of Cylaza.Mediware.CAS.Core.InfertilityObstDto)
        Dim SemenList As New List(Of Cylaza.Mediware.CAS.Core.InfertilitySemenDto)
        Dim dtoOPConsult As New Cylaza.Mediware.CAS.Core.OpConsultDto
        Dim objOpConsult As New Cylaza.Mediware.CAS.Domain.OpConsultBLL
        Try
            ' The count includes items hidden because they are flagged removed. So a repeater
            ' whose rows are all removed still passes this check and saves an empty semen list.
            If rptranalysis.Items.Count > 0 Then
                dto.VisitSlno = Request("VisitNo")
                dto.PtNo = Request("Pt_No")
                dto.DoCode = Request("DoCode")
                ' Husband name is mandatory; when it is blank, the client is told to warn and
                ' focus the field, and nothing is saved.
                If txthusname.Value <> "" Then
                    dto.IN_HUSNAME = txthusname.Value
                Else
                    RunScript("ShowError('Warning','Enter Husband Name');resetpage();$('#txthusname').focus();")
                    Return False
                End If
                dto.IN_HUSOCC = txthusoccupation.Value
                dto.IN_HUSEDU = txthusqalification.Value
                dto.IN_HUSAGE = txthusage.Value
                ' The same rule applies to the wife name, which is checked only after the husband
                ' name passes.
                If txtwifename.Value <> "" Then
                    dto.IN_WIFENAME = txtwifename.Value
                Else
                    RunScript("ShowError('Warning','Enter Wife Name');resetpage();$('#txtwifename').focus();")
                    Return False
                End If
                dto.IN_WIFEOCC = txtwifeoccupation.Value
                dto.IN_WIFEEDU = txtwifequalification.Value
                dto.IN_WIFEAGE = txtwifeage.Value
                dto.IN_SEMREMARKS = txtremarks.Value
                dto.IN_MORPHOLOGY = selmorphology.Value
                dto.IN_MORPHOLOGYDATA = txtmorphoabnormal.Value
                ' Each repeater item is read back from the hidden fields rendered in its template,
                ' not from the DataTable it was bound to.
                For index = 0 To rptranalysis.Items.Count - 1
                    Dim itmSemen As New Cylaza.Mediware.CAS.Core.InfertilitySemenDto
                    ' Rows flagged removed are left out of the list. This is how DeleteItem's soft
                    ' delete of saved rows reaches the database.
                    If CType(rptranalysis.Items(index).FindControl("hidRemoved"), HtmlInputHidden).Value <> "1" Then
                        gen.ConvertToDate(CType(rptranalysis.Items(index).FindControl("hdndate"), HtmlInputHidden).Value, SemenDate, "dd/MM/yyyy")
                        itmSemen.ISD_DATE = SemenDate
                        ' Serial numbers are reassigned consecutively from 1 over the kept rows.
                        ' For example, items 1, 2 and 3 with item 2 removed are sent as 1 and 2.
                        itmSemen.ISN_SLNO = Count
                        itmSemen.ISC_VOLUME = CType(rptranalysis.Items(index).FindControl("hdnvolume"), HtmlInputHidden).Value
                        itmSemen.ISC_VISCOSITY = CType(rptranalysis.Items(index).FindControl("hdnvisosity"), HtmlInputHidden).Value
                        itmSemen.ISC_TOTSPERMCNT = CType(rptranalysis.Items(index).FindControl("hdntotalspermcnt"), HtmlInputHidden).Value
                        itmSemen.ISN_ACTIVEMOT = CType(rptranalysis.Items(index).FindControl("hdnactivemot"), HtmlInputHidden).Value
                        itmSemen.ISN_SLUGGMOT = CType(rptranalysis.Items(index).FindControl("hdnslugmot"), HtmlInputHidden).Value
                        itmSemen.ISN_DEAD = CType(rptranalysis.Items(index).FindControl("hdndead"), HtmlInputHidden).Value
                        itmSemen.ISC_PUS = CType(rptranalysis.Items(index).FindControl("hdnpus"), HtmlInputHidden).Value
                        itmSemen.ISC_RBC = CType(rptranalysis.Items(index).FindControl("hdnrbc"), HtmlInputHidden).Value
                        itmSemen.ISN_NORMAL = CType(rptranalysis.Items(index).FindControl("hdnnormal"), HtmlInputHidden).Value
                        itmSemen.ISN_ABNORMAL = CType(rptranalysis.Items(index).FindControl("hdnabnormal"), HtmlInputHidden).Value
                        SemenList.Add(itmSemen)
                        Count += 1
                    End If
                Next

                ' The visit date must parse as dd/MM/yyyy. Otherwise the thrown exception lands in
                ' the Catch below, which logs it and shows the generic save error.
                If Not gen.ConvertToDate(Request("VisitDate"), VisitDate, "dd/MM/yyyy") Then
                    Throw New Exception("Invalid Visit Date")
                End If

                dtoOPConsult.DoctorCode = Request("DoCode")
                ' The stored consultation is fetched first, and then its patient, user, visit,
                ' doctor and date are overwritten from the request and session, so those values
                ' always come from the current page.
                dtoOPConsult = objOpConsult.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")
                dtoOPConsult.PatientNo = Request("pt_no")
                dtoOPConsult.UserCode = Session("UserCode")
                dtoOPConsult.VisitSlNo = Request("VisitNo")
                dtoOPConsult.DoctorCode = Request("DoCode")
                dtoOPConsult.VisitDate = VisitDate

                ' Create and Update take the same arguments; only hdnnew decides which one runs.
                If hdnnew.Value = "Y" Then
                    If objInfertility.Create(dto, dtoOPConsult, ObstList, SemenList, "SEM") Then
                        RunScript("ShowSuccess();NextPage();")
                        btnPrint.Visible = False
                    Else
                        RunScript("ShowError('Error','Failed to save data.');resetpage();")
                    End If
                Else
                    If objInfertility.Update(dto, dtoOPConsult, ObstList, SemenList, "SEM") Then
                        RunScript("ShowSuccess();NextPage();")
                        btnPrint.Visible = False
                    Else
                        RunScript("ShowError('Error','Failed to save data.');resetpage();")
                    End If
                End If
                ' Reloading after the business call refreshes the header fields and, when rows are
                ' stored, rebinds the repeater with every row marked Saved. It also sets hdnnew to
                ' "N", so a second click updates instead of creating again. This reload runs
                ' whether the business call succeeded or failed.
                LoadData()
                RunScript("resetpage();")
                Return True
            Else
                ' With no repeater items at all, nothing is validated or sent.
                RunScript("ShowError('Warning','Fill semen analysis details');resetpage();")
                Return False
            End If

        Catch ex As Exception
            ' Failures in conversion, lookup or the business layer all end here: they are logged
            ' with the method name and URL, and reported with the same generic message as a failed
            ' save.
            gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to save data.');resetpage();")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Handles the four row commands. AddRow and DeleteItem rebuild the rows from the current items
    ''' into temp and rebind the repeater. EditItem copies one row into the footer, and ClearItem
    ''' empties the footer. Neither EditItem nor ClearItem rebinds.
    ''' </summary>
    Protected Sub rptranalysis_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptranalysis.ItemCommand
        Dim temp As New DataTable
        Dim dr As DataRow
        Dim ToBind As Integer = 0
        Dim MaxSlNo As Integer = 0
        Dim gen As New GenFunction
        ' The columns match FillRepeater so that a rebound table feeds the same item template.
        ' They are untyped, so dates and numbers are held as text.
        temp.Columns.Add("ISN_SLNO")
        temp.Columns.Add("ISD_DATE")
        temp.Columns.Add("ISC_VOLUME")
        temp.Columns.Add("ISC_VISCOSITY")
        temp.Columns.Add("ISC_TOTSPERMCNT")
        temp.Columns.Add("ISN_ACTIVEMOT")
        temp.Columns.Add("ISN_SLUGGMOT")
        temp.Columns.Add("ISN_DEAD")
        temp.Columns.Add("ISC_PUS")
        temp.Columns.Add("ISC_RBC")
        temp.Columns.Add("ISN_NORMAL")
        temp.Columns.Add("ISN_ABNORMAL")
        temp.Columns.Add("Saved")
        temp.Columns.Add("Removed")
        temp.Columns.Add("Edited")
        Select Case e.CommandName
            Case "AddRow"
                ' The footer item is assumed to be the repeater's last child control. Its first
                ' child is used as the starting point for FindControl, which resolves names within
                ' the footer item.
                Dim newFooter As Control = rptranalysis.Controls(rptranalysis.Controls.Count - 1).Controls(0)
                ' A blank footer date stops the add. The warning goes through
                ' GenFunction.RunScript instead of the page's own helper.
                If CType(newFooter.FindControl("txtfootdate"), HtmlInputText).Value = "" Then
                    gen.RunScript(Me, "ShowError('Warning','Date cannot be blank');", False)
                    CType(newFooter.FindControl("txtfootdate"), HtmlInputText).Focus()
                    RunScript("resetpage();")
                Else
                    newFooter = Nothing
                    Dim semendate As Date
                    Dim footerdate As Date
                    temp.Clear()
                    ' Every current item, including hidden removed ones, is copied with its Saved,
                    ' Removed and Edited flags. Serial numbers are reassigned as 1..n, so serials
                    ' shown after the rebind can differ from the ones before.
                    For Each row As RepeaterItem In rptranalysis.Items
                        dr = temp.NewRow
                        MaxSlNo = MaxSlNo + 1
                        dr("ISN_SLNO") = MaxSlNo
                        gen.ConvertToDate(CType(row.FindControl("hdndate"), HtmlInputHidden).Value, semendate, "dd/MM/yyyy")
                        dr("ISD_DATE") = semendate
                        dr("ISC_VOLUME") = CType(row.FindControl("hdnvolume"), HtmlInputHidden).Value
                        dr("ISC_VISCOSITY") = CType(row.FindControl("hdnvisosity"), HtmlInputHidden).Value
                        dr("ISC_TOTSPERMCNT") = CType(row.FindControl("hdntotalspermcnt"), HtmlInputHidden).Value
                        dr("ISN_ACTIVEMOT") = CType(row.FindControl("hdnactivemot"), HtmlInputHidden).Value
                        dr("ISN_SLUGGMOT") = CType(row.FindControl("hdnslugmot"), HtmlInputHidden).Value
                        dr("ISN_DEAD") = CType(row.FindControl("hdndead"), HtmlInputHidden).Value
                        dr("ISC_PUS") = CType(row.FindControl("hdnpus"), HtmlInputHidden).Value
                        dr("ISC_RBC") = CType(row.FindControl("hdnrbc"), HtmlInputHidden).Value
                        dr("ISN_NORMAL") = CType(row.FindControl("hdnnormal"), HtmlInputHidden).Value
                        dr("ISN_ABNORMAL") = CType(row.FindControl("hdnabnormal"), HtmlInputHidden).Value
                        dr("Saved") = CType(row.FindControl("hidSaved"), HtmlInputHidden).Value
                        dr("Removed") = CType(row.FindControl("hidRemoved"), HtmlInputHidden).Value
                        dr("Edited") = CType(row.FindControl("hidEdited"), HtmlInputHidden).Value
                        ' After the loop, ToBind holds n, the number of copied rows.
                        ToBind = dr("ISN_SLNO")
                        temp.Rows.Add(dr)
                    Next
                    Dim newfooter1 As Control = rptranalysis.Controls(rptranalysis.Controls.Count - 1).Controls(0)
                    ' Edit path: it applies when EditItem has set hdnMode to "E" and a copied row
                    ' has the serial that EditItem stored in hdnfootslno. That row is then updated
                    ' in place and flagged Edited. Both conditions are evaluated because VB's And
                    ' does not short-circuit.
                    If Not temp.Select("ISN_SLNO='" & CType(newfooter1.FindControl("hdnfootslno"), HtmlInputHidden).Value & "'").Count = 0 And hdnMode.Value = "E" Then
                        hdnMode.Value = ""
                        dr = temp.Select("ISN_SLNO='" & CType(newfooter1.FindControl("hdnfootslno"), HtmlInputHidden).Value & "'").FirstOrDefault
                        dr("Edited") = 1
                    ElseIf temp.Select("ISD_DATE='" & CType(newfooter1.FindControl("hdnfooterdate"), HtmlInputHidden).Value & "'").Count = 0 Then
                        ' A new row starts as not saved, not removed and not edited, so a later
                        ' DeleteItem drops it outright instead of flagging it.
                        dr = temp.NewRow
                        MaxSlNo = MaxSlNo + 1
                        dr("ISN_SLNO") = MaxSlNo
                        dr("Saved") = 0
                        dr("Removed") = 0
                        dr("Edited") = 0
                        ' ToBind + 1 equals MaxSlNo here. For example, with three existing rows
                        ' the new row and hdnitemno both get 4.
                        dr("ISN_SLNO") = ToBind + 1
                        hdnitemno.Value = MaxSlNo

                    End If
                    ' The footer date is parsed as dd/MM/yyyy. The volume, viscosity, counts and
                    ' percentages that follow are copied as entered.
                    gen.ConvertToDate(CType(newfooter1.FindControl("txtfootdate"), HtmlInputText).Value, footerdate, "dd/MM/yyyy")
                    dr("ISD_DATE") = footerdate
                    dr("ISC_VOLUME") = CType(newfooter1.FindControl("txtfootvolume"), HtmlInputText).Value
                    dr("ISC_VISCOSITY") = CType(newfooter1.FindControl("selfootviscosity"), HtmlSelect).Value
                    dr("ISC_TOTSPERMCNT") = CType(newfooter1.FindControl("txtfootspermcount"), HtmlInputText).Value
                    dr("ISN_ACTIVEMOT") = CType(newfooter1.FindControl("txtfootactivemotile"), HtmlInputText).Value
                    dr("ISN_SLUGGMOT") = CType(newfooter1.FindControl("txtfootsluggishmotile"), HtmlInputText).Value
                    dr("ISN_DEAD") = CType(newfooter1.FindControl("txtfooterdead"), HtmlInputText).Value
                    dr("ISC_PUS") = CType(newfooter1.FindControl("txtfooterpus"), HtmlInputText).Value
                    dr("ISC_RBC") = CType(newfooter1.FindControl("txtfooterrbc"), HtmlInputText).Value
                    dr("ISN_NORMAL") = CType(newfooter1.FindControl("txtfooternormal"), HtmlInputText).Value
                    dr("ISN_ABNORMAL") = CType(newfooter1.FindControl("txtfooterabnormal"), HtmlInputText).Value
                    ' Only a newly created row is still detached; an edited row already belongs to
                    ' temp and must not be added twice.
                    If dr.RowState = DataRowState.Detached Then
                        temp.Rows.Add(dr)
                    End If
                    newfooter1 = Nothing
                    ' Accepting changes leaves every row Unchanged before binding; the table is
                    ' rebound and also kept in session under "Temp".
                    temp.AcceptChanges()
                    rptranalysis.DataSource = temp
                    rptranalysis.DataBind()
                    Session("Temp") = temp
                    rptranalysis.Controls(rptranalysis.Controls.Count - 1).Controls(0).FindControl("txtfootdate").Focus()
                    ' Records in view state that a row was added during this page's life.
                    ViewState("Added") = "Y"
                    RunScript("resetpage();")
                End If

            ' Loads one row into the footer for editing. The actual change happens on the next
            ' AddRow, which matches the row through hdnfootslno.
            Case "EditItem"
                hdnMode.Value = "E"
                temp.Clear()
                For Each row As RepeaterItem In rptranalysis.Items
                    ' The command argument is compared with each item's hdnslno to find the row to
                    ' edit.
                    If e.CommandArgument = CType(row.FindControl("hdnslno"), HtmlInputHidden).Value Then
                        Dim newFooter As Control = rptranalysis.Controls(rptranalysis.Controls.Count - 1).Controls(0)
                        dr = temp.NewRow
                        MaxSlNo = MaxSlNo + 1
                        dr("ISN_SLNO") = MaxSlNo
                        ' Each footer input is paired with a hidden copy. The hidden date is what
                        ' AddRow later compares against existing rows.
                        CType(newFooter.FindControl("txtfootdate"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdndate"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("hdnfooterdate"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdndate"), HtmlInputHidden).Value
                        ' The inputs for volume, viscosity, sluggish motility, dead, RBC and the
                        ' percentages are trimmed or tidied, but the hidden copies keep the raw
                        ' value.
                        CType(newFooter.FindControl("txtfootvolume"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnvolume"), HtmlInputHidden).Value.Trim
                        CType(newFooter.FindControl("hdnfootervolume"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnvolume"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("selfootviscosity"), HtmlSelect).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnvisosity"), HtmlInputHidden).Value.Trim
                        CType(newFooter.FindControl("hdnfooterviscosity"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnvisosity"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfootspermcount"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdntotalspermcnt"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("hdnfooterspermcount"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdntotalspermcnt"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfootactivemotile"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnactivemot"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("hdnfooteractivemot"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnactivemot"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfootsluggishmotile"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnslugmot"), HtmlInputHidden).Value.Trim
                        CType(newFooter.FindControl("hdnfooterslugmot"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnslugmot"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfooterdead"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdndead"), HtmlInputHidden).Value.Trim
                        CType(newFooter.FindControl("hdnfootdead"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdndead"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfooterpus"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnpus"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("hdnfooterpus"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnpus"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfooterrbc"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnrbc"), HtmlInputHidden).Value.Trim
                        CType(newFooter.FindControl("hdnfootrbc"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnrbc"), HtmlInputHidden).Value
                        ' Every ".00" is removed from the normal and abnormal values before
                        ' display, so "45.00" shows as "45".
                        CType(newFooter.FindControl("txtfooternormal"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnnormal"), HtmlInputHidden).Value.Replace(".00", "")
                        CType(newFooter.FindControl("hdnfootnormal"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnnormal"), HtmlInputHidden).Value
                        CType(newFooter.FindControl("txtfooterabnormal"), HtmlInputText).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnabnormal"), HtmlInputHidden).Value.Replace(".00", "")
                        CType(newFooter.FindControl("hdnfootabnormal"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnabnormal"), HtmlInputHidden).Value
                        ' This serial is how AddRow finds the row being edited. Since AddRow and
                        ' DeleteItem renumber rows, it refers to the numbering currently shown.
                        CType(newFooter.FindControl("hdnfootslno"), HtmlInputHidden).Value = CType(rptranalysis.Items(row.ItemIndex).FindControl("hdnslno"), HtmlInputHidden).Value
                        newFooter = Nothing
                    End If
                Next
                RunScript("resetpage();")
            ' Removes one row. An unsaved row is dropped from the list, while a saved row is kept
            ' with Removed set to 1, so it is hidden now and left out by Save.
            Case "DeleteItem"
                temp.Clear()
                For Each row As RepeaterItem In rptranalysis.Items
                    ' A row is kept when it is not the target, or when it is the target but
                    ' already saved. For example, deleting unsaved row 2 of rows 1, 2, 3 leaves
                    ' two rows, renumbered 1 and 2. The flag is compared numerically, so "1"
                    ' matches 1.
                    If e.CommandArgument <> CType(row.FindControl("hdnslno"), HtmlInputHidden).Value Or CType(row.FindControl("hidSaved"), HtmlInputHidden).Value = 1 Then
                        dr = temp.NewRow
                        MaxSlNo = MaxSlNo + 1
                        dr("ISN_SLNO") = MaxSlNo
                        Dim semendate As Date
                        gen.ConvertToDate(CType(row.FindControl("hdndate"), HtmlInputHidden).Value, semendate, "dd/MM/yyyy")
                        dr("ISD_DATE") = semendate
                        dr("ISC_VOLUME") = CType(row.FindControl("hdnvolume"), HtmlInputHidden).Value
                        dr("ISC_VISCOSITY") = CType(row.FindControl("hdnvisosity"), HtmlInputHidden).Value
                        dr("ISC_TOTSPERMCNT") = CType(row.FindControl("hdntotalspermcnt"), HtmlInputHidden).Value
                        dr("ISN_ACTIVEMOT") = CType(row.FindControl("hdnactivemot"), HtmlInputHidden).Value
                        dr("ISN_SLUGGMOT") = CType(row.FindControl("hdnslugmot"), HtmlInputHidden).Value
                        dr("ISN_DEAD") = CType(row.FindControl("hdndead"), HtmlInputHidden).Value
                        dr("ISC_PUS") = CType(row.FindControl("hdnpus"), HtmlInputHidden).Value
                        dr("ISC_RBC") = CType(row.FindControl("hdnrbc"), HtmlInputHidden).Value
                        dr("ISN_NORMAL") = CType(row.FindControl("hdnnormal"), HtmlInputHidden).Value
                        dr("ISN_ABNORMAL") = CType(row.FindControl("hdnabnormal"), HtmlInputHidden).Value
                        dr("Saved") = CType(row.FindControl("hidSaved"), HtmlInputHidden).Value
                        dr("Removed") = CType(row.FindControl("hidRemoved"), HtmlInputHidden).Value
                        dr("Edited") = CType(row.FindControl("hidEdited"), HtmlInputHidden).Value
                        ' Only the saved target row has its Removed flag forced to 1; every other
                        ' kept row keeps its posted flag.
                        If e.CommandArgument = CType(row.FindControl("hdnslno"), HtmlInputHidden).Value And CType(row.FindControl("hidSaved"), HtmlInputHidden).Value = 1 Then
                            dr("Removed") = 1
                        Else
                            dr("Removed") = CType(row.FindControl("hidRemoved"), HtmlInputHidden).Value
                        End If
                        ToBind = dr("ISN_SLNO")
                        temp.Rows.Add(dr)
                    End If
                Next
                ' Rebinding with the flagged table lets ItemDataBound hide the soft-deleted row
                ' while it stays in the Items collection.
                temp.AcceptChanges()
                rptranalysis.DataSource = temp
                rptranalysis.DataBind()
                rptranalysis.Controls(rptranalysis.Controls.Count - 1).Controls(0).FindControl("txtfootdate").Focus()
                RunScript("resetpage();")
            ' Empties the footer entry row without rebinding the repeater.
            Case "ClearItem"
                ' hdnMode and hdnfootslno are not touched here. An AddRow after clearing an edit
                ' therefore still matches the row that EditItem chose.
                Dim newFooter As Control = rptranalysis.Controls(rptranalysis.Controls.Count - 1).Controls(0)
                CType(newFooter.FindControl("txtfootdate"), HtmlInputText).Value = ""
                ' Blanking the hidden date means the next AddRow takes the new-row path unless the
                ' edit match applies.
                CType(newFooter.FindControl("hdnfooterdate"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfootvolume"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfootervolume"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("selfootviscosity"), HtmlSelect).Value = ""
                CType(newFooter.FindControl("hdnfooterviscosity"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfootspermcount"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfooterspermcount"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfootactivemotile"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfooteractivemot"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfootsluggishmotile"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfooterslugmot"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfooterdead"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfootdead"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfooterpus"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfooterpus"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfooterrbc"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfootrbc"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfooternormal"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfootnormal"), HtmlInputHidden).Value = ""
                CType(newFooter.FindControl("txtfooterabnormal"), HtmlInputText).Value = ""
                CType(newFooter.FindControl("hdnfootabnormal"), HtmlInputHidden).Value = ""
                ' The reset script is registered before focus moves to the blank date field.
                RunScript("resetpage();")
                CType(newFooter.FindControl("txtfootdate"), HtmlInputText).Focus()
                newFooter = Nothing
        End Select
    End Sub
    ''' <summary>
    ''' Runs for each item as the repeater binds. It hides soft-deleted rows, which stay in the
    ''' Items collection so that Save and the row commands still see them.
    ''' </summary>
    Protected Sub rptranalysis_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptranalysis.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem) Then
            ' Only data and alternating items are checked, so the header and the footer entry row
            ' always stay visible. The posted flag is compared numerically with 1.
            If CType(e.Item.FindControl("hidRemoved"), HtmlInputHidden).Value = 1 Then
                e.Item.Visible = False
            End If
        End If
    End Sub

End Class

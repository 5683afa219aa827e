Imports System.IO
Imports Xunit

' Each job of the semen-analysis form, through the started program (start.sh), as a browser posts it.
Public Class FormTests

    Private Shared Function Saved(ByVal Sql As String, ByVal PtNo As String) As Object
        Return FormClient.Execute(Sql, PtNo)
    End Function

    <Fact>
    Public Sub OpeningFillsThePatientIntoTheFieldsOfTheirSex()
        ' Each FormClient has its own cookie container and so signs in with its own session.
        Dim wife As New FormClient, husband As New FormClient
        wife.Open(FormClient.FormUrl(FormClient.NewPatient("F", "Asha Menon")))
        Assert.Equal("Asha Menon", wife.Fields("txtwifename"))
        ' NewPatient sets the birth date 31 years and 10 days back, so the whole-year age read
        ' from the patient table is 31.
        Assert.Equal("31", wife.Fields("txtwifeage"))
        Assert.Equal("", wife.Fields("txthusname"))
        ' The entry row is rendered even while the repeater holds no result rows.
        Assert.Contains("rptranalysis$ctl01$txtfootdate", wife.Fields.Keys)
        husband.Open(FormClient.FormUrl(FormClient.NewPatient("M", "Ravi Menon")))
        Assert.Equal("Ravi Menon", husband.Fields("txthusname"))
        Assert.Equal("31", husband.Fields("txthusage"))
        Assert.Equal("", husband.Fields("txtwifename"))
    End Sub

    <Fact>
    Public Sub OpeningWithoutSigningInSendsToSignIn()
        Dim address = FormClient.FormUrl(FormClient.NewPatient("F", "Asha Menon"))
        ' A fresh client carries no session cookie, and with redirects off the 302 itself can be
        ' checked.
        Using http As New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.AllowAutoRedirect = False})
            Dim answer = http.GetAsync(address).Result
            Assert.Equal(Net.HttpStatusCode.Found, answer.StatusCode)
            Assert.StartsWith("/stubs/SignIn.aspx?ReturnUrl=", answer.Headers.Location.OriginalString)
            ' The return address is URL-encoded; the comparison ignores case because
            ' HttpUtility.UrlEncode writes lowercase hex while Uri.EscapeDataString writes
            ' uppercase.
            Assert.Contains(Uri.EscapeDataString("/EMR/InfertilitySemenanalysis.aspx?pt_no="), answer.Headers.Location.OriginalString, StringComparison.OrdinalIgnoreCase)
        End Using
    End Sub

    <Fact>
    Public Sub AddRowAddsEachDateAndRefusesABlankOne()
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(FormClient.NewPatient("F", "Asha Menon")))
        Assert.Contains("Date cannot be blank", form.AddRow("", "2.0"))
        Assert.Empty(form.Rows("hdndate"))
        form.AddRow("01/12/2026", "2.0", "45")
        form.AddRow("02/12/2026", "3.5")
        Assert.Equal({"01/12/2026", "02/12/2026"}, form.Rows("hdndate"))
        Assert.Equal({"2.0", "3.5"}, form.Rows("hdnvolume"))
        ' A normal count left blank stays empty in the unsaved row.
        Assert.Equal({"45", ""}, form.Rows("hdnnormal"))
    End Sub

    <Fact>
    Public Sub EditWritesTheChangesIntoThatRowAlsoAfterADelete()
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(FormClient.NewPatient("F", "Asha Menon")))
        form.AddRow("01/12/2026", "1.0")
        form.AddRow("02/12/2026", "2.0")
        form.AddRow("03/12/2026", "3.0")
        ' After the first row is deleted, index 1 is the second remaining row, which is the third
        ' one added; editing loads it into the entry row.
        form.Click(form.RowName("imgDelete", 0))
        form.Click(form.RowName("imgEdit", 1))
        Assert.Equal("03/12/2026", form.Fields(form.RowName("txtfootdate")))
        Assert.Equal("3.0", form.Fields(form.RowName("txtfootvolume")))
        form.SetRow("txtfootvolume", "3.3")
        ' OK then writes back into the edited row instead of appending, so the list keeps two
        ' rows.
        form.Click(form.RowName("imgAdd"))
        Assert.Equal({"02/12/2026", "03/12/2026"}, form.Rows("hdndate"))
        Assert.Equal({"2.0", "3.3"}, form.Rows("hdnvolume"))
    End Sub

    <Fact>
    Public Sub DeleteDropsAnUnsavedRowAndLeavesASavedOneOutOfTheNextSave()
        Dim ptNo = FormClient.NewPatient("F", "Asha Menon")
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(ptNo))
        form.Fields("txthusname") = "Ravi"
        form.AddRow("01/12/2026", "1.0")
        form.AddRow("02/12/2026", "2.0")
        form.Click("btSave")
        form.AddRow("03/12/2026", "3.0")
        ' Index 2 is the third row, added after the save; deleting it only drops it from the page.
        form.Click(form.RowName("imgDelete", 2))
        Assert.Equal({"1.0", "2.0"}, form.Rows("hdnvolume"))
        ' The first row was saved; deleting it on the page is enough to keep it out, because
        ' saving replaces all stored result rows with the list.
        form.Click(form.RowName("imgDelete", 0))
        Assert.Equal({"2.0"}, form.Rows("hdnvolume"))
        Assert.Contains("ShowSuccess()", form.Click("btSave"))
        Assert.Equal("2.0", CStr(Saved("SELECT string_agg(isc_volume, ',') FROM infertility_semen JOIN infertility USING (opn_key) WHERE pt_no = @p0", ptNo)))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheEntryRow()
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(FormClient.NewPatient("F", "Asha Menon")))
        form.SetRow("txtfootdate", "01/12/2026")
        form.SetRow("txtfootvolume", "2.0")
        form.SetRow("selfootviscosity", "High")
        ' Clear only empties the entry row's fields, including the viscosity choice, and adds no
        ' row.
        form.Click(form.RowName("imgclear"))
        Assert.Equal("", form.Fields(form.RowName("txtfootdate")))
        Assert.Equal("", form.Fields(form.RowName("txtfootvolume")))
        Assert.Equal("", form.Fields(form.RowName("selfootviscosity")))
        Assert.Empty(form.Rows("hdndate"))
    End Sub

    <Fact>
    Public Sub SaveCreatesTheRecordThenUpdatesItAndReopensAsSaved()
        Dim ptNo = FormClient.NewPatient("F", "Asha Menon")
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(ptNo))
        form.Fields("txthusname") = "Ravi"
        form.Fields("txthusage") = "35"
        form.Fields("txtremarks") = "Repeat in a month"
        form.AddRow("01/12/2026", "2.0", "45")
        Assert.Contains("ShowSuccess()", form.Click("btSave"))
        ' The first save creates the consultation, carrying the signed-in user code from Open and
        ' the visit date parsed from the address.
        Assert.Equal(1L, Saved("SELECT count(*) FROM opconsult WHERE pt_no = @p0 AND user_code = 'DR01' AND visit_date = '2026-12-15'", ptNo))
        form.Fields("txtwifeoccupation") = "Teacher"
        form.AddRow("08/12/2026", "2.5")
        Assert.Contains("ShowSuccess()", form.Click("btSave"))
        ' The second save updates the same record: its two rows come from the list, which held the
        ' first row and the new one.
        Assert.Equal(2L, Saved("SELECT count(*) FROM infertility_semen JOIN infertility USING (opn_key) WHERE pt_no = @p0", ptNo))

        Dim reopened As New FormClient
        reopened.Open(FormClient.FormUrl(ptNo))
        Assert.Equal("Ravi", reopened.Fields("txthusname"))
        Assert.Equal("35", reopened.Fields("txthusage"))
        ' The wife's name, filled in from the patient at opening, was saved with the record.
        Assert.Equal("Asha Menon", reopened.Fields("txtwifename"))
        Assert.Equal("Teacher", reopened.Fields("txtwifeoccupation"))
        Assert.Equal("Repeat in a month", reopened.Fields("txtremarks"))
        Assert.Equal({"01/12/2026", "08/12/2026"}, reopened.Rows("hdndate"))
        Assert.Equal({"2.0", "2.5"}, reopened.Rows("hdnvolume"))
        ' The saved normal count comes back with two decimals after the numeric cast; the blank
        ' one was stored as NULL and shows empty.
        Assert.Equal({"45.00", ""}, reopened.Rows("hdnnormal"))
    End Sub

    <Fact>
    Public Sub SaveRefusesMissingNamesAndRows()
        Dim ptNo = FormClient.NewPatient("F", "Asha Menon")
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(ptNo))
        ' Checks run in order: result rows first, then the husband's name, then the wife's.
        Assert.Contains("Fill semen analysis details", form.Click("btSave"))
        form.AddRow("01/12/2026", "2.0")
        Assert.Contains("Enter Husband Name", form.Click("btSave"))
        form.Fields("txthusname") = "Ravi"
        ' The wife's name is filled from the patient at opening, so it is cleared to reach its
        ' check.
        form.Fields("txtwifename") = ""
        Assert.Contains("Enter Wife Name", form.Click("btSave"))
        ' None of the refused saves wrote a record.
        Assert.Equal(0L, Saved("SELECT count(*) FROM infertility WHERE pt_no = @p0", ptNo))
    End Sub

    <Fact>
    Public Sub SaveWithABadVisitDateShowsAnErrorLogsItAndSavesNothing()
        Dim ptNo = FormClient.NewPatient("F", "Asha Menon")
        Dim form As New FormClient
        ' A year-first visit date does not parse in the day-first form the default address uses,
        ' so the save fails before anything is written.
        form.Open(FormClient.FormUrl(ptNo, "2026-12-15"))
        form.Fields("txthusname") = "Ravi"
        form.AddRow("01/12/2026", "2.0")
        Dim reply = form.Click("btSave")
        Assert.DoesNotContain("ShowSuccess()", reply)
        Assert.Contains("ShowError('Error','Failed to save data.')", reply)
        Assert.Equal(0L, Saved("SELECT count(*) FROM opconsult WHERE pt_no = @p0", ptNo))
        ' Relative to the test binary, this path reaches the site's App_Data folder, where
        ' AddToLogFile appends.
        Dim log = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/ErrorLog.txt"))
        Assert.Contains("Invalid Visit Date Exception Path : /EMR/InfertilitySemenanalysis.aspx?pt_no=" & ptNo, log)
    End Sub

    <Fact>
    Public Sub AbnormalMorphologyDetailsAreSavedAndShownAgain()
        Dim ptNo = FormClient.NewPatient("F", "Asha Menon")
        Dim form As New FormClient
        form.Open(FormClient.FormUrl(ptNo))
        form.Fields("txthusname") = "Ravi"
        form.Fields("selmorphology") = "Abnormal"
        form.Fields("txtmorphoabnormal") = "Tapered heads"
        form.AddRow("01/12/2026", "2.0")
        form.Click("btSave")
        Dim reopened As New FormClient
        reopened.Open(FormClient.FormUrl(ptNo))
        Assert.Equal("Abnormal", reopened.Fields("selmorphology"))
        Assert.Equal("Tapered heads", reopened.Fields("txtmorphoabnormal"))
    End Sub

End Class

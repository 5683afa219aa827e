Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

' A browser's side of the semen-analysis form: signs in through the sign-in stand-in, keeps the form's
' fields, and posts them back as the page's UpdatePanel does (asynchronously, with the button's name).
Public Class FormClient
    Public Const Site As String = "http://127.0.0.1:8080"
    Public Const Database As String = "Host=127.0.0.1;Username=emr;Password=emr;Database=emr"

    Private ReadOnly http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Private url As String
    Public Fields As New Dictionary(Of String, String)
    Public Body As String

    ' A new patient and visit of their own for each test.
    Public Shared Function NewPatient(ByVal Sex As String, ByVal Name As String) As String
        Dim ptNo As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Execute("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptd_dob) VALUES (@p0, @p1, @p2, @p3)", ptNo, Name, Sex, Date.Today.AddYears(-31).AddDays(-10))
        Return ptNo
    End Function

    Public Shared Function FormUrl(ByVal PtNo As String, Optional ByVal VisitDate As String = "15/12/2026") As String
        Return Site & "/EMR/InfertilitySemenanalysis.aspx?pt_no=" & PtNo & "&VisitNo=V" & PtNo & "&DoCode=D1&VisitDate=" & VisitDate & "&OPIP=OP"
    End Function

    Public Shared Function Execute(ByVal Sql As String, ByVal ParamArray Values() As Object) As Object
        Using con As New NpgsqlConnection(Database), cmd As New NpgsqlCommand(Sql, con)
            con.Open()
            For index = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("p" & index, Values(index))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Opens the form, signing in first when it sends the browser to sign in.
    Public Function Open(ByVal Address As String) As String
        Load(http.GetAsync(Address).Result)
        If url.Contains("/stubs/SignIn.aspx") Then
            Fields("txtUserCode") = "DR01"
            Fields("btnSignIn") = "Sign in"
            Load(http.PostAsync(url, New FormUrlEncodedContent(Fields)).Result)
        End If
        Return Body
    End Function

    Private Sub Load(ByVal response As HttpResponseMessage)
        url = response.RequestMessage.RequestUri.ToString()
        Body = response.Content.ReadAsStringAsync().Result
        Fields.Clear()
        ReadFields(Body)
    End Sub

    Private Sub ReadFields(ByVal Html As String)
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name = Attribute(tag.Value, "name"), type = Attribute(tag.Value, "type")
            If name <> "" AndAlso type <> "image" AndAlso type <> "submit" AndAlso type <> "button" Then Fields(name) = Attribute(tag.Value, "value")
        Next
        For Each tag As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Match(tag.Groups(2).Value, "<option\b[^>]*selected[^>]*>")
            Fields(tag.Groups(1).Value) = If(chosen.Success, Attribute(chosen.Value, "value"), "")
        Next
        For Each tag As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            Fields(tag.Groups(1).Value) = WebUtility.HtmlDecode(tag.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
        Next
    End Sub

    Private Shared Function Attribute(ByVal Tag As String, ByVal Name As String) As String
        Dim found = Regex.Match(Tag, "\s" & Name & "=""([^""]*)""")
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), "")
    End Function

    ' The name of a field or button of the repeater: "txtfootdate" is the entry row's, "imgEdit", 1 the second row's pencil.
    Public Function RowName(ByVal Id As String, Optional ByVal Index As Integer = 0) As String
        Return Regex.Matches(Body, "name=""(rptranalysis\$[^""]*\$" & Id & ")""").Select(Function(m) m.Groups(1).Value).Distinct().ElementAt(Index)
    End Function

    Public Sub SetRow(ByVal Id As String, ByVal Value As String)
        Fields(RowName(Id)) = Value
    End Sub

    ' The visible rows' values of one hidden field, such as "hdnvolume".
    Public Function Rows(ByVal Id As String) As List(Of String)
        Return Regex.Matches(Body, "<input\b[^>]*name=""rptranalysis\$[^""]*\$" & Id & """[^>]*>").Select(Function(m) Attribute(m.Value, "value")).ToList()
    End Function

    ' Clicks an image button of the repeater, or the save button, as an asynchronous postback.
    Public Function Click(ByVal Button As String) As String
        Dim post As New Dictionary(Of String, String)(Fields)
        post("ScriptManager1") = "UpdatePanel1|" & Button
        post("__ASYNCPOST") = "true"
        If Button = "btSave" Then
            post("__EVENTTARGET") = Button
        Else
            post(Button & ".x") = "5"
            post(Button & ".y") = "5"
        End If
        Dim request As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New FormUrlEncodedContent(post)}
        request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Dim delta = http.SendAsync(request).Result.Content.ReadAsStringAsync().Result
        ' The answer is a list of length|type|id|content| parts; the panel's new HTML replaces its fields.
        Dim index = 0
        Body = ""
        While index < delta.Length
            Dim parts = delta.Substring(index).Split("|"c, 4)
            Dim content = parts(3).Substring(0, CInt(parts(0)))
            If parts(1) = "updatePanel" Then
                For Each name In Fields.Keys.Where(Function(k) k.StartsWith("rptranalysis$")).ToList()
                    Fields.Remove(name)
                Next
                ReadFields(content)
            ElseIf parts(1) = "hiddenField" Then
                Fields(parts(2)) = content
            End If
            Body &= content & ControlChars.Lf
            index += parts(0).Length + parts(1).Length + parts(2).Length + 3 + content.Length + 1
        End While
        Return Body
    End Function

    ' Fills the entry row and presses OK.
    Public Function AddRow(ByVal Day As String, ByVal Volume As String, Optional ByVal Normal As String = "") As String
        SetRow("txtfootdate", Day)
        SetRow("txtfootvolume", Volume)
        SetRow("txtfooternormal", Normal)
        Return Click(RowName("imgAdd"))
    End Function
End Class

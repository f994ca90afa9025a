Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Drives TestMapping.aspx, served by "bash run.sh test" on a freshly loaded database, as a browser
' does: a GET, then postbacks that carry the form's hidden fields back.
Public Class TestMappingTests
    Private Const PageUrl As String = "http://127.0.0.1:8080/LabResult/TestMapping.aspx"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own client and
    ''' its own Html.
    ''' </summary>
    Private ReadOnly Client As New HttpClient()
    ''' <summary>
    ''' Html holds the last page returned. Post reads hidden fields, the chosen analyzer and control
    ''' names from it, so each test must call Open before it posts.
    ''' </summary>
    Private Html As String

    Private Sub Open()
        Html = Client.GetStringAsync(PageUrl).Result
    End Sub

    ' Posts the form back with the given fields, each named by the end of its control's name.
    Private Sub Post(ParamArray fields() As String)
        Dim form As New Dictionary(Of String, String)
        ' Values are copied as raw attribute text, without HTML decoding.
        For Each tag As Match In Regex.Matches(Html, "<input [^>]*type=""hidden""[^>]*>")
            form(Regex.Match(tag.Value, "name=""([^""]*)""").Groups(1).Value) = Regex.Match(tag.Value, "value=""([^""]*)""").Groups(1).Value
        Next
        ' The first selected option found is taken as the analyzer's current choice. When none is
        ' selected, "0" is used, which is the value of the --Select-- option. A "ddlAnalyzer" pair
        ' given in fields can overwrite it.
        Dim chosen As Match = Regex.Match(Html, "selected=""selected"" value=""([^""]*)""")
        form("ddlAnalyzer") = If(chosen.Success, chosen.Groups(1).Value, "0")
        ' fields alternates name and value, so an odd count fails at fields(i + 1).
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim suffix As String = fields(i)
            Dim control As String = suffix.Split("."c)(0)
            ' For "imgAdd.x", control is "imgAdd". The first name in the page that ends with
            ' "imgAdd" is found, and ".x" is appended to it. Names the page lacks, such as
            ' "__EVENTTARGET", are posted as given.
            Dim name As String = Regex.Match(Html, "name=""([^""]*" & Regex.Escape(control) & ")""").Groups(1).Value
            form(If(name = "", suffix, name & suffix.Substring(control.Length))) = fields(i + 1)
        Next
        Html = Client.PostAsync(PageUrl, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Sub

    Private Sub ChooseAnalyzer(eqCode As String)
        ' __EVENTTARGET names the control that raised the postback, so the dropdown's change
        ' handler runs.
        Post("ddlAnalyzer", eqCode, "__EVENTTARGET", "ddlAnalyzer")
    End Sub

    Private Sub Click(button As String, ParamArray fields() As String)
        ' An image button's click is posted as its name with ".x" and ".y" coordinates.
        Post(fields.Concat({button & ".x", "1", button & ".y", "1"}).ToArray())
    End Sub

    Private Sub AddRow(pdCode As String, analyzerCode As String)
        Click("imgAdd", "txtProcedureName", "Procedure " & pdCode, "hidFooterProcedureCode", pdCode, "hidFooterPGCode", "PG01", "txtProcedureCode", analyzerCode)
    End Sub

    Private Function Rows() As String()
        ' Row names are read from the label text, in page order.
        Return Regex.Matches(Html, "lblProcedureName[^>]*>([^<]*)<").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function Search(word As String) As String
        Dim body As New StringContent("{""x"":{""Word"":""" & word & """}}", Text.Encoding.UTF8, "application/json")
        ' "/LoadData" is called as a page method, and ASP.NET returns its result wrapped in a "d"
        ' property.
        Dim answer As String = Client.PostAsync(PageUrl & "/LoadData", body).Result.Content.ReadAsStringAsync().Result
        Return Text.Json.JsonDocument.Parse(answer).RootElement.GetProperty("d").GetString()
    End Function

    <Fact>
    Public Sub OpeningListsTheAnalyzersAfterSelect()
        Open()
        ' The analyzers are listed by name, so EQ03 comes before EQ02, as GetLabAnalyzers orders
        ' them by eq_name.
        Assert.Matches("<option value=""0"">--Select--</option>\s*<option value=""EQ01"">Biochemistry Analyzer</option>\s*<option value=""EQ03"">Electrolyte Analyzer</option>\s*<option value=""EQ02"">Hematology Analyzer</option>", Html)
    End Sub

    <Fact>
    Public Sub ChoosingAnAnalyzerListsItsMappings()
        Open()
        ChooseAnalyzer("EQ02")
        Assert.Equal({"Complete Blood Count"}, Rows())
        Assert.Contains(">CBC<", Html)
    End Sub

    <Fact>
    Public Sub SearchFindsTheConfiguredHospitalsProceduresWithTheWordMarked()
        Dim found As String = Search("glu")
        Assert.Contains("<a href=""javascript:InsertWord('Blood Glucose Fasting','PD001','PG01');"">Blood <b class="""">Glu</b>cose Fasting</a>", found)
        ' The word matches this procedure too, so it is expected to be left out by the hospital
        ' filter.
        Assert.DoesNotContain("Glucose Tolerance", found)
        ' HighlightWord matches "&amp;" as a whole, so only the "a" of "Potassium" is marked.
        Assert.Contains("Sodium &amp; Pot<b class="""">a</b>ssium", Search("a"))
        Assert.Equal("", Search("zzz"))
    End Sub

    <Fact>
    Public Sub AddPutsTheFooterRowIntoTheListAndWarns()
        Open()
        AddRow("PD002", "GLUR")
        ' The failing adds are ordered so that each one passes the checks before it and stops at
        ' the next.
        Assert.Contains("ShowError('Warning','Select any Analyzer')", Html)
        ChooseAnalyzer("EQ01")
        Click("imgAdd")
        Assert.Contains("ShowError('Warning','Enter Procedure Name')", Html)
        AddRow("PD002", "")
        Assert.Contains("ShowError('Warning','Enter Analyzer Procedure Code')", Html)
        AddRow("PD003", "CREA")
        Assert.Contains("ShowError('Warning','Item already added')", Html)
        AddRow("PD005", "NAK")
        Assert.Contains("Procedure PD005", Rows())
        Assert.DoesNotContain("ShowError", Html)
        Click("imgAdd")
        ' hdnChanged still holds 1 from the earlier successful add.
        Assert.Contains("id=""hdnChanged"" type=""hidden"" value=""1""", Html)
    End Sub

    <Fact>
    Public Sub RemoveTakesARowOutOfTheList()
        Open()
        ChooseAnalyzer("EQ01")
        Dim before As String() = Rows()
        Click("ctl01$imgRemove")
        ' The row whose button name ends with "ctl01$imgRemove" is expected to be the first
        ' listed.
        Assert.Equal(before.Skip(1), Rows())
    End Sub

    <Fact>
    Public Sub SaveStoresTheListForTheAnalyzer()
        Open()
        ' A submit button posts its own text as its value.
        Post("btSave", "Save[Alt+S]")
        Assert.Contains("ShowError('Warning','Select any Analyzer')", Html)
        ChooseAnalyzer("EQ01")
        Click("ctl01$imgRemove")
        AddRow("PD002", "GLUR")
        Post("btSave", "Save[Alt+S]")
        Assert.Contains("ShowError('Info','Data Saved')", Html)
        ' A fresh GET shows the rows come from the database, not from the posted page state.
        Open()
        ChooseAnalyzer("EQ01")
        ' The first row was removed and PD002 was added, and the rows come back sorted by
        ' description.
        Assert.Equal({"Blood Glucose Random", "Serum Creatinine"}, Rows())
    End Sub
End Class

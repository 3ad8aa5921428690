' Runs against the site that ./app.sh test starts on 127.0.0.1:8080, posting the page's form as a browser does.
' One test at a time, as one of them changes the checklist groups for a while.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Class PreOperativeChecklistTests
    Private Const Site As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' The cookie container keeps the session cookie, so after one sign-in later requests from the
    ''' same test skip the login page.
    ''' </summary>
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    ''' <summary>
    ''' Holds the address of the last opened page; Save posts back to it, so Save works only after
    ''' Open.
    ''' </summary>
    Private _url As String

    Private Function Open(ByVal tbslno As Integer, Optional ByVal admitDate As String = "16/12/2026 10:30:00 AM") As String
        _url = Site & "PreOperativeChecklist.aspx?Tbslno=" & tbslno & "&AdmitDate=" & Uri.EscapeDataString(admitDate)
        ' HttpClient follows redirects, so the final request's URI shows whether the site sent the
        ' request to sign-in.
        Dim response As HttpResponseMessage = _client.GetAsync(_url).Result
        If response.RequestMessage.RequestUri.AbsolutePath = "/Login.aspx" Then
            response = SignIn(response.RequestMessage.RequestUri)
        End If
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ' Posts the stand-in's sign-in form, which sends back to the address it was given.
    Private Function SignIn(ByVal loginUri As Uri) As HttpResponseMessage
        ' loginUri still carries the ReturnUrl query, so the response is the page that sign-in
        ' sends back to.
        Return _client.PostAsync(loginUri, New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"UserCode", "NURSE1"}, {"HoCode", "H01"}})).Result
    End Function

    ' Posts the page's hidden fields back with the Save button and the given name, value pairs.
    Private Function Save(ByVal html As String, ParamArray fields() As String) As String
        ' Hidden inputs, view state among them, are posted back HTML-decoded, as a browser would
        ' post them. A checkbox counts as ticked only when it is passed here as on, so any box
        ' left out is saved as unticked. fields must hold name, value pairs.
        Dim form As New Dictionary(Of String, String) From {{"btnSave", "Save"}}
        For Each input As Match In Regex.Matches(html, "<input[^>]*type=""hidden""[^>]*>")
            form(Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return _client.PostAsync(_url, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function IsChecked(ByVal html As String, ByVal id As String) As Boolean
        ' Relies on the id attribute coming before checked within the same tag.
        Return Regex.IsMatch(html, "id=""" & id & """[^>]*checked")
    End Function

    ' Runs one statement on the database that ./app.sh test loads.
    Private Shared Sub Psql(ByVal sql As String)
        ' ON_ERROR_STOP makes a failing statement end psql with a non-zero exit code, which fails
        ' the test.
        Using psqlProcess As Process = Process.Start("psql", {"-q", "-v", "ON_ERROR_STOP=1", "-c", sql, "host=localhost dbname=cas user=cas password=cas"})
            psqlProcess.WaitForExit()
            Assert.Equal(0, psqlProcess.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub OpenShowsActiveQuestionsUnderEachGroupThenGeneral()
        Dim html As String = Open(2001)
        Dim order() As String = {"Patient identification", "Identity band", "Consent form signed", "Anaesthesia", "Nil by mouth", "Known allergies", "General", "Jewellery"}
        For i As Integer = 1 To order.Length - 1
            ' Each text must appear strictly before the next: the group names with their questions
            ' in order, then the General questions.
            Assert.True(html.IndexOf(order(i - 1)) < html.IndexOf(order(i)), order(i - 1) & " before " & order(i))
        Next
        Assert.DoesNotContain("Old consent form", html)
    End Sub

    <Fact>
    Public Sub WithNoGroupsGeneralQuestionsShow()
        ' Moving every group to another checklist id leaves this page with no groups; Finally
        ' restores them even when an assertion fails.
        Psql("UPDATE CHKLISTGROUP SET CGC_CHECKLISTID = 'NONE'")
        Try
            Dim html As String = Open(2009)
            Assert.DoesNotContain("Patient identification", html)
            Assert.Contains("General", html)
            Assert.Contains("Jewellery", html)
        Finally
            Psql("UPDATE CHKLISTGROUP SET CGC_CHECKLISTID = 'PREOPCHK'")
        End Try
    End Sub

    <Fact>
    Public Sub WithoutSessionTheSignInSendsBackToTheChecklist()
        Dim url As String = Site & "PreOperativeChecklist.aspx?Tbslno=2002&AdmitDate=16%2F12%2F2026%2010%3A30%3A00%20AM"
        Dim response As HttpResponseMessage = _client.GetAsync(url).Result
        Assert.Equal("/Login.aspx", response.RequestMessage.RequestUri.AbsolutePath)
        response = SignIn(response.RequestMessage.RequestUri)
        ' The exact address, query included, must come back, which shows that ReturnUrl survived
        ' encoding through sign-in.
        Assert.Equal(New Uri(url), response.RequestMessage.RequestUri)
        Assert.Contains("tblCheckList", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub SavedAnswersAndCommentsShowAgain()
        ' Each test uses its own booking number because answers are stored per TBC_TBSLNO; the
        ' last check shows that another booking stays unanswered.
        Dim html As String = Save(Open(2003), "chkYesQuest_0_1", "on", "txtYesAnswer_0_1", "Dr Rao", "chkNoQuest_2_0", "on", "txtNoAnswer_2_0", "Wedding ring")
        Assert.Contains("ShowError('Info','Data saved ');", html)
        html = Open(2003)
        Assert.True(IsChecked(html, "chkYesQuest_0_1"))
        Assert.False(IsChecked(html, "chkNoQuest_0_1"))
        Assert.True(IsChecked(html, "chkNoQuest_2_0"))
        Assert.Matches("id=""txtYesAnswer_0_1""[^>]*>Dr Rao</textarea>", html)
        Assert.Matches("id=""txtNoAnswer_2_0""[^>]*>Wedding ring</textarea>", html)
        Assert.False(IsChecked(Open(2004), "chkYesQuest_0_1"))
    End Sub

    <Fact>
    Public Sub SaveWithNothingAnsweredWarns()
        Assert.Contains("ShowError('Warning','No check list changes found for save !');", Save(Open(2005)))
    End Sub

    <Fact>
    Public Sub SaveWithBadAdmitDateShowsErrorAndLogs()
        Dim logFile As String = Environment.GetEnvironmentVariable("APP_LOG_FILE")
        ' An admit date in another format fails parsing. The log, found through APP_LOG_FILE, must
        ' name the error and the booking, and nothing may be saved.
        Dim html As String = Save(Open(2006, "2026-12-16 10:30"), "chkYesQuest_0_0", "on")
        Assert.Contains("ShowError('Error','Error  ');", html)
        Assert.Contains(File.ReadAllLines(logFile), Function(line) line.Contains("Invalid Book Date") AndAlso line.Contains("Tbslno=2006"))
        Assert.False(IsChecked(Open(2006), "chkYesQuest_0_0"))
    End Sub

    <Fact>
    Public Sub ClearedAnswerIsSavedWithNoAnswer()
        ' Ticking, then saving again with no checkbox posted, checks that an earlier answer is
        ' cleared rather than kept; its hidden previous answer becomes empty.
        Save(Open(2007), "chkYesQuest_1_0", "on")
        Dim html As String = Open(2007)
        Assert.True(IsChecked(html, "chkYesQuest_1_0"))
        Assert.Contains("ShowError('Info','Data saved ');", Save(html))
        html = Open(2007)
        Assert.False(IsChecked(html, "chkYesQuest_1_0"))
        Assert.Matches("id=""hidPreAnswer_1_0"" type=""hidden"" value=""""", html)
    End Sub

    <Fact>
    Public Sub SaveRefusedByTheDatabaseShowsErrorOnSave()
        ' A comment of 300 characters is expected to make the save fail, to be reported as an
        ' error and to leave the booking unanswered.
        Dim html As String = Save(Open(2008), "chkYesQuest_0_1", "on", "txtYesAnswer_0_1", New String("x"c, 300))
        Assert.Contains("ShowError('Error','Error on save');", html)
        Assert.False(IsChecked(Open(2008), "chkYesQuest_0_1"))
    End Sub
End Class

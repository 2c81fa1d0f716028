''' <summary>
''' Drives the discharge board over HTTP as start.sh serves it, signed in through the stand-in
''' sign-in page, with rows of its own in PostgreSQL. Each test clears the rows of its own HoCode first.
''' </summary>
Public Class DischargeBoardTests
    ''' <summary>
    ''' Every test reaches the board through this base address, and each signs in under a HoCode of
    ''' its own.
    ''' </summary>
    Private Const Site As String = "http://127.0.0.1:8080"
    Private Const Board As String = Site & "/src/ip_dischargerequisition.aspx"
    ''' <summary>
    ''' Deletes only one HoCode's rows, so tests that use different HoCodes never remove each
    ''' other's data.
    ''' </summary>
    Private Const Clear As String = "DELETE FROM discharge_request WHERE ho_code = @p0"
    Private Const Insert As String = "INSERT INTO discharge_request (ho_code, pt_no, req_date, PlanningDate) VALUES (@p0, @p1, @p2, @p2)"
    Private Shared ReadOnly Day As New Date(2020, 3, 5)

    Private Shared Sub Sql(text As String, ParamArray values() As Object)
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Database=discharge;Username=discharge;Password=discharge"), cmd As New NpgsqlCommand(text, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The cookie container keeps the session cookie that the sign-in post sets, so every later
    ''' request through this client carries that session's HoCode.
    ''' </summary>
    Private Shared Function SignIn(hoCode As String) As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        client.PostAsync(Site & "/stubs/signin.aspx", New FormUrlEncodedContent({KeyValuePair.Create("HoCode", hoCode)})).Result.EnsureSuccessStatusCode()
        Return client
    End Function

    ''' <summary>
    ''' The non-greedy match stops at the row's first closing tag, and Singleline lets it span line
    ''' breaks; when no row has that patient number it returns an empty string, so the assertions
    ''' that follow fail.
    ''' </summary>
    Private Shared Function RowOf(html As String, ptNo As String) As String
        Return Regex.Match(html, "<tr class='ClassReqRow' data-ptno='" & ptNo & "'.*?</tr>", RegexOptions.Singleline).Value
    End Function

    ' Posts what the page's script manager posts for a click on btnLoadRequest inside UpdatePanel1.
    Private Shared Function ClickLoad(client As HttpClient, html As String, url As String) As String
        ' Copies every input's name and value, including the hidden state fields the postback
        ' needs, but only inputs whose name attribute comes before their value; a repeated name
        ' makes ToDictionary throw.
        Dim fields = Regex.Matches(html, "<input [^>]*name=""([^""]+)""[^>]*value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        ' Reads the script manager's field name from the page's _initialize call, and its value
        ' names the panel and the control that caused the postback.
        fields(Regex.Match(html, "_initialize\('([^']+)'").Groups(1).Value) = "UpdatePanel1|btnLoadRequest"
        fields("__ASYNCPOST") = "true"
        Dim request As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New FormUrlEncodedContent(fields)}
        ' This header, together with __ASYNCPOST, makes the server answer with a pipe-separated
        ' delta instead of a full page.
        request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Return client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub WithoutVdateListsTodaysRequestsWithPendingDelays()
        Sql(Clear, "TODAY")
        Dim client = SignIn("TODAY")
        Sql(Insert, "TODAY", "P-NOW", Date.Today)
        ' Yesterday's row must be absent both without vdate and with an empty vdate, since either
        ' case shows only today's requests.
        Sql(Insert, "TODAY", "P-OLD", Date.Today.AddDays(-1))
        For Each query In {"", "?vdate="}
            Dim html = client.GetStringAsync(Board & query).Result
            Assert.DoesNotContain("P-OLD", html)
            ' The two spaces after MRR mean the item carries no Completed class, yet it still has
            ' a numeric delay.
            Assert.Matches("StatusItem MRR '  data-delay='\d+'", RowOf(html, "P-NOW"))
        Next
    End Sub

    <Fact>
    Public Sub VdateListsThatDaysRequestsOfTheSessionsHospitalInRequestTimeOrder()
        Sql(Clear, "DAY")
        Sql(Clear, "OTHER")
        Dim client = SignIn("DAY")
        Sql(Insert, "DAY", "P-LATE", Day.AddHours(11))
        ' P-LATE is inserted first, so serials 1 and 2 can only come from ordering by request
        ' time.
        Sql(Insert, "DAY", "P-EARLY", Day.AddHours(9))
        Sql(Insert, "DAY", "P-NEXT", Day.AddDays(1))
        ' This row falls inside the day but belongs to another HoCode, so it must stay hidden.
        Sql(Insert, "OTHER", "P-OTHER", Day.AddHours(10))
        Dim html = client.GetStringAsync(Board & "?vdate=05/03/2020").Result
        Assert.Matches("data-ptno='P-EARLY'[^>]*>\s*<td style=''>1</td>", html)
        Assert.Matches("data-ptno='P-LATE'[^>]*>\s*<td style=''>2</td>", html)
        Assert.DoesNotContain("P-NEXT", html)
        Assert.DoesNotContain("P-OTHER", html)
        Assert.Contains("No discharge request found!", client.GetStringAsync(Board & "?vdate=04/03/2020").Result)
    End Sub

    <Fact>
    Public Sub LoadButtonRebuildsTheListInAPartialPostback()
        Sql(Clear, "LOAD")
        Dim client = SignIn("LOAD")
        Dim html = client.GetStringAsync(Board & "?vdate=05/03/2020").Result
        ' The row is added after the page is fetched, so it can appear in the delta only if the
        ' Load click runs the query again.
        Sql(Insert, "LOAD", "P-ADDED", Day)
        Dim delta = ClickLoad(client, html, Board & "?vdate=05/03/2020")
        Assert.Contains("|updatePanel|UpdatePanel1|", delta)
        Assert.Contains("data-ptno='P-ADDED'", delta)
    End Sub

    <Fact>
    Public Sub WithoutSessionSendsTheBrowserToSignIn()
        ' Without a cookie container there is no session, and turning off AutoRedirect keeps the
        ' redirect response visible.
        Dim response = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}).GetAsync(Board).Result
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.StartsWith("/stubs/signin.aspx?ReturnUrl=", response.Headers.Location.OriginalString)
        Assert.DoesNotContain("tblDischargeRqstn", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub FailingQueryIsLoggedAndShowsError()
        Dim log = Path.Combine(Environment.GetEnvironmentVariable("APP_ROOT"), "App_Data", "discharge.log")
        ' Stores the log's current length, so only text appended during this test is searched.
        Dim logged = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        ' PostgreSQL refuses a NUL character in text, so this HoCode makes the page's query fail.
        Dim client = SignIn("BAD" & ChrW(0))
        Dim html = client.GetStringAsync(Board).Result
        Assert.Contains("ShowError('Error','Failed to load discharge requests');", html)
        ' The error script is expected both on the full load and on the partial postback.
        Assert.Contains("ShowError('Error','Failed to load discharge requests');", ClickLoad(client, html, Board))
        Assert.Contains("GetDischargeRequests", File.ReadAllText(log).Substring(logged))
    End Sub

    <Fact>
    Public Sub CompletedStepsDelayCountsFromTheLastCompletedStep()
        Sql(Clear, "DELAY")
        Dim client = SignIn("DELAY")
        Dim sent = Day.AddHours(10)
        ' MR is done 90 minutes after the 10:00 request and RC 10 minutes after that; every other
        ' step stays null.
        Sql("INSERT INTO discharge_request (ho_code, pt_no, req_date, PlanningDate, MedicineReturnFinalised, RoomReady) VALUES (@p0, 'P-1', @p1, @p1, @p2, @p3)", "DELAY", sent, sent.AddMinutes(90), sent.AddMinutes(100))
        Dim row = RowOf(client.GetStringAsync(Board & "?vdate=05/03/2020").Result, "P-1")
        Assert.Contains("StatusItem MRR '  title=", row)
        Assert.Contains("StatusItem MR Completed' data-date='05/03/2020 11:30 AM' data-delay='90'", row)
        ' RC's delay is 10 and not 100, so the delay counts from MR's completion, the last
        ' completed step, not from the request.
        Assert.Contains("StatusItem RC Completed' data-date='05/03/2020 11:40 AM' data-delay='10'", row)
    End Sub

    <Fact>
    Public Sub EachTotalCountsItsOwnStepAndModeRReceiptsCount()
        Sql(Clear, "SUM")
        Dim client = SignIn("SUM")
        ' Row n has its first n steps after the request done, so each step's total differs.
        Dim steps = {"MedicineReturnRequest", "MedicineReturnFinalised", "DischargeMedicine", "DischargeMedicineBilled", "DischargeSummaryFinalised", "DischargeInitiated", "BillGenerated", "BillReceipt", "RoomCleanRequest", "RoomReady"}
        ' Inserts eleven rows, numbered 0 to 10, all in mode R.
        For n = 0 To steps.Length
            Sql("INSERT INTO discharge_request (ho_code, pt_no, req_date, PlanningDate, DisBillMode) VALUES (@p0, @p1, @p2, @p2, 'R')", "SUM", CStr(n), Day)
        Next
        For n = 1 To steps.Length
            ' Step n is set on rows n to 10, so step 1 is done on ten rows and step 10 on one.
            Sql($"UPDATE discharge_request SET {steps(n - 1)} = req_date WHERE ho_code = @p0 AND pt_no::int >= @p1", "SUM", n)
        Next
        Dim html = client.GetStringAsync(Board & "?vdate=05/03/2020").Result
        ' The expected counts read 11, the row count, then fall by one for each later step.
        Assert.Equal({"11", "10", "9", "8", "7", "6", "5", "4", "3", "2", "1"}, Regex.Matches(html, "SummaryCount'><span>(\d+)<").Select(Function(m) m.Groups(1).Value))
        ' Row 10 has every step done, and because its mode is R its RG item shows that no receipt
        ' is needed.
        Assert.Matches("StatusItem RG Completed'[^>]*title='Receipt not required'", RowOf(html, "10"))
    End Sub
End Class

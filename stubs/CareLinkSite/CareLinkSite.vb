' Stand-in for the CareLink site, a sign-in service that this machine cannot reach. It serves on
' 127.0.0.1 the pages that the routine walks through: sign-out, the start page, the login form, the
' home page, the upload plugin, the reports page and the CSV export, which needs the session cookie.
' The plugin shows its status at 27,260: Green once loaded, none while it reads the pump after a
' click at 620,560 (later clicks change nothing), Green when the data is read, then Blue once it is sent (Red with --fail).
' Options: --port 8080 --user user --password secret --locale en-GB --customer 123456
' --dateformat dd/MM/yyyy --load 5 --read 60 --send 60 (seconds, as the template's routine
' expects them) --fail
Module CareLinkSite
    Private ReadOnly Options As New Dictionary(Of String, String) From {
        {"port", "8080"}, {"user", "user"}, {"password", "secret"}, {"locale", "en-GB"}, {"customer", "123456"},
        {"dateformat", "dd/MM/yyyy"}, {"load", "5"}, {"read", "60"}, {"send", "60"}, {"fail", "no"}}
    Private ReadOnly Sessions As New HashSet(Of String)
    Private ReadOnly Uploaded As New List(Of Date)
    Private PluginOpened As Date = Nothing
    Private UploadStarted As Date = Nothing

    Sub Main(Args As String())
        For i As Integer = 0 To Args.Length - 1
            If Args(i) = "--fail" Then
                Options("fail") = "yes"
            ElseIf Args(i).StartsWith("--") Then
                Options(Args(i).Substring(2)) = Args(i + 1)
            End If
        Next
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Options("port") & "/")
        Listener.Start()
        Console.WriteLine("CareLink stand-in listening on http://127.0.0.1:" & Options("port") & "/")
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext
            Try
                Serve(Context.Request, Context.Response)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
                Context.Response.StatusCode = 500
            End Try
            Context.Response.Close()
        Loop
    End Sub

    Private Sub Serve(Request As Net.HttpListenerRequest, Response As Net.HttpListenerResponse)
        Dim Session As Net.Cookie = Request.Cookies("JSESSIONID")
        Dim SignedIn As Boolean = Session IsNot Nothing AndAlso Sessions.Contains(Session.Value)
        Console.WriteLine(Request.HttpMethod & " " & Request.RawUrl & If(SignedIn, " (signed in)", ""))
        Select Case Request.Url.AbsolutePath
            Case "/"
                Page(Response, "CareLink", Block("a", "login_link", 40, 100, 120, 24, "#dddddd", "Log in", "href=""/login"""))
            Case "/login"
                If Request.HttpMethod = "POST" Then
                    Dim Form = Web.HttpUtility.ParseQueryString(New IO.StreamReader(Request.InputStream).ReadToEnd)
                    If Form("j_username") = Options("user") AndAlso Form("j_password") = Options("password") Then
                        Dim Id As String = Guid.NewGuid.ToString("N")
                        Sessions.Add(Id)
                        ' Each sign-in opens the plugin afresh, for a new upload.
                        PluginOpened = Nothing : UploadStarted = Nothing
                        Response.AppendCookie(New Net.Cookie("JSESSIONID", Id, "/"))
                        Response.Redirect("/patient/main/home.do")
                        Return
                    End If
                End If
                Page(Response, "Log in", "<form action=""/login"" method=""post"">" &
                     If(Request.HttpMethod = "POST", Block("div", "error", 40, 70, 400, 24, "#ee9897", "Wrong user name or password"), "") &
                     Block("input", "j_username", 40, 100, 200, 24, "#ffffff", "", "name=""j_username""") &
                     Block("input", "j_password", 40, 130, 200, 24, "#ffffff", "", "name=""j_password"" type=""password""") &
                     Block("input", "loginButton", 40, 160, 100, 24, "#dddddd", "", "type=""submit"" value=""Log in""") & "</form>")
            Case "/patient/signout.do"
                If SignedIn Then Sessions.Remove(Session.Value)
                Response.Redirect("/")
            Case "/patient/main/home.do"
                If Not SignedIn Then Response.Redirect("/") : Return
                Page(Response, "Home", Block("a", "upload", 40, 100, 120, 24, "#dddddd", "Upload", "href=""/patient/main/upload.do"""))
            Case "/patient/main/upload.do"
                If Not SignedIn Then Response.Redirect("/") : Return
                If PluginOpened = Nothing Then PluginOpened = Now
                Page(Response, "Upload", Block("div", "status", 0, 240, 60, 40, PluginStatus(), "") &
                     Block("a", "start", 560, 540, 120, 40, "#dddddd", "Upload now", "href=""/patient/main/startUpload.do"""),
                     "<meta http-equiv=""refresh"" content=""1"">")
            Case "/patient/main/startUpload.do"
                If Not SignedIn Then Response.Redirect("/") : Return
                If UploadStarted = Nothing Then UploadStarted = Now
                Response.Redirect("/patient/main/upload.do")
            Case "/patient/main/reports.do"
                If Not SignedIn Then Response.Redirect("/") : Return
                Page(Response, "Reports", Block("div", "settings", 40, 100, 600, 24, "#ffffff", "Locale " & Options("locale") & ", customer " & Options("customer") & ", dates as " & Options("dateformat")) &
                     "<input type=""hidden"" id=""locale"" value=""" & Options("locale") & """><input type=""hidden"" id=""customerID"" value=""" & Options("customer") &
                     """><input type=""hidden"" id=""dateFormat"" value=""" & Options("dateformat") & """>")
            Case "/patient/main/exportCSV.do"
                If Not SignedIn Then
                    Response.StatusCode = 403
                    Return
                End If
                ExportCSV(Request, Response)
            Case Else
                Response.StatusCode = 404
        End Select
    End Sub

    ' The status colour: none while the plugin loads or reads the pump, Green once it has loaded and
    ' once the data is read, then Blue when it is sent, or Red with --fail.
    Private Function PluginStatus() As String
        If UploadStarted = Nothing Then Return If(Now >= PluginOpened.AddSeconds(Options("load")), "#9ac899", "#ffffff")
        Dim Read As Date = UploadStarted.AddSeconds(Options("read"))
        Dim Sent As Date = Read.AddSeconds(Options("send"))
        If Now < Read Then Return "#ffffff"
        If Now < Sent Then Return "#9ac899"
        If Options("fail") = "yes" Then Return "#ee9897"
        ' Once sent, the pump's readings of the last two hours, every five minutes, are on the site.
        If Not Uploaded.Contains(Sent) Then
            For Minutes As Integer = 120 To 0 Step -5
                Uploaded.Add(Sent.AddMinutes(-Minutes))
            Next
            Uploaded.Add(Sent)
        End If
        Return "#ccccff"
    End Function

    Private Sub ExportCSV(Request As Net.HttpListenerRequest, Response As Net.HttpListenerResponse)
        Dim StartDate, EndDate As Date
        Dim Format As String = Options("dateformat")
        Dim Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If Request.QueryString("customerID") <> Options("customer") OrElse
           Not Date.TryParseExact(Request.QueryString("startDate"), Format, Invariant, Globalization.DateTimeStyles.None, StartDate) OrElse
           Not Date.TryParseExact(Request.QueryString("endDate"), Format, Invariant, Globalization.DateTimeStyles.None, EndDate) Then
            Response.StatusCode = 400
            Return
        End If
        Dim Locale As New Globalization.CultureInfo(Options("locale"))
        Dim CSV As New Text.StringBuilder
        CSV.AppendLine("Index,Date,Time,Sensor Glucose (mg/dL)")
        Dim Index As Integer = 0
        For Each Reading As Date In Uploaded.Where(Function(x) x.Date >= StartDate AndAlso x.Date <= EndDate)
            Index += 1
            CSV.AppendLine(Index & "," & Reading.ToString("d", Locale) & "," & Reading.ToString("HH:mm:ss", Locale) & "," & (100 + Reading.Minute Mod 40 * 2))
        Next
        Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(CSV.ToString)
        Response.ContentType = "text/csv"
        Response.OutputStream.Write(Data, 0, Data.Length)
    End Sub

    ' An element at an inline position in an inline background.
    Private Function Block(Tag As String, Id As String, Left As Integer, Top As Integer, Width As Integer, Height As Integer, Background As String, Text As String, Optional Attributes As String = "") As String
        Return "<" & Tag & " id=""" & Id & """ " & Attributes & " style=""left:" & Left & "px;top:" & Top & "px;width:" & Width & "px;height:" & Height &
               "px;background:" & Background & ";position:absolute"">" & Net.WebUtility.HtmlEncode(Text) & If(Tag = "input", "", "</" & Tag & ">")
    End Function

    Private Sub Page(Response As Net.HttpListenerResponse, Title As String, Body As String, Optional Head As String = "")
        Dim Html As String = "<html><head><title>" & Title & "</title>" & Head & "</head><body>" &
                             Block("div", "header", 0, 0, 1000, 60, "#00457c", "CareLink - " & Title) & Body & "</body></html>"
        Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(Html)
        Response.ContentType = "text/html"
        Response.OutputStream.Write(Data, 0, Data.Length)
    End Sub
End Module

''' <summary>
''' The main window. Once it has opened it reads the settings and Routine.xml, runs the routine's
''' steps one after another on its own thread, and ends the program when they are done or one fails.
''' </summary>
Public Class frmBrowser
    ''' <summary>
    ''' Cleared just before each navigation or click and set by Browser_DocumentCompleted;
    ''' WaitForPage polls it, so the page must start loading only after it is cleared, or a stale
    ''' True ends the wait early.
    ''' </summary>
    Private PageLoaded As Boolean

    ''' <summary>
    ''' The order matters: the settings are read before any step uses My.Settings, and a missing
    ''' Routine.xml is generated before it is read; if the routine cannot be read, only Diag.txt is
    ''' saved and the window closes.
    ''' </summary>
    Private Sub frmBrowser_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        KillOldInstances()
        GetConfig()
        Dim RoutineFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "Routine.xml")
        If Not IO.File.Exists(RoutineFile) Then GenerateTemplate()
        Rout = Serializer.DeSerializeFromXML(RoutineFile)
        If Rout Is Nothing Then
            Diag.Save("Diag.txt")
            Close()
            Return
        End If

        ' The steps run strictly in order, and the first one that fails stops the routine, so
        ' later steps never see a half-done state.
        For Each Item As Action In Rout
            lblStatus.Text = Item.Status
            Diag.WriteLine(Item.Status & " " & Item.Task.ToString & Item.ValueString)
            Dim Reason As String = RunAction(Item)
            If Reason <> "" Then
                Diag.WriteLine("Failed: " & Reason)
                Announce(Item.Status & " " & Reason)
                Diag.Save("Diag.txt")
                ' Closing here skips SetConfig, so a failed run leaves the config file as it was,
                ' as the tests check with an empty locale.
                Close()
                Return
            End If
        Next
        SetConfig()
        Diag.Save("Diag.txt")
        Close()
    End Sub

    ''' <summary>
    ''' Runs one step and returns "" when it succeeds, or the reason why it failed.
    ''' </summary>
    Private Function RunAction(A As Action) As String
        ' Any exception thrown by a step becomes its message, which is the reason returned; ""
        ' means success, so a step that should fail must throw or return text.
        Try
            Select Case A.Task
                Case Action.Operation.NavigateAbsolute
                    Navigate(A.Value(0))
                Case Action.Operation.NavigateLocal
                    Navigate(My.Settings.CareLinkURL & A.Value(0))
                Case Action.Operation.ClickElement
                    PageLoaded = False
                    Element(A.Value(0)).InvokeMember("click")
                    WaitForPage()
                Case Action.Operation.Input
                    Element(A.Value(0)).SetAttribute("value", A.Value(1))
                Case Action.Operation.InputUserName
                    Element(A.Value(0)).SetAttribute("value", My.Settings.UserName)
                Case Action.Operation.InputPassword
                    Element(A.Value(0)).SetAttribute("value", My.Settings.Password)
                Case Action.Operation.InputToday
                    Element(A.Value(0)).SetAttribute("value", WebsiteDate(Today))
                Case Action.Operation.InputYesterday
                    Element(A.Value(0)).SetAttribute("value", WebsiteDate(Today.AddDays(-1)))
                Case Action.Operation.ClickPoint
                    ' The two strings are converted to integers implicitly; with no element at
                    ' that point the call on Nothing throws, and the exception's message becomes
                    ' the reason.
                    Browser.Document.GetElementFromPoint(New Point(A.Value(0), A.Value(1))).InvokeMember("click")
                Case Action.Operation.Wait
                    Pause(A.Value(0))
                Case Action.Operation.WindowState
                    ' Value(0) must be a FormWindowState name such as Minimized; an unknown name
                    ' throws from Enum.Parse and fails the step.
                    WindowState = [Enum].Parse(GetType(FormWindowState), A.Value(0))
                Case Action.Operation.Monitor
                    Return Monitor(A.Value)
                Case Action.Operation.WaitForUSB
                    ' Polls once a second for as long as it takes, with Pause keeping the window
                    ' live between checks.
                    Do Until USB.MetersFound(A.Value(0)) > 0
                        Pause(1000)
                    Loop
                Case Action.Operation.GetCSV
                    GetCSV()
            End Select
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ' Value is {limit, least} to wait for the CareLink page, or {status, limit, least} for the
    ' upload plugin's status.
    Private Function Monitor(Value() As String) As String
        ' The last two entries are the limit and the least wait: {"Blue","120000","5000"} waits 5
        ' s, then checks every 500 ms until Blue is seen or 120 s from the start have passed. The
        ' status is compared before Red is tested, so awaiting Red itself succeeds.
        Dim Limit As Date = Now.AddMilliseconds(Value(Value.Length - 2))
        Pause(Value(Value.Length - 1))
        Do
            If Value.Length = 2 Then
                If UploadMonitor.CareLinkLoaded() Then Return ""
            Else
                Dim Status As UploadMonitor.UploadStatus = UploadMonitor.GetStatus()
                If Status = UploadMonitor.StatusFromString(Value(0)) Then Return ""
                If Status = UploadMonitor.UploadStatus.Red Then Return "Upload status Red"
            End If
            ' The limit is checked after the status, so a status that is reached on the last poll
            ' still counts.
            If Now > Limit Then Return "Not done within " & Value(Value.Length - 2) & " ms"
            Pause(500)
        Loop
    End Function

    ''' <summary>
    ''' Reads the site's locale, customer ID and date format from the reports page, then downloads
    ''' the CSV data export from yesterday to today into the download folder with the browser's
    ''' cookies. A refusal from the site throws.
    ''' </summary>
    Private Sub GetCSV()
        ' These hidden fields exist only on the reports page, so this step must follow navigation
        ' there; a missing field throws through Element.
        My.Settings.Locale = Element("locale").GetAttribute("value")
        My.Settings.CustomerID = Element("customerID").GetAttribute("value")
        My.Settings.WebsiteDateFormat = Element("dateFormat").GetAttribute("value")
        Dim DateFormat As String = GetLocaleDateFormat(My.Settings.Locale)
        ' An empty lookup result keeps the LocaleDateFormat already stored.
        If DateFormat <> "" Then My.Settings.LocaleDateFormat = DateFormat

        Dim Cookies As New Net.CookieCollection
        ' The browser's cookie string is split at ';' and each piece becomes a cookie for path /
        ' on the current host, so the request below sends the session back.
        For Each Pair As String In Browser.Document.Cookie.Split(";"c)
            Cookies.Add(New Net.Cookie(TextUpTo(Pair, "=").Trim, TextAfter(Pair, "="), "/", Browser.Url.Host))
        Next
        DiagCookies(Cookies, False)
        DiagCookies(Cookies, True)

        ' Both dates use the site's own format and are escaped, so with dd/MM/yyyy their slashes
        ' go out as %2F.
        Dim Request As Net.HttpWebRequest = Net.WebRequest.Create(My.Settings.CareLinkURL & "/patient/main/exportCSV.do?customerID=" & Uri.EscapeDataString(My.Settings.CustomerID) &
                                                                 "&startDate=" & Uri.EscapeDataString(WebsiteDate(Today.AddDays(-1))) & "&endDate=" & Uri.EscapeDataString(WebsiteDate(Today)))
        Request.CookieContainer = New Net.CookieContainer
        Request.CookieContainer.Add(Cookies)
        ' The timestamp down to the second keeps runs from overwriting each other's exports.
        Dim FileName As String = IO.Path.Combine(My.Settings.DownloadDir, "CareLink-Export-" & Format(Now, "yyyyMMdd-HHmmss") & ".csv")
        ' An error status such as 403 makes GetResponse throw a WebException, which fails the
        ' step.
        Using Response As Net.WebResponse = Request.GetResponse, SR As New IO.StreamReader(Response.GetResponseStream)
            IO.File.WriteAllText(FileName, SR.ReadToEnd)
        End Using
        Diag.WriteLine("CSV saved to " & FileName)
    End Sub

    Private Function WebsiteDate(Day As Date) As String
        ' The invariant culture keeps a '/' in the format as '/', where another culture would put
        ' its own date separator.
        Return Day.ToString(My.Settings.WebsiteDateFormat, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Element(Id As String) As HtmlElement
        Element = Browser.Document.GetElementById(Id)
        ' The id in the message tells which step's element is missing, as in "Element 'upload' not
        ' found".
        If Element Is Nothing Then Throw New Exception("Element '" & Id & "' not found")
    End Function

    Private Sub Navigate(Url As String)
        PageLoaded = False
        Browser.Navigate(Url)
        WaitForPage()
    End Sub

    ''' <summary>
    ''' Each 100 ms Pause pumps messages, which lets DocumentCompleted run and set the flag.
    ''' </summary>
    Private Sub WaitForPage()
        Do Until PageLoaded
            Pause(100)
        Loop
    End Sub

    Private Sub Browser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles Browser.DocumentCompleted
        PageLoaded = True
    End Sub

    ' Waits while the window stays live.
    Private Sub Pause(Milliseconds As Integer)
        ' DoEvents lets paints, timers and browser events run during the wait; the 20 ms sleep
        ' keeps the loop from spinning.
        Dim Until As Date = Now.AddMilliseconds(Milliseconds)
        Do While Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' The control's image pixel for pixel, as UploadMonitor reads it.
    ''' </summary>
    Public Function GetControlImage(Ctl As Control) As Bitmap
        ' The bitmap is the control's full client size, so pixel coordinates match the page's
        ' coordinates.
        Dim Bmp As New Bitmap(Ctl.Width, Ctl.Height)
        Ctl.DrawToBitmap(Bmp, New Rectangle(0, 0, Ctl.Width, Ctl.Height))
        Return Bmp
    End Function
End Class

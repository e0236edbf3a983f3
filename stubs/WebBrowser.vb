' Stand-in for the WebBrowser control, whose browser engine Mono lacks. It loads pages over HTTP
' and keeps their cookies, finds and clicks elements, and draws each element that has an inline
' position in its inline background, so that DrawToBitmap gives the page's pixels. Only the members
' that frmBrowser and UploadMonitor call are here.
Namespace Global.System.Windows.Forms

    Public Class WebBrowser
        Inherits Control

        Private ReadOnly Cookies As New Net.CookieContainer
        Private WithEvents RefreshTimer As New Timer
        Public Property Document As HtmlDocument
        Public Property Url As Uri
        Public Event DocumentCompleted As WebBrowserDocumentCompletedEventHandler

        Public Sub Navigate(Address As String)
            Load(New Uri(Address), Nothing)
        End Sub

        ' Loads a page, by GET or, with a form's data, by POST, following redirects.
        Friend Sub Load(Address As Uri, PostData As String)
            RefreshTimer.Stop()
            Dim Request As Net.HttpWebRequest = Net.WebRequest.Create(Address)
            Request.CookieContainer = Cookies
            If PostData IsNot Nothing Then
                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                Using SW As New IO.StreamWriter(Request.GetRequestStream)
                    SW.Write(PostData)
                End Using
            End If
            Dim Html As String
            Try
                Using Response As Net.WebResponse = Request.GetResponse, SR As New IO.StreamReader(Response.GetResponseStream)
                    Url = Response.ResponseUri
                    Html = SR.ReadToEnd
                End Using
            Catch ex As Net.WebException
                Url = Address
                Html = ex.Message
            End Try
            Document = New HtmlDocument(Me, Html)
            Dim Refresh As Match = Regex.Match(Html, "<meta http-equiv=""refresh"" content=""(\d+)""")
            If Refresh.Success Then
                RefreshTimer.Interval = CInt(Refresh.Groups(1).Value) * 1000
                RefreshTimer.Start()
            End If
            Invalidate()
            ' In this stub DocumentCompleted is raised before Navigate or a click returns, unlike
            ' the real control, where Navigate returns at once and the event comes later.
            RaiseEvent DocumentCompleted(Me, New WebBrowserDocumentCompletedEventArgs(Url))
        End Sub

        Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
            Load(Url, Nothing)
        End Sub

        Friend Function CookieHeader() As String
            Return Cookies.GetCookieHeader(Url)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Drawing.Color.White)
            If Document Is Nothing Then Return
            For Each El As HtmlElement In Document.Elements
                If El.Bounds.IsEmpty Then Continue For
                Dim Background As String = El.Style("background")
                If Background <> "" Then
                    Using B As New Drawing.SolidBrush(Drawing.ColorTranslator.FromHtml(Background))
                        e.Graphics.FillRectangle(B, El.Bounds)
                    End Using
                End If
                e.Graphics.DrawString(If(El.GetAttribute("value"), El.Text), Font, Drawing.Brushes.Black, El.Bounds)
            Next
        End Sub
    End Class

    Public Class HtmlDocument
        Private ReadOnly Browser As WebBrowser
        Friend ReadOnly Elements As New List(Of HtmlElement)

        ' Every start tag becomes an element, and each one between <form> and </form> belongs to
        ' that form.
        Friend Sub New(Owner As WebBrowser, Html As String)
            Browser = Owner
            Dim Form As HtmlElement = Nothing
            For Each Tag As Match In Regex.Matches(Html, "<(/?\w+)([^>]*)>([^<]*)")
                Dim Name As String = Tag.Groups(1).Value.ToLower
                If Name = "/form" Then Form = Nothing
                If Name.StartsWith("/") Then Continue For
                Dim El As New HtmlElement(Browser, Name, Tag.Groups(2).Value, Tag.Groups(3).Value.Trim, Form)
                If Name = "form" Then Form = El
                Elements.Add(El)
            Next
        End Sub

        Public ReadOnly Property Cookie As String
            Get
                Return Browser.CookieHeader
            End Get
        End Property

        Public Function GetElementById(Id As String) As HtmlElement
            Return Elements.FirstOrDefault(Function(El) El.GetAttribute("id") = Id)
        End Function

        Public Function GetElementFromPoint(Point As Drawing.Point) As HtmlElement
            ' This stub finds elements only by their inline left, top, width and height, and the
            ' last such element wins, unlike the real control, which uses the rendered layout.
            Return Elements.LastOrDefault(Function(El) El.Bounds.Contains(Point))
        End Function
    End Class

    Public Class HtmlElement
        Private ReadOnly Browser As WebBrowser
        Private ReadOnly Attributes As New Dictionary(Of String, String)
        Friend ReadOnly TagName As String
        Friend ReadOnly Text As String
        Friend ReadOnly Form As HtmlElement
        Friend ReadOnly Bounds As Drawing.Rectangle

        Friend Sub New(Owner As WebBrowser, Name As String, AttributeText As String, InnerText As String, OwnerForm As HtmlElement)
            Browser = Owner
            TagName = Name
            Text = Net.WebUtility.HtmlDecode(InnerText)
            Form = OwnerForm
            For Each A As Match In Regex.Matches(AttributeText, "([\w-]+)=""([^""]*)""")
                Attributes(A.Groups(1).Value.ToLower) = Net.WebUtility.HtmlDecode(A.Groups(2).Value)
            Next
            If Style("width") <> "" Then Bounds = New Drawing.Rectangle(Val(Style("left")), Val(Style("top")), Val(Style("width")), Val(Style("height")))
        End Sub

        ' One property of the inline style, such as "left" in style="left:10px;top:20px".
        Friend Function Style(Name As String) As String
            For Each Part As String In If(GetAttribute("style"), "").Split(";"c)
                If Part.Split(":"c)(0).Trim = Name Then Return Part.Split(":"c)(1).Trim
            Next
            Return ""
        End Function

        Public Function GetAttribute(Name As String) As String
            Dim Value As String = Nothing
            Attributes.TryGetValue(Name.ToLower, Value)
            Return Value
        End Function

        Public Sub SetAttribute(Name As String, Value As String)
            Attributes(Name.ToLower) = Value
        End Sub

        ' A click follows a link, or submits the form of a submit button.
        Public Function InvokeMember(Name As String) As Object
            ' In this stub a click only follows a link or submits a form, unlike the real control,
            ' where it raises the element's click event and runs its script handlers.
            If Name = "click" AndAlso TagName = "a" Then
                Browser.Load(New Uri(Browser.Url, GetAttribute("href")), Nothing)
            ElseIf Name = "click" AndAlso GetAttribute("type") = "submit" AndAlso Form IsNot Nothing Then
                Dim Fields = From El In Browser.Document.Elements
                             Where El.Form Is Form AndAlso El.GetAttribute("name") IsNot Nothing
                             Select El.GetAttribute("name") & "=" & Uri.EscapeDataString(If(El.GetAttribute("value"), ""))
                Dim Data As String = String.Join("&", Fields)
                Dim Target As New Uri(Browser.Url, If(Form.GetAttribute("action"), ""))
                If If(Form.GetAttribute("method"), "get").ToLower = "post" Then
                    Browser.Load(Target, Data)
                Else
                    Browser.Load(New Uri(Target.GetLeftPart(UriPartial.Path) & "?" & Data), Nothing)
                End If
            End If
            Return Nothing
        End Function
    End Class
End Namespace

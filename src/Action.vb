''' <summary>
''' A serializable step in a scripted routine. Task picks the operation, Value holds its string
''' arguments, and Status holds the step's message. Who chooses browser or HTTP-request handling.
''' </summary>
<Serializable()> _
Public Class Action

    Public Who As Vehicle = Vehicle.Browser
    Public Task As Operation = Operation.NavigateAbsolute
    Public Value() As String = {" "}
    Public Status As String = ""

    Enum Vehicle
        Browser
        HTTPRequest
    End Enum

    'Action to perform
    Enum Operation
        NavigateAbsolute
        NavigateLocal
        Input
        InputUserName
        InputPassword
        InputToday
        InputYesterday
        ClickPoint
        ClickElement
        Wait
        GetCSV
        WindowState
        Monitor
        WaitForUSB
    End Enum

    ''' <summary>
    ''' Builds "{a,b," from {"a","b"}, and TrimEnd then gives "{a,b}". Trailing empty elements lose
    ''' their commas in the same way, so {"a",""} also gives "{a}".
    ''' </summary>
    ReadOnly Property ValueString() As String
        Get
            Dim s As String = "{"
            Value.ToList.ForEach(Sub(x) s = s & x & ",")
            Return s.TrimEnd(",") & "}"
        End Get
    End Property

    Public Sub New()
    'default constructor needed for xml serialization
    End Sub

    Public Sub New(Optional NewStatus As String = "", Optional NewTask As Operation = Operation.NavigateAbsolute, Optional NewValue() As String = Nothing)
        Task = NewTask
        ' A missing array becomes a single space, like the field default, so ValueString always
        ' has something to iterate. Who is never set here and stays Browser.
        If NewValue Is Nothing Then NewValue = {" "}
        Value = NewValue
        Status = NewStatus
    End Sub


End Class

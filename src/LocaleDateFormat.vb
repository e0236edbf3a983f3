''' <summary>
''' A serializable pair linking a locale name to its date format string.
''' </summary>
<Serializable()>
Public Class LocaleDateFormat
    Public Locale As String
    Public DateFormat As String

    Sub New()
        'needed for serialisation
    End Sub

    Sub New(NewLocale As String, NewDateFormat As String)
        Locale = NewLocale
        DateFormat = NewDateFormat
    End Sub

    ''' <summary>
    ''' The array needs at least two elements, with the locale at index 0.
    ''' </summary>
    Sub New(StringPair() As String)
        Locale = StringPair(0)
        DateFormat = StringPair(1)
    End Sub

End Class

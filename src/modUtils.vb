''' <summary>
''' Shared helpers for a program that runs scripted routines. They find a shell-style key='value'
''' config file and load it into My.Settings, write detected values back to it, look up a locale's
''' date format in dateformats.js, convert Unix-style drive paths, and produce diagnostics, cookie
''' dumps, a JSON announcement and a routine template. Every routine logs through the single Diag
''' instance, and several save it to Diag.txt when they hit an error. GetConfig and SetConfig both
''' find the file through ConfigFilePath. GetConfig sets DownloadDir, which Announce writes into.
''' </summary>
Module modUtils
    ''' <summary>
    ''' The one log shared by every routine in this module; the program's other code can reach it
    ''' too.
    ''' </summary>
    Public Diag As New Diagnostic
    Public Rout As Routine
    ''' <summary>
    ''' The time suffix of the full timestamp format. GetConfig strips it from the configured value
    ''' and the log lines add it back, so 'dd/MM/yyyyTHH:mm:ss' is stored as 'dd/MM/yyyy'.
    ''' </summary>
    Public Const TimeFormat = "THH:mm:ss"

    ''' <summary>
    ''' Only non-empty quoted values replace a setting; other settings keep their stored values.
    ''' After reading, it checks that the download directory exists and then logs the resulting
    ''' values.
    ''' </summary>
    Public Sub GetConfig()
        'Read config file and update default settings based on it
        Dim ConfigFile As String
        ' An empty path means no file was found, so the settings stay as stored.
        ConfigFile = ConfigFilePath("config.sh")
        If ConfigFile <> "" Then
            Dim SR As IO.StreamReader = Nothing
            Try
                SR = New IO.StreamReader(ConfigFile)
                Dim line As String
                Dim ConfigValue As String
                line = SR.ReadLine
                ' In VB, comparing Nothing with "" gives True. Reading therefore stops at the end
                ' of the file or at the first blank line, and any keys after a blank line are
                ' ignored.
                Do While line <> ""
                    ' The value is extracted once and every key test below reuses it. Keys are
                    ' matched by case-insensitive substring, so one line can set several settings.
                    ' A line without quotes yields "" and changes nothing.
                    ConfigValue = ExtractConfigValue(line)

                    If line.ToUpper.Contains("CARELINKUSERNAME") And ConfigValue <> "" Then
                        My.Settings.UserName = ConfigValue
                        Diag.WriteLine("CARELINKUSERNAME found: " & ConfigValue)
                    End If

                    If line.ToUpper.Contains("CARELINKPASSWORD") And ConfigValue <> "" Then
                        My.Settings.Password = ConfigValue
                        Diag.WriteLine("CARELINKPASSWORD found")
                    End If

                    If line.ToUpper.Contains("CARELINKURL") And ConfigValue <> "" Then
                        My.Settings.CareLinkURL = ConfigValue
                        Diag.WriteLine("CARELINKURL found: " & ConfigValue)
                    End If

                    If line.ToUpper.Contains("DOWNLOADPATH") And ConfigValue <> "" Then
                        ' Shell paths are converted to drive-letter form, so "/d/data/csv" becomes
                        ' "D:\data\csv".
                        My.Settings.DownloadDir = WindowsFilePath(ConfigValue)
                        Diag.WriteLine("DOWNLOADPATH found: " & ConfigValue)
                    End If

                    If line.ToUpper.Contains("CARELINK_DATEFORMAT") And ConfigValue <> "" Then
                        My.Settings.WebsiteDateFormat = ConfigValue
                        Diag.WriteLine("CARELINK_DATEFORMAT found: " & ConfigValue)
                    End If

                    If line.ToUpper.Contains("CARELINK_CUSTOMERID") And ConfigValue <> "" Then
                        My.Settings.CustomerID = ConfigValue
                        Diag.WriteLine("CARELINK_CUSTOMERID found: " & ConfigValue)
                    End If

                    If line.ToUpper.Contains("CARELINK_LOCALE") And ConfigValue <> "" Then
                        My.Settings.Locale = ConfigValue
                        Diag.WriteLine("CARELINK_LOCALE found: " & ConfigValue)
                    End If

                    If line.ToUpper.Contains("CARELINK_TIMESTAMP") And ConfigValue <> "" Then
                        ' For example, 'dd/MM/yyyyTHH:mm:ss' is stored as 'dd/MM/yyyy'. A value
                        ' without the exact suffix is stored unchanged.
                        My.Settings.LocaleDateFormat = ConfigValue.Replace(TimeFormat, "")
                        Diag.WriteLine("CARELINK_TIMESTAMP found: " & ConfigValue)
                    End If

                    line = SR.ReadLine
                Loop
                SR.Close()
                Diag.WriteLine("Settings updated from " & ConfigFile & ":")
            Catch ex As Exception
                Diag.WriteLine("Error reading config settings from " & ConfigFile & ". " & ex.Message)
                Diag.Save("Diag.txt")
            Finally
                ' Closes the reader on the exception path as well; the second Close after the
                ' normal one has no further effect.
                If SR IsNot Nothing Then SR.Close()
            End Try
        Else
            Diag.WriteLine("Stored / default settings used:")
        End If

        'ensure directory exists; otherwise, use Downloads as a fallback
        If Not System.IO.Directory.Exists(My.Settings.DownloadDir) Then
            Diag.WriteLine("Directory '" & My.Settings.DownloadDir & "' not found, using Windows downloads folder instead.")
            ' This check runs whether or not a config file was read, so a stale stored path also
            ' falls back to <user profile>\Downloads.
            My.Settings.DownloadDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        End If

        Diag.WriteLine("CARELINKUSERNAME = " & My.Settings.UserName)
        ' The password is logged as asterisks when set and as empty otherwise.
        Diag.WriteLine("CARELINKPASSWORD = " & If(My.Settings.Password = "", "", "********"))
        Diag.WriteLine("CARELINKURL = " & My.Settings.CareLinkURL)
        Diag.WriteLine("DOWNLOADPATH = " & My.Settings.DownloadDir)
        Diag.WriteLine("CARELINK_DATEFORMAT = " & My.Settings.WebsiteDateFormat)
        Diag.WriteLine("CARELINK_CUSTOMERID = " & My.Settings.CustomerID)
        Diag.WriteLine("CARELINK_LOCALE = " & My.Settings.Locale)
        Diag.WriteLine("CARELINK_TIMESTAMP = " & My.Settings.LocaleDateFormat & TimeFormat)
        Diag.WriteLine("")
    End Sub

    ''' <summary>
    ''' Only the date format, customer ID, locale and timestamp lines are rewritten; every other
    ''' line is copied unchanged.
    ''' </summary>
    Public Sub SetConfig()
        'Save updated detected settings to config file
        Dim ConfigFile As String
        ConfigFile = ConfigFilePath("config.sh")

        If ConfigFile <> "" Then
            Try
                ' The whole file is buffered and the reader closed before the writer reopens the
                ' same path with overwrite.
                Dim Buffer As New List(Of String)
                Dim SR As New IO.StreamReader(ConfigFile)
                Do Until SR.EndOfStream
                    Buffer.Add(SR.ReadLine)
                Loop
                SR.Close()

                Dim SW As New IO.StreamWriter(ConfigFile, False)
                For Each line As String In Buffer
                    ' The ElseIf chain lets each line match at most one key, in this order. The
                    ' entire matching line is replaced, including its old value and trailing
                    ' comment. Keys with no existing line are not added.
                    If line.ToUpper.Contains("CARELINK_DATEFORMAT") Then
                        SW.WriteLine("carelink_dateformat='" & My.Settings.WebsiteDateFormat & "' # Website date format from CareLink")
                    ElseIf line.ToUpper.Contains("CARELINK_CUSTOMERID") Then
                        SW.WriteLine("carelink_customerID='" & My.Settings.CustomerID & "' # Customer ID from CareLink")
                    ElseIf line.ToUpper.Contains("CARELINK_LOCALE") Then
                        SW.WriteLine("carelink_locale='" & My.Settings.Locale & "' # Locale from CareLink")
                    ElseIf line.ToUpper.Contains("CARELINK_TIMESTAMP") Then
                        ' This literal equals TimeFormat, so the next GetConfig strips it again
                        ' and the stored format survives a round trip.
                        SW.WriteLine("carelink_timestamp='" & My.Settings.LocaleDateFormat & "THH:mm:ss' # CSV time and date format for CareLink locale")
                    Else
                        SW.WriteLine(line)
                    End If
                Next
                SW.Close()
                Diag.WriteLine("Detected settings saved to " & ConfigFile & ":")
            Catch ex As Exception
                Diag.WriteLine("Error writing detected config settings to " & ConfigFile & ". " & ex.Message)
                Diag.Save("Diag.txt")
            End Try
        Else
            Diag.WriteLine("No detected settings saved, previous settings:")
        End If

        Diag.WriteLine("CARELINK_DATEFORMAT = " & My.Settings.WebsiteDateFormat)
        Diag.WriteLine("CARELINK_CUSTOMERID = " & My.Settings.CustomerID)
        Diag.WriteLine("CARELINK_LOCALE = " & My.Settings.Locale)
        Diag.WriteLine("CARELINK_TIMESTAMP = " & My.Settings.LocaleDateFormat & TimeFormat)
        Diag.WriteLine("")
    End Sub

    ''' <summary>
    ''' For example, "key='abc' # note" splits on single quotes into "key=", "abc" and " # note",
    ''' giving "abc". A line with no quote yields "".
    ''' </summary>
    Public Function ExtractConfigValue(Line As String) As String
        'extract from a code of format 'XXX' which is itself preceeded by a '
        Dim ConfigValue() As String = Line.Split(Chr(39)) 'chr39 = ', separates preceeded by comment marker #
        If ConfigValue.Count > 1 Then ExtractConfigValue = ConfigValue(1) _
            Else ExtractConfigValue = ""
    End Function

    ''' <summary>
    ''' For example, "{locale: 'en-GB', dateformat: 'dd/MM/yyyy'}," has its trailing comma trimmed
    ''' and its braces, quotes, field names, colons and spaces removed. That leaves
    ''' "en-GB,dd/MM/yyyy", which splits into two parts. The replacements are case-sensitive.
    ''' </summary>
    Public Function ExtractLocaleDateFormatValue(Line As String) As LocaleDateFormat
        'extract from a code like {locale: 'x', dateformat: 'y'}, possibly with a trailing comma
        'Replace removes the opening and closing {}, the quotes, colons, spaces and the field names
        Dim LocaleDateFormatValue() As String = Line.TrimEnd(",") _
            .Replace("{", "").Replace("}", "").Replace(Chr(39), "").Replace("locale", "").Replace("dateformat", "").Replace(":", "").Replace(" ", "") _
            .Split(",")
        ' Lines that do not reduce to exactly two parts, such as the array header, return Nothing,
        ' and the caller skips them.
        If LocaleDateFormatValue.Count = 2 Then ExtractLocaleDateFormatValue = New LocaleDateFormat(LocaleDateFormatValue) _
            Else ExtractLocaleDateFormatValue = Nothing
    End Function

    ''' <summary>
    ''' Returns the first existing full path, or "" when nothing is found or an exception occurs.
    ''' IncludeArgument=False skips the command-line step.
    ''' </summary>
    Public Function ConfigFilePath(ConfigFileName As String, Optional IncludeArgument As Boolean = True) As String
        'look for config file - in argument, or in the parent of the program directory's parent
        Dim PathEntry As String

        Try
            Diag.WriteLine("Looking for " & ConfigFileName & "...")
            'Priority 1: Directory specified as command line path, end in / for directory, or \ for Windows - can specify config file name instead
            Diag.WriteLine("Considering argument..")

            ' Index 0 is the executable, so only the first real argument is considered.
            If Environment.GetCommandLineArgs.Count > 1 And IncludeArgument Then
                PathEntry = Environment.GetCommandLineArgs(1)
                Diag.WriteLine("...found: '" & PathEntry & "'. Checking for file or directory (based on file name '" & ConfigFileName & "'...")
                'look for the fileName in case it was specified as a file rather than directory
                If PathEntry.ToUpper.Contains(ConfigFileName.ToUpper) Then
                    Diag.WriteLine("...file. Checking for existance...")
                    If IO.File.Exists(PathEntry) Then
                        Diag.WriteLine("...exists. Using '" & PathEntry & "'")
                        Return PathEntry
                    Else
                        Diag.WriteLine("...not found. Trying '" & WindowsFilePath(PathEntry) & "'...")
                        If IO.File.Exists(WindowsFilePath(PathEntry)) Then
                            Diag.WriteLine("...exists. Using '" & WindowsFilePath(PathEntry) & "'")
                            Return WindowsFilePath(PathEntry)
                        Else
                            Diag.WriteLine("...non-existant")
                        End If
                    End If
                Else
                    'otherwise, append config file name to argument
                    PathEntry = IO.Path.Combine(PathEntry, ConfigFileName)
                    Diag.WriteLine("...directory. Checking for existance of '" & PathEntry & "'...")
                    ' A directory argument such as "/c/tools" becomes "/c/tools\config.sh", and
                    ' WindowsFilePath then turns that into "C:\tools\config.sh".
                    If IO.File.Exists(PathEntry) Then
                        Diag.WriteLine("...exists. Using '" & PathEntry & "'")
                        Return PathEntry
                    Else
                        Diag.WriteLine("...not found. Trying '" & WindowsFilePath(PathEntry) & "'...")
                        If IO.File.Exists(WindowsFilePath(PathEntry)) Then
                            Diag.WriteLine("...exists. Using '" & WindowsFilePath(PathEntry) & "'")
                            Return WindowsFilePath(PathEntry)
                        Else
                            Diag.WriteLine("...non-existant")
                        End If
                    End If
                End If
            Else
                Diag.WriteLine("...not available")
            End If

            'Priority 2: Parent of the program directory's parent
            Dim ParentDir As String = System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName
            Diag.WriteLine("Looking for " & ConfigFileName & " in " & ParentDir)
            If IO.File.Exists(IO.Path.Combine(ParentDir, ConfigFileName)) Then
                Diag.WriteLine("...found")
                Return IO.Path.Combine(ParentDir, ConfigFileName)
            Else
                Diag.WriteLine("...not found")
            End If
        Catch ex As Exception
            ' An exception in the argument step, such as WindowsFilePath on a one-character
            ' argument, also skips the directory search and ends in "".
            Diag.WriteLine("Error locating " & ConfigFileName & ": " & ex.Message)
            Diag.Save("Diag.txt")
        End Try
        Return ""
    End Function

    Public Function WindowsFilePath(UnixFilePath As String) As String
        ' Drops the first character and turns the second into a drive letter: "/c/x/y" gives "C:"
        ' & "/x/y" with slashes flipped, i.e. "C:\x\y". Input shorter than two characters throws.
        Return UnixFilePath.Substring(1, 1).ToUpper & ":" & UnixFilePath.Substring(2, UnixFilePath.Length - 2).Replace("/", "\")
    End Function

    ''' <summary>
    ''' The Add calls fix the order of the routine's steps, and each step's Value array holds the
    ''' arguments its operation reads.
    ''' </summary>
    Public Sub GenerateTemplate()
        'Create a routine XML file for editing
        Dim Template As New Routine
        With Template
            .Add(New Action("Looking for Bayer USB device...", Action.Operation.WaitForUSB, {"VID_1A79"}))
            .Add(New Action("Logging out...", Action.Operation.NavigateLocal, {"/patient/signout.do"}))

            .Add(New Action("Login: Load start page...", Action.Operation.Monitor, {"30000", "3000"}))
            .Add(New Action("Login: Go to login page...", Action.Operation.ClickElement, {"login_link"}))
            .Add(New Action("Login: Username", Action.Operation.InputUserName, {"j_username"}))
            .Add(New Action("Login: Password", Action.Operation.InputPassword, {"j_password"}))
            .Add(New Action("Login: Go", Action.Operation.ClickElement, {"loginButton"}))

            .Add(New Action("Upload: Go to Upload...", Action.Operation.ClickElement, {"upload"}))
            .Add(New Action("Upload: Load plugin...", Action.Operation.Monitor, {"Green", "30000", "20000"}))

            'workaround for connection loss issue on first try
            .Add(New Action("Upload: Begin upload...", Action.Operation.ClickPoint, {"620", "560"}))
            .Add(New Action("Upload: Getting data from pump (will click again)...", Action.Operation.Wait, {"7000"}))
            .Add(New Action("Upload: (Second click)", Action.Operation.ClickPoint, {"620", "560"}))

            .Add(New Action("Upload: Getting data from pump...", Action.Operation.Monitor, {"Green", "150000", "90000"}))
            .Add(New Action("Upload: Sending data to server...", Action.Operation.Monitor, {"Blue", "120000", "50000"}))

            .Add(New Action("Download: Go to Reports...", Action.Operation.NavigateLocal, {"/patient/main/reports.do"}))
            .Add(New Action("Download: Load Reports page...", Action.Operation.Wait, {"2000"}))
            .Add(New Action("Download: Get Data Export (CSV)...", Action.Operation.GetCSV, {" "}))
            .Add(New Action("Finished", Action.Operation.Wait, {"5000"}))
        End With
        ' The template is written as Routine.xml beside the executable.
        Serializer.SerializeToXML(Template, IO.Path.Combine(My.Application.Info.DirectoryPath, "Routine.xml"))
    End Sub

    Public Function TextAfter(SourceText As String, FindText As String) As String
        ' InStr is 1-based and case-insensitive. For "key=value" and "=", i is 4, the substring
        ' starts at index 4 and returns "value".
        Dim i As Integer = InStr(SourceText, FindText, CompareMethod.Text)
        ' When FindText is absent, i is 0 and the source comes back minus its first
        ' FindText.Length-1 characters.
        Return SourceText.Substring(i + FindText.Length - 1, SourceText.Length - (i + FindText.Length - 1))
    End Function

    Public Function TextUpTo(SourceText As String, FindText As String) As String
        Dim i As Integer = InStr(SourceText, FindText, CompareMethod.Text)
        ' For "key=value" and "=", i is 4 and "key" is returned. An absent FindText makes the
        ' length -1, which throws.
        Return SourceText.Substring(0, i - 1)
    End Function

    ''' <summary>
    ''' Returns "" when the file is missing, the locale is absent or reading fails, and logs which
    ''' of these happened.
    ''' </summary>
    Public Function GetLocaleDateFormat(Locale As String) As String
        'initialise result
        Dim rc As String

        'Find the locale-specific date format from dateformats.js in the app directory.
        'Format is (as of Oct 2022): export const localeDateFormats = [ {locale: 'en-US', dateformat: 'MM/dd/yyyy'}, {locale: 'en-GB', dateformat: 'dd/MM/yyyy'}, ... ]
        Dim InputFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "dateformats.js")
        If IO.File.Exists(InputFile) Then
            Try
                Dim SR As New IO.StreamReader(InputFile)
                Dim line As String = SR.ReadLine
                Dim LocaleDateFormat As LocaleDateFormat
                Dim LocaleDateFormats As New List(Of LocaleDateFormat)
                ' Reading stops at the end of the file or at the first blank line, so entries
                ' after a blank line are never loaded.
                Do Until line = ""
                    LocaleDateFormat = ExtractLocaleDateFormatValue(line)
                    If LocaleDateFormat IsNot Nothing Then LocaleDateFormats.Add(LocaleDateFormat)
                    line = SR.ReadLine
                Loop
                SR.Close()

                ' The locale must match exactly and case-sensitively; with duplicate entries, the
                ' first one wins.
                If LocaleDateFormats.Select(Function(x) x.Locale).Contains(Locale) Then
                    Dim DateFormat As String = LocaleDateFormats.Where(Function(x) x.Locale = Locale).First.DateFormat
                    Diag.WriteLine("Dateformat for " & Locale & " found: " & DateFormat)
                    rc = DateFormat
                Else
                    Diag.WriteLine("Timestamp for " & Locale & " not found")
                    rc = ""
                End If

            Catch ex As Exception
                Diag.WriteLine("Error reading timestamp from " & InputFile & " (" & Locale & "). " & ex.Message)
                Diag.Save("Diag.txt")
                rc = ""
            End Try
        Else
            Diag.WriteLine("dateformats.js not found..")
            Diag.Save("Diag.txt")
            rc = ""
        End If

        'return result
        Return rc
    End Function

    Public Sub DiagCookies(Cookies As Net.CookieCollection, Summary As Boolean)
        'Summary=false means list cookies after all changes (i.e. is this cookie collection correct, or has the wrong thing have been selected)
        'Summary=true means list the cookies in a single line NetScape format, as will be needed by the nightscout script to upload data to nightscout
        Dim cookie As Net.Cookie
        Dim CookieString As String = "Cookie: "
        ' In summary mode, cookies a=1 and b=2 produce "Cookie: a=1; b=2; ", logged once after the
        ' loop with the trailing separator kept.
        For Each cookie In Cookies
            If Summary Then
                CookieString = CookieString & cookie.ToString & "; "
            Else
                Diag.WriteLine("Cookie:")
                Diag.WriteLine(cookie.Name & " = " & cookie.Value)
                Diag.WriteLine("Domain: " & cookie.Domain)
                Diag.WriteLine("Path: " & cookie.Path)
                Diag.WriteLine("Port: " & cookie.Port)
                Diag.WriteLine("Secure: " & cookie.Secure)
                Diag.WriteLine("When issued: " & cookie.TimeStamp)
                Diag.WriteLine("Expires: " & cookie.Expires & " (expired? " & cookie.Expired & ")")
                Diag.WriteLine("Don't save: " & cookie.Discard)
                Diag.WriteLine("Comment: " & cookie.Comment)
                ' Each of these properties is guarded separately, so if one fails only its bare
                ' label is logged and the dump goes on.
                Try : Diag.WriteLine("Uri for comments: " & cookie.CommentUri.OriginalString) : Catch ex As Exception : Diag.WriteLine("Uri for comments:") : End Try
                Try : Diag.WriteLine("Version: RFC " & IIf(cookie.Version = 1, "2109", "2965")) : Catch ex As Exception : Diag.WriteLine("Version:") : End Try
                Try : Diag.WriteLine("String: " & cookie.ToString) : Catch ex As Exception : Diag.WriteLine("String: ") : End Try
                Diag.WriteLine("**********************************************************************************************")
            End If
        Next
        If Summary Then Diag.WriteLine(CookieString)
    End Sub

    Public Sub KillOldInstances(Optional LeaveAlive As Integer = 0)
        'More than one (or maybe LeaveAlive if greater than one) instance of the program may be running.  Kill these off, leaving the newest running.
        'This only seems to work the FIRST time an instance is created (subsequently, the processes still remain active since they are waiting on a response from the server).  This would suggest 
        'a problem with another means of checking that only one instance is running, but is ok here...
        Dim RunningProcesses As List(Of Process) = Process.GetProcessesByName(My.Application.Info.AssemblyName).ToList
        ' The process list includes this instance, hence the minus one.
        Diag.WriteLine(Format(RunningProcesses.Count - 1, "0") & " existing instances detected")
        Diag.WriteLine("Killing " & Format(RunningProcesses.Count - 1 - LeaveAlive, "0") & " existing instances")
        ' Newest first, so index 0 and the next LeaveAlive entries survive. With four processes
        ' and LeaveAlive=1, indices 2 and 3 are killed.
        RunningProcesses = RunningProcesses.OrderByDescending(Function(p) p.StartTime).ToList
        For i As Integer = LeaveAlive + 1 To RunningProcesses.Count - 1
            Process.GetProcessById(RunningProcesses(i).Id).Kill()
        Next
    End Sub

    Public Sub Announce(Notes As String)
        ' The file goes into the download directory that GetConfig resolves, and any existing file
        ' there is overwritten.
        Dim SW As New IO.StreamWriter(IO.Path.Combine(My.Settings.DownloadDir, "Announcement.json"), False)
        SW.WriteLine("{")
        ' Notes fills both "value" and "notes".
        SW.WriteLine(Chr(34) & "value" & Chr(34) & ": " & Chr(34) & Notes & Chr(34) & ",")
        SW.WriteLine(Chr(34) & "enteredBy" & Chr(34) & ": " & Chr(34) & "Uploader" & Chr(34) & ",")
        SW.WriteLine(Chr(34) & "eventType" & Chr(34) & ": " & Chr(34) & "Announcement" & Chr(34) & ",")
        SW.WriteLine(Chr(34) & "reason" & Chr(34) & ": " & Chr(34) & "" & Chr(34) & ",")
        SW.WriteLine(Chr(34) & "notes" & Chr(34) & ": " & Chr(34) & Notes & Chr(34) & ",")
        ' The three time fields each read Date.UtcNow separately: minute precision, millisecond
        ' ISO text with Z, and epoch milliseconds from EpochDate.
        SW.WriteLine(Chr(34) & "dateString" & Chr(34) & ": " & Chr(34) & Format(Date.UtcNow, "yyyy-MM-ddTHH:mm") & Chr(34) & ",")
        SW.WriteLine(Chr(34) & "created_at" & Chr(34) & ": " & Chr(34) & Format(Date.UtcNow, "yyyy-MM-ddTHH:mm:ss.fffZ") & Chr(34) & ",")
        SW.WriteLine(Chr(34) & "date" & Chr(34) & ": " & EpochDate(Date.UtcNow) & ",")
        SW.WriteLine(Chr(34) & "isAnnouncement" & Chr(34) & ": true")
        SW.WriteLine("}")
        SW.Close()

    End Sub

    Public Function EpochDate(DateIn As Date) As String
        Dim Origin As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        ' Whole seconds since the UTC epoch, with "000" appended to form milliseconds: ten seconds
        ' past the epoch gives "10000".
        Return CInt(DateIn.Subtract(Origin).TotalSeconds).ToString & "000"
    End Function

End Module

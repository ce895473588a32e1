' Shared helpers for the web pages: they e-mail error reports, check user input, sum DataTable
' columns, wrap long text with <BR> tags and cache a site's valid statistics date range in the
' session. Both sendErrorEmail overloads ask FloodDetection_ShouldSend first, so every mail passes
' through one shared table that allows a given subject and body at most once an hour.
' validateLoginInfo uses Parse_ValidateChar for both the user name and the password. getStatsDates
' writes the session keys statsStartDate, statsEndDate, statsDatesSiteID and statsDatesLoaded.
Imports System.Web
Imports System.Text.RegularExpressions
Imports RalveLia.Config

Namespace SSWeb
Public Class Gen_Functions

    ''' <summary>
    ''' Maps a key, the subject joined to the body's hash code, to the Date after which that message
    ''' may be sent again. Created on first use inside FloodDetection_ShouldSend.
    ''' </summary>
    Private Shared floodHT As Hashtable

    ''' <summary>
    ''' Used only as the SyncLock target guarding floodHT, which every request thread shares.
    ''' </summary>
    Private Shared floodHTLock As Object = ""

    Public Shared Function siteExists(ByVal siteID As Integer) As Boolean
        Dim s_ As Date = HttpContext.Current.Session("statsStartDate")
        Dim e_ As Date = HttpContext.Current.Session("statsEndDate")

    End Function

    ''' <summary>
    ''' Joins the items with chr between them and none before the first, so {1, 2, 3} with "," gives
    ''' "1,2,3". An empty array gives "". A Nothing item adds nothing but still gets its separator.
    ''' </summary>
    Public Shared Function csvMaker(ByVal arr() As Object, ByVal chr As String) As String
        Dim sb As New System.Text.StringBuilder()

        Dim first As Boolean = True

        For Each o As Object In arr
            If first = True Then
                sb.Append(o)
                first = False
            Else
                sb.Append(chr & o)
            End If
        Next

        Return sb.ToString()

    End Function
    ''' <summary>
    ''' Returns True and starts a 60-minute block when the message is new or its block has run out,
    ''' and returns False while a block is running. The key is the subject followed by the body's
    ''' hash code as digits, so two bodies with equal hashes count as the same message.
    ''' </summary>
    Public Shared Function FloodDetection_ShouldSend(ByVal subject As String, ByVal body As String) As Boolean
        ' The check and the update run inside one lock, so two threads sending the same error at
        ' the same moment cannot both get True.
        SyncLock floodHTLock
            If floodHT Is Nothing Then
                floodHT = New Hashtable
            End If
            Dim result = floodHT(subject & body.GetHashCode)
            If result Is Nothing Then
                floodHT(subject & body.GetHashCode) = Date.Now.AddMinutes(60)
                Return True
            Else
                ' Example: a block set at 10:00 runs until 11:00. A call at 10:30 gets False, and
                ' a call at 11:05 gets True and moves the block to 12:05.
                If CType(floodHT(subject & body.GetHashCode), Date) < Date.Now Then
                    floodHT(subject & body.GetHashCode) = Date.Now.AddMinutes(60)
                    Return True
                Else
                    Return False
                End If
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Sends errorUserInfo and errorMessage, joined by a space, to the configured problem address,
    ''' which is used as both sender and recipient.
    ''' </summary>
    Public Shared Sub sendErrorEmail(ByVal subject As String, ByVal errorMessage As String, ByVal errorUserInfo As String)
        Dim cfg As ConfigSettings = AppConfigFile.Settings
        Dim errorBody = errorUserInfo & " " & errorMessage


        ' Because And does not short-circuit, the flood check runs and records its block even when
        ' no address is set. The block is also recorded before the send is tried, so a failed send
        ' still holds back the same message for an hour.
        If cfg.ProblemEmailAddress <> "" And FloodDetection_ShouldSend(subject, errorBody) Then
            Dim msg As New Abderaware.Net.Mime.HtmlMessage(errorBody, errorBody)
            Abderaware.Net.Mime.MessageBase.LicenseKey = "YOUR-LICENSE-KEY"
            Dim oSmtp As New Abderaware.Net.Smtp
            oSmtp.LicenseKey = "YOUR-LICENSE-KEY"
            msg.To = cfg.ProblemEmailAddress
            msg.Subject = subject
            msg.From = cfg.ProblemEmailAddress
            Try
                oSmtp.Connect(cfg.DefaultSMTPServer, 25, 5)
                oSmtp.SendMessage(msg, 10)


            Catch ex As Exception
                ' A send failure is only logged, so callers never see an exception from mailing.
                ' Finally disconnects whether or not the send worked.
                SSWeb.Utility.Log.Trace("Email failed to send to " & msg.To & ": " & subject & ": " & ex.ToString, "SSLog.log", 1, "", -1)
            Finally
                oSmtp.Disconnect()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same sending steps as the overload above, but SendProblemEmails decides whether to send, not
    ''' whether an address is set. The first message part tells readers to enable HTML.
    ''' </summary>
    Public Shared Sub sendErrorEmail(ByVal subject As String, ByVal errorBody As String)
        Dim cfg As ConfigSettings = AppConfigFile.Settings

        ' And evaluates both sides here as well, so the flood block is recorded even when
        ' SendProblemEmails is False.
        If cfg.SendProblemEmails = True And FloodDetection_ShouldSend(subject, errorBody) Then
            Dim msg As New Abderaware.Net.Mime.HtmlMessage("You must enable html emails to see the email properly", errorBody)
            Abderaware.Net.Mime.MessageBase.LicenseKey = "YOUR-LICENSE-KEY"
            Dim oSmtp As New Abderaware.Net.Smtp
            oSmtp.LicenseKey = "YOUR-LICENSE-KEY"
            msg.To = cfg.ProblemEmailAddress
            msg.Subject = subject
            msg.From = cfg.ProblemEmailAddress
            Try
                oSmtp.Connect(cfg.DefaultSMTPServer, 25, 5)
                oSmtp.SendMessage(msg, 10)


            Catch ex As Exception
                SSWeb.Utility.Log.Trace("Email failed to send to " & msg.To & ": " & subject & ": " & ex.ToString, "SSLog.log", 1, "", -1)
            Finally
                oSmtp.Disconnect()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Adds colName across every row through late-bound conversion to Double. An empty table gives
    ''' 0.
    ''' </summary>
    Public Shared Function totalColumns(ByVal dt As DataTable, ByVal colName As String) As Double
        Dim dr As DataRow
        Dim i As Double = 0
        For Each dr In dt.Rows
            i += dr(colName)
        Next
        Return i
    End Function

    ''' <summary>
    ''' Same sum as the DataTable overload, over a row array such as one returned by
    ''' DataTable.Select.
    ''' </summary>
    Public Shared Function totalColumns(ByVal drRow() As DataRow, ByVal colName As String) As Double
        Dim dr As DataRow
        Dim i As Double = 0
        For Each dr In drRow
            i += dr(colName)
        Next
        Return i
    End Function

    Public Shared Function validateEmail(ByVal email As String) As Boolean
        Dim passed As Boolean

        Dim pattern As String
        Dim myRegExOptions As RegexOptions = 0

        pattern = "\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"
        Dim r As New Regex(pattern, myRegExOptions)
        passed = r.IsMatch(email)
        If passed = True Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns False on the first listed punctuation character found and sets retError to "invalid
    ''' characters". When the text passes, retError is left as it was. Letters, digits, spaces,
    ''' hyphens, underscores, periods and commas are not in the list and pass.
    ''' </summary>
    Public Shared Function Parse_ValidateChar(ByVal tmpStr As String, ByRef retError As String) As Boolean
        If tmpStr.IndexOf("~") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("`") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("!") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("@") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("#") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("$") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("%") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("^") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("&") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("*") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("(") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf(")") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("+") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("=") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("{") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("[") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("}") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("]") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf(":") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf(";") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("""") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("'") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("<") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf(">") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("?") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("/") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("\") > -1 Then
            retError = "invalid characters"
            Return False
        ElseIf tmpStr.IndexOf("|") > -1 Then
            retError = "invalid characters"
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Rejects the same characters as Parse_ValidateChar except the single quote, so names such as
    ''' O'Neil pass. It reports no error text.
    ''' </summary>
    Public Shared Function Parse_ValidateName(ByVal tmpStr As String) As Boolean
        If tmpStr.IndexOf("~") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("`") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("!") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("@") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("#") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("$") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("%") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("^") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("&") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("*") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("(") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf(")") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("+") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("=") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("{") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("[") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("}") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("]") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf(":") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf(";") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("""") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("<") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf(">") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("?") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("/") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("\") > -1 Then
            Return False
        ElseIf tmpStr.IndexOf("|") > -1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks run in order: user name empty, user name characters, password empty, password
    ''' characters. The first failure sets retError and stops.
    ''' </summary>
    Public Shared Function validateLoginInfo(ByVal sAction As String, ByVal username As String, _
                                             ByVal pass As String, ByRef retError As String) As Boolean
        If sAction = "Add" Then
            If username = "" Then
                retError = "No user name entered. Please enter a Valid user name."
                Return False
            End If
            Dim validUser As Boolean
            validUser = Parse_ValidateChar(username, retError)
            If validUser = False Then
                ' Replaces the generic text set by Parse_ValidateChar with a message about the
                ' user name.
                retError = "Invalid charaters in your chosen user name. Please use only A-Z, a-z, and 0-9."
                Return False
            End If
            If pass = "" Then
                retError = "No Password entered. Please enter a valid password"
                Return False
            End If
            Dim validPass As Boolean
            validPass = Parse_ValidateChar(pass, retError)
            If validPass = False Then
                retError = "Invalid charaters in your chosen password. Please use only A-Z, a-z, and 0-9."
                Return False
            End If
            Return True
        End If
    End Function


    ''' <summary>
    ''' Because tmpStr is ByRef, the caller's variable is changed as well as returned. If any single
    ''' quote is present, each one is doubled ("O'Brien" becomes "O''Brien") and double quotes are
    ''' left as they are. Only when there is no single quote is each double quote replaced by two
    ''' single quotes.
    ''' </summary>
    Public Shared Function sqlSafe(ByRef tmpStr As String) As String
        If tmpStr.IndexOf("'") > -1 Then
            tmpStr = Replace(tmpStr, "'", "''")
        ElseIf tmpStr.IndexOf("""") > -1 Then
            tmpStr = Replace(tmpStr, """", "''")
        End If
        Return tmpStr
    End Function

    ''' <summary>
    ''' Messages containing "refused" map to an unavailable notice and are not logged. Every other
    ''' exception is logged, and only requests to localhost also get the full exception text after a
    ''' &lt;br&gt;.
    ''' </summary>
    Public Shared Function generateErrorMessage(ByVal ex As Exception) As String
        If ex.Message.IndexOf("refused") > -1 Then
            Return "The service is currently unavailable. Please contact support."
        Else
            Utility.Log.Trace(ex)
            If HttpContext.Current.Request.Url.Host = "localhost" Then
                Return "The service has recorded an error. No data can currently be shown. Please contact support." & "<br>" & ex.ToString
            Else
                Return "The service has recorded an error. No data can currently be shown. Please contact support."
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads the site's start and end dates from valid_dates into the session, reusing the cached
    ''' values when they belong to the same site and are at most one minute old.
    ''' </summary>
    Public Shared Sub getStatsDates(ByVal siteID As Integer)
        Dim sql As String


        If Not HttpContext.Current.Session("statsStartDate") Is Nothing Then
            Dim _statsStartDate As Object = HttpContext.Current.Session("statsStartDate")
            ' The 1900-01-01 value is what the failure path below stores. Seeing it skips the
            ' cache, so the next call retries the query.
            If Not _statsStartDate = New Date(1900, 1, 1) Then
                If Not HttpContext.Current.Session("statsStartDate") = New Date Then
                    If Not HttpContext.Current.Session("statsDatesSiteID") Is Nothing AndAlso
                           Not HttpContext.Current.Session("statsDatesLoaded") Is Nothing Then
                        ' The empty If branch falls through to reload when the cache is older than
                        ' one minute. Otherwise a matching site ID exits early, and a different
                        ' site also reloads.
                        If Date.Now.Subtract(HttpContext.Current.Session("statsDatesLoaded")).TotalMinutes > 1 Then
                        ElseIf HttpContext.Current.Session("statsDatesSiteID") = siteID Then
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        sql = "Select * from valid_dates(" & siteID & ")"

        Dim ds As DataTable
        Dim cSite As ConfigSite = ConfigSite.GetOne(siteID)

        Try
            ' The query timeout is QueryTimeout multiplied by 60,000, so a setting of 2 passes
            ' 120000.
            ds = ServiceCommunication.ExecuteQuery(cSite.GetServer().IP, sql, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

        Catch ex As Exception
            Utility.Log.Trace(ex)
            ' On failure, the load time and site ID are stored with the 1900-01-01 marker dates,
            ' and ds stays Nothing, so the block below is skipped.
            HttpContext.Current.Session("statsDatesLoaded") = Date.Now
            HttpContext.Current.Session("statsDatesSiteID") = siteID
            HttpContext.Current.Session("statsStartDate") = New Date(1900, 1, 1)
            HttpContext.Current.Session("statsEndDate") = New Date(1900, 1, 1)
        End Try

        If Not ds Is Nothing Then
            HttpContext.Current.Session("statsDatesLoaded") = Date.Now
            HttpContext.Current.Session("statsDatesSiteID") = siteID
            ' Only the first row is read, so the query result must have at least one row with
            ' DateStart and DateStop.
            HttpContext.Current.Session("statsStartDate") = ds.Rows(0).Item("DateStart")
            HttpContext.Current.Session("statsEndDate") = ds.Rows(0).Item("DateStop")
        End If
    End Sub

    ''' <summary>
    ''' Inserts &lt;BR&gt; so no piece is longer than len, preferring to break just before a
    ''' separator found in the last tenth of each len-sized window. Any exception returns s
    ''' unchanged.
    ''' </summary>
    Public Shared Function splitString(ByVal s As String, ByVal len As Integer) As String
        Try
            If s.Length > len Then
                Dim otherLen As Integer
                ' Assigning to Integer rounds, so len 20 gives a window of 2 characters, taken
                ' from the end of the first len characters.
                otherLen = (len * 0.1)
                Dim initStr As String = s
                Dim tmpStr As String = Right(Left(initStr, len), otherLen)
                Dim chrArray As New ArrayList
                Dim sb As New System.Text.StringBuilder
                Dim foundSpanOne As Boolean = False

                ' Text that already has line breaks is split at them, each line is wrapped by a
                ' recursive call, and the pieces are joined again with <BR>. Processed pieces are
                ' then removed from initStr. If what is left is shorter than len, the rebuilt text
                ' is returned; otherwise wrapping goes on with that remainder.
                If initStr.IndexOf("<BR>") > -1 Or initStr.IndexOf("<br>") > -1 Then
                    Dim ctr As Integer = 0
                    initStr = initStr.Replace("<BR>", vbLf)
                    initStr = initStr.Replace("<br>", vbLf)
                    Dim splitArray() As String = initStr.Split(CType(vbLf, Char))

                    For Each newS As String In splitArray
                        newS = splitString(newS, len)
                        If ctr = 0 Then
                            sb.Append(newS)
                        Else
                            sb.Append("<BR>" & newS)
                        End If
                        ctr += 1
                        initStr = initStr.Replace(vbLf, "<br>")
                        If initStr.IndexOf("<br>") > -1 Then
                            initStr = initStr.Replace(newS & "<br>", "")
                        Else
                            initStr = initStr.Replace(newS, "")
                        End If
                    Next

                    If initStr.Length < len Then
                        Return sb.ToString
                    End If
                End If

                ' Separators are tried in this list order, not by position, so a "/" in the window
                ' wins over a space that comes later in it.
                chrArray.Add("/")
                chrArray.Add("&")
                chrArray.Add("?")
                chrArray.Add(" ")
                chrArray.Add(":")
                chrArray.Add(";")
                chrArray.Add("-")
                chrArray.Add("=")
                chrArray.Add("_")
                chrArray.Add("(")
                chrArray.Add(")")
                chrArray.Add(".")

                Dim chr As String
                Dim goodChar As Integer
                ' Example: len 20 with "abcdefghijklmnopqr/tuvwxyz" gives the window "/t". "/" is
                ' at index 0, so goodChar = 2 - 0 = 2. The first 18 characters are appended and
                ' initStr becomes "/tuvwxyz", so the break falls just before the separator.
                For Each chr In chrArray
                    If tmpStr.IndexOf(chr) > -1 Then
                        goodChar = tmpStr.IndexOf(chr)
                        goodChar = otherLen - goodChar
                        foundSpanOne = True
                        sb.Append(Left(initStr, len - goodChar))
                        initStr = Mid(initStr, len - (goodChar - 1))
                        Exit For
                    End If
                Next

                ' With no separator in the window, the text is cut at exactly len characters.
                If foundSpanOne = False Then
                    sb.Append(Left(initStr, len))
                    initStr = Mid(initStr, len + 1)
                End If
                ' A remainder longer than len is wrapped recursively. A shorter one is appended
                ' after one <BR>.
                If initStr.Length > len Then
                    Dim newT As String = splitString(initStr, len)
                    sb.Append("<BR>" & newT)
                    Return sb.ToString
                Else
                    sb.Append("<BR>" & initStr)
                    Return sb.ToString
                End If
            Else
                Return s
            End If
        Catch ex As Exception
            Return s
        End Try
    End Function

    ''' <summary>
    ''' Returns the largest number in the comma-separated RowOptionsList, so "10,50,25" gives 50.
    ''' Val reads a leading number and gives 0 for text that has none, so an empty list returns 0.
    ''' </summary>
    Public Shared Function getMaxRowOption() As Integer
        Dim cfg As ConfigSettings
        cfg = AppConfigFile.Settings
        Dim aryRowOptions() As String = Split(cfg.RowOptionsList, ",")
        Dim goodRowOption As Boolean = True
        Dim topRowOption As Integer
        For Each r As String In aryRowOptions
            ' The first entry seeds the maximum, so a list of only negative numbers still returns
            ' its largest value rather than 0.
            If goodRowOption = True Then
                topRowOption = Val(r)
                goodRowOption = False
            Else
                If Val(r) > topRowOption Then
                    topRowOption = Val(r)
                End If
            End If
        Next
        Return topRowOption
    End Function

End Class
End Namespace

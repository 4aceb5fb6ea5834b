Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Starts the site with the project's start command over a copy of src/ with a fresh database:
''' user 1 may open list 12 directly, user 2 list 13 through security group 5, user 3 nothing.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Two folders up from the test binaries; Shell runs with this as its working folder, so the
    ''' relative src/ paths in the constructor resolve against it.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    ''' <summary>
    ''' A fresh random temp folder for each fixture, so each run starts from an empty App_Data and a
    ''' database of its own.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The port here must match the PORT handed to the start command in the constructor.
    ''' </summary>
    Public Const Page As String = "http://127.0.0.1:18080/passwords/shared/default_getscreenwidth.aspx"
    Private ReadOnly Host As Process

    Public Sub New()
        ' App_Data is created empty; sqlite3 then makes App.db there on the first Sql call.
        Shell("mkdir -p " & Folder & "/App_Data && cp -r src/bin src/css src/web.config " & Folder)
        ' The last INSERT grants list 12 to user 1 directly and list 13 to group 5, whose only
        ' member is user 2, so user 3 reaches neither list.
        Sql(File.ReadAllText(Path.Combine(Root, "src/App_Data/schema.sql")) &
            "INSERT INTO UserAccounts VALUES (1), (2), (3); INSERT INTO PasswordLists VALUES (12, 'Servers'), (13, 'Routers');" &
            "INSERT INTO SecurityGroups VALUES (5); INSERT INTO SecurityGroupsMembership VALUES (5, 2);" &
            "INSERT INTO PasswordListsACL VALUES (12, 1, NULL), (13, NULL, 5);")
        ' setsid starts the host in a process group of its own, which lets Dispose stop the start
        ' script and everything it launched at once.
        Host = Process.Start("setsid", "bash -c 'PORT=18080 SITE=" & Folder & " NO_BUILD=1 " & Root & "/start > " & Folder & "/host.log 2>&1'")
        ' Polls for up to about a minute at 500 ms steps. A 302 counts as ready because redirects
        ' are not followed, while error statuses throw WebException and are retried.
        For i As Integer = 1 To 120
            Try
                Request(Page, New CookieContainer())
                Return
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    Public Sub Shell(ByVal Command As String)
        ' The command runs inside double quotes under bash -c, with Root as its working folder.
        Dim Info As New ProcessStartInfo("bash", "-c """ & Command & """") With {.WorkingDirectory = Root, .UseShellExecute = False}
        Process.Start(Info).WaitForExit()
    End Sub

    Public Function Sql(ByVal Statements As String) As String
        ' The statements are fed on standard input, and the text sqlite3 prints is returned in its
        ' default list mode, with '|' between columns.
        Dim Info As New ProcessStartInfo("sqlite3", Folder & "/App_Data/App.db") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim Run As Process = Process.Start(Info)
        Run.StandardInput.Write(Statements)
        ' Closing standard input ends sqlite3's input so it can exit; stdout is read to the end
        ' before WaitForExit so a full pipe can't stall it.
        Run.StandardInput.Close()
        Dim Output As String = Run.StandardOutput.ReadToEnd()
        Run.WaitForExit()
        Return Output
    End Function

    ''' <summary>Returns the status, the Location header and the body; redirects are not followed.</summary>
    Public Shared Function Request(ByVal Url As String, ByVal Cookies As CookieContainer, Optional ByVal Form As String = Nothing) As Tuple(Of Integer, String, String)
        Dim Asked As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        ' Redirects are left to the tests, which check the 302 status and its Location themselves.
        Asked.AllowAutoRedirect = False
        Asked.CookieContainer = Cookies
        If Form IsNot Nothing Then
            Asked.Method = "POST"
            Asked.ContentType = "application/x-www-form-urlencoded"
            Using Writer As New StreamWriter(Asked.GetRequestStream())
                Writer.Write(Form)
            End Using
        End If
        Using Answer As HttpWebResponse = CType(Asked.GetResponse(), HttpWebResponse)
            Using Reader As New StreamReader(Answer.GetResponseStream())
                ' Location is Nothing when the response has no such header.
                Return Tuple.Create(CInt(Answer.StatusCode), Answer.Headers("Location"), Reader.ReadToEnd())
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The negative id signals the whole process group that setsid created in the constructor.
        Process.Start("kill", "-TERM -- -" & Host.Id).WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit shares one Site across this class but builds a new instance for each test, so each test
''' starts with an empty cookie jar and a session of its own.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of Site)

    Private ReadOnly Site As Site
    Private ReadOnly Cookies As New CookieContainer()

    Public Sub New(ByVal Site As Site)
        Me.Site = Site
    End Sub

    Private Function Open(ByVal Query As String, Optional ByVal Form As String = Nothing) As Tuple(Of Integer, String, String)
        Return Site.Request(Site.Page & "?" & Query, Cookies, Form)
    End Function

    <Fact>
    Public Sub UserWithDirectAccessGetsTheListAndTheHeadScript()
        ' SignInUserID becomes the session's UserID through SignInModule before the page runs.
        Dim Answer = Open("FromNavTree=True&SortSeed=0803&SignInUserID=1")
        Assert.Equal(200, Answer.Item1)
        Assert.Contains("<link href=""/css/styles.css"" rel=""stylesheet"" type=""text/css"" />", Answer.Item3)
        Assert.Contains("var PasswordListID = '12" & File.ReadAllText(Path.Combine(Site.Root, "src/ASP/passwords_shared_default_getscreenwidth_aspx.txt")) & "</head>", Answer.Item3)
    End Sub

    <Fact>
    Public Sub UserWithAccessThroughASecurityGroupGetsTheList()
        Dim Answer = Open("FromNavTree=True&SortSeed=0802&SignInUserID=2")
        Assert.Equal(200, Answer.Item1)
        Assert.Contains("var PasswordListID = '13'", Answer.Item3)
    End Sub

    <Fact>
    Public Sub UserWithNoAccessIsRefused()
        Dim Answer = Open("FromNavTree=True&SortSeed=0803&SignInUserID=3")
        Assert.Equal(302, Answer.Item1)
        Assert.Equal("/error/insufficientpermissionsfolder.aspx", Answer.Item2)
    End Sub

    <Fact>
    Public Sub NoSortSeedMeansNoList()
        ' Without a SortSeed, even a user with no access gets a 200 and list 0 instead of a
        ' refusal.
        Dim Answer = Open("FromNavTree=True&SignInUserID=3")
        Assert.Equal(200, Answer.Item1)
        Assert.Contains("var PasswordListID = '0'", Answer.Item3)
    End Sub

    <Fact>
    Public Sub TheListKeptInTheSessionIsLookedUpAgain()
        Open("FromNavTree=True&SortSeed=0803&SignInUserID=1")
        ' The empty query reuses the session cookie, so the list comes from the session and is
        ' checked again for the user now signed in.
        Assert.Contains("var PasswordListID = '12'", Open("").Item3)
        Open("FromNavTree=True&SortSeed=0803&SignInUserID=3")
        Assert.Equal("/error/insufficientpermissionsfolder.aspx", Open("").Item2)
    End Sub

    <Fact>
    Public Sub PostBackSkipsTheLookup()
        ' Sending the page's own __VIEWSTATE back makes the POST a postback.
        Dim ViewState = Regex.Match(Open("FromNavTree=True&SortSeed=0803&SignInUserID=1").Item3, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
        ' This request carries no SignInUserID and a SortSeed for another list, yet the assertion
        ' expects list 12 from the session.
        Dim Answer = Open("FromNavTree=True&SortSeed=0802", "__VIEWSTATE=" & Uri.EscapeDataString(ViewState))
        Assert.Equal(200, Answer.Item1)
        Assert.Contains("var PasswordListID = '12'", Answer.Item3)
    End Sub

    <Fact>
    Public Sub NoSignedInUserIsSentToTheSessionTimeoutPage()
        Dim Answer = Open("FromNavTree=True&SortSeed=0803")
        Assert.Equal(302, Answer.Item1)
        ' HttpUtility.UrlEncode writes its escapes in lowercase, hence %2f.
        Assert.Equal("/error/sessiontimeout.aspx?URL=%2fpasswords%2fshared%2fdefault_getscreenwidth.aspx", Answer.Item2)
    End Sub

    <Fact>
    Public Sub AFailedLookupIsLoggedAndThePageStillRenders()
        ' With SecurityGroups renamed the lookup's SQL fails, and the test expects a DebugInfo row
        ' along with a normal 200.
        Site.Sql("ALTER TABLE SecurityGroups RENAME TO Missing;")
        Try
            Assert.Equal(200, Open("FromNavTree=True&SortSeed=0803&SignInUserID=1").Item1)
            Assert.Contains("|General Error|Error Code = ", Site.Sql("SELECT * FROM DebugInfo;"))
            ' A failure to log is swallowed too.
            Site.Sql("ALTER TABLE DebugInfo RENAME TO Gone;")
            Assert.Equal(200, Open("FromNavTree=True&SortSeed=0803&SignInUserID=1").Item1)
        Finally
            ' Restores both names because later tests share this fixture's database.
            Site.Sql("ALTER TABLE Missing RENAME TO SecurityGroups; ALTER TABLE Gone RENAME TO DebugInfo;")
        End Try
    End Sub

    <Fact>
    Public Sub TheSortSeedKeyRepeatsOverLongerIDs()
        ' The five hex pairs use key positions 0, 1, 2, 3 and then 4 Mod 4 = 0, so the key's first
        ' character is used again.
        Assert.Equal("12345", Passwordstate.Crypto.XORDecryption("9119", "0803020D0C"))
    End Sub
End Class

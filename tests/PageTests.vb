Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Serves the site through start.sh on a port of its own while the tests run.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The server and the tests agree on port 8190 only through this constant and the PORT variable
    ''' set in the constructor, so both must change together.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8190/"
    Private ReadOnly server As Process

    Public Sub New()
        ' The script path is relative to the test process's working directory, the same base that
        ' Open uses for src/obj and the read test uses for README.md.
        Dim start As New ProcessStartInfo("bash", "../../../../start.sh") With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = "8190"
        server = Process.Start(start)
        ' The loop polls up to 240 times, 500 ms apart, so it waits about two minutes. A
        ' WebException means the site is not answering yet, or answered with an error status. If
        ' it never answers, the constructor returns anyway and the first test request fails.
        For i As Integer = 1 To 240
            Try
                WebRequest.Create(Url).GetResponse().Close()
                Exit Sub
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill with no signal option sends SIGTERM to the bash process that runs start.sh. The
        ' second wait returns once that process has exited.
        Process.Start("kill", server.Id.ToString).WaitForExit()
        server.WaitForExit()
    End Sub
End Class

' Drives the page as a browser does, one session a test, each on a new file.
Public Class PageTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' xUnit builds a new PageTests for each test, so every test gets a fresh cookie container and
    ''' its own server session.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' This holds the last response. Post takes the hidden form state from it, and Listed and the
    ''' assertions search it.
    ''' </summary>
    Private page As String = ""

    ''' <summary>
    ''' The fields come in name/value pairs, and with none the request is a plain GET. A postback
    ''' also carries __VIEWSTATE and __EVENTVALIDATION from the previous page. For example, Read(p)
    ''' sends "txtPath=p&amp;btnRead=Read&amp;__VIEWSTATE=…&amp;__EVENTVALIDATION=…&amp;".
    ''' </summary>
    Private Function Post(ByVal ParamArray fields As String()) As String
        Dim request As HttpWebRequest = WebRequest.Create(Site.Url)
        request.CookieContainer = cookies
        If fields.Length > 0 Then
            Dim form As String = ""
            ' The pattern relies on the hidden inputs being rendered with name, id and value in
            ' that order. If they are not, no state is sent and the postback is not accepted as
            ' one.
            For Each field As Match In Regex.Matches(page, "name=""(__VIEWSTATE|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""")
                fields = fields.Concat({field.Groups(1).Value, field.Groups(2).Value}).ToArray
            Next
            For i As Integer = 0 To fields.Length - 1 Step 2
                form &= fields(i) & "=" & Uri.EscapeDataString(fields(i + 1)) & "&"
            Next
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(form)
            End Using
        End If
        Using reader As New StreamReader(request.GetResponse().GetResponseStream())
            page = reader.ReadToEnd()
        End Using
        Return page
    End Function

    Private Function Open() As String
        ' Each test gets its own empty file, named by a new GUID, under src/obj inside the site
        ' tree, because paths outside the site are refused.
        Dim filePath As String = Path.GetFullPath("../../../../src/obj/" & Guid.NewGuid().ToString())
        File.WriteAllText(filePath, "")
        ' A GET comes first so the following post has view state to send back.
        Post()
        Read(filePath)
        Return filePath
    End Function

    Private Function Read(ByVal filePath As String) As String
        Return Post("txtPath", filePath, "btnRead", "Read")
    End Function

    Private Function Modify(ByVal name As String, ByVal value As String) As String
        Return Post("txtName", name, "txtValue", value, "btnModify", "Add or modify")
    End Function

    Private Function Choose(ByVal name As String) As String
        ' Setting __EVENTTARGET imitates the list's own postback when an entry is selected.
        Return Post("__EVENTTARGET", "lstMetadata", "lstMetadata", name)
    End Function

    Private Function Listed(ByVal name As String) As Integer
        ' This counts option elements whose value and text both equal name, so a duplicate entry
        ' gives 2.
        Return Regex.Matches(page, "value=""" & name & """>" & name & "</option>").Count
    End Function

    <Fact>
    Public Sub OpeningThePageLoadsTheSampleAndTheTypes()
        Post()
        Assert.Contains("Sample.txt metadata loaded", page)
        ' Only single-digit option values match here, which picks out the type list. Its order
        ' must follow the enum's declared order.
        Assert.Equal("Data ExternalData SecurityData AlternateData Link PropertyData ObjectID ReparseData SparseDock",
                     String.Join(" ", From type As Match In Regex.Matches(page, "value=""\d"">(\w+)<") Select type.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub ReadListsTheEntriesOfFilesAndFoldersAndRefusesMissingPathsAndPathsOutsideTheSite()
        Dim filePath As String = Open()
        Assert.Contains(Path.GetFileName(filePath) & " metadata loaded", page)
        ' The folder is the file name plus ".d". Modify then writes to the folder, the last path
        ' read, so the file must still list nothing.
        Dim folder As String = Directory.CreateDirectory(filePath & ".d").FullName
        Assert.Contains(Path.GetFileName(folder) & " metadata loaded", Read(folder))
        Modify("author", "Ann")
        Read(filePath)
        Assert.Equal(0, Listed("author"))
        Read(folder)
        Assert.Equal(1, Listed("author"))
        Assert.Contains("File or folder '" & filePath & ".x' not exists!", Read(filePath & ".x"))
        ' README.md exists, but it lies outside the site, so the page reports it as missing.
        Assert.Contains("not exists!", Read(Path.GetFullPath("../../../../README.md")))
    End Sub

    <Fact>
    Public Sub ModifyAddsAndChangesEntriesOnTheFile()
        Dim filePath As String = Open()
        Modify("author", "Ann")
        Assert.Equal(1, Listed("author"))
        Read(filePath)
        Assert.Equal(1, Listed("author"))
        Modify("author", "Bob")
        Assert.Equal(1, Listed("author"))
        Read(filePath)
        Assert.Contains("Bob</textarea>", Choose("author"))
        Assert.Contains("Metadata name can't be empty", Modify("", "x"))
        ' 251 is one more than the 250 given by the stub's MaxMetadataName (255 less the five
        ' characters of "user.").
        Assert.Contains("Metadata name too long", Modify(New String("n"c, 251), "x"))
    End Sub

    <Fact>
    Public Sub ChoosingAnEntryShowsItAndEnablesDelete()
        Dim filePath As String = Open()
        Modify("author", "Ann")
        Read(filePath)
        Assert.Contains("value=""Delete"" disabled", page)
        Choose("author")
        Assert.Contains("value=""author"" name=""txtName""", page)
        ' "3" is the byte size of "Ann". "4" is AlternateData, the fixed Type that every stub item
        ' reports.
        Assert.Contains("value=""3"" readonly", page)
        Assert.Contains("selected=""selected"" value=""4"">AlternateData<", page)
        Assert.Contains("Ann</textarea>", page)
        Assert.DoesNotContain("value=""Delete"" disabled", page)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheEntryFromTheListAndTheFile()
        Dim filePath As String = Open()
        Modify("author", "Ann")
        Read(filePath)
        Choose("author")
        ' Delete acts on the selected list entry, so the selection is posted along with the
        ' button.
        Post("lstMetadata", "author", "btnDelete", "Delete")
        Assert.Equal(0, Listed("author"))
        Read(filePath)
        Assert.Equal(0, Listed("author"))
        ' Adding the name again after the delete must give exactly one entry, not a leftover
        ' duplicate.
        Modify("author", "Ann")
        Assert.Equal(1, Listed("author"))
    End Sub
End Class

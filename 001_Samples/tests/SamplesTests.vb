''' <summary>
''' Serves the example site as the README starts it (001_Samples/start), on port 8090.
''' </summary>
Public Class Site : Implements IDisposable
    Private ReadOnly _server As Process

    Public Sub New()
        ' The path climbs four folders from the test output folder to reach the start script, and
        ' UseShellExecute must be False for the PORT and NO_BUILD variables to reach the child
        ' process.
        Dim start As New ProcessStartInfo("bash", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../start")) With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = "8090"
        start.EnvironmentVariables("NO_BUILD") = "1"
        _server = Process.Start(start)
    End Sub

    ''' <summary>
    ''' Answer to a request, waiting up to a minute for the servers to start.
    ''' </summary>
    Public Function Fetch(ByVal pathAndQuery As String) As String
        ' This allows up to 60 tries, one second apart. A failure with no response, or a 502, is
        ' retried. Any other error, or a failure on try 60, escapes because the When filter is
        ' then false.
        For attempt As Integer = 1 To 60
            Try
                Return New WebClient().DownloadString("http://127.0.0.1:8090/" & pathAndQuery)
            Catch ex As WebException When attempt < 60 AndAlso (ex.Response Is Nothing OrElse CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.BadGateway)
                Threading.Thread.Sleep(1000)
            End Try
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This kills the bash process by id and then waits for it to exit, so the next fixture can
        ' use port 8090 again.
        Process.Start("kill", _server.Id.ToString()).WaitForExit()
        _server.WaitForExit()
    End Sub
End Class

''' <summary>
''' The fixture starts one Site for all tests in this class and disposes it after the last one.
''' </summary>
Public Class SamplesTests : Implements IClassFixture(Of Site)
    Private ReadOnly _site As Site

    Public Sub New(ByVal site As Site)
        _site = site
    End Sub

    Private Function Row(ByVal html As String, ByVal name As String) As String
        ' Reads the table cell after a bold label. If the label is absent, Groups(1).Value is an
        ' empty string.
        Return Regex.Match(html, "<b>" & name & "</b><td>([^<]*)</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub SourceRequestShowsTheCompiledPageAndPlainRequestTheRenderedPage()
        Dim html As String = _site.Fetch("Default.aspx?source=true")
        Dim assembly As String = Row(html, "Page assembly")
        Assert.True(File.Exists(Path.Combine(Row(html, "Compilation folder"), assembly & ".dll")))
        Assert.Contains("<option>" & assembly & ".dll</option>", html)
        Assert.Contains("<li>/Default.aspx</li><li>/Default.aspx.cs</li>", html)
        Assert.Contains("Message.Text = <span style='color:maroon'>&quot;Rendered at &quot;</span>", html)

        html = _site.Fetch("Default.aspx")
        Assert.Contains("<span id=""Message"">Rendered at ", html)
        Assert.DoesNotContain("Compilation folder", html)
    End Sub

    <Fact>
    Public Sub ReportSkipsMergedResultsAndTakesThePreservationFileOfTheRequestedPath()
        Dim html As String = _site.Fetch("Default.aspx?source=true")
        Dim folder As String = Row(html, "Compilation folder")
        ' The report must skip this merged-result file, even though it is not valid XML.
        File.WriteAllText(Path.Combine(folder, "Default.aspx.0000000a_CBMResult.compiled"), "not xml")
        ' *** Several, since the folder is read in no set order
        For Each name As String In {"b", "c", "d", "e"}
            ' These preservation files name another virtual path, so the reported page assembly
            ' must stay the same.
            File.WriteAllText(Path.Combine(folder, "Default.aspx.0000000" & name & ".compiled"),
                "<preserve resultType='3' virtualPath='/other/Default.aspx' hash='0' filehash='0' flags='0' assembly='Other' type='ASP.other'><filedeps/></preserve>")
        Next

        Assert.Equal(Row(html, "Page assembly"), Row(_site.Fetch("Default.aspx?source=true"), "Page assembly"))
    End Sub

    <Fact>
    Public Sub HighlighterColoursKeywordsCommentsAndStringsAndEncodesEveryCharacter()
        ' In "remark", REM is not matched, because \b needs a word boundary after it. The quote
        ' inside the string literal stays in the string match, and the comment stops at vbLf
        ' because "." does not match a newline.
        Dim html As String = New VBHighlighter(New HtmlParser()).Parse("If a < b Then s = ""it's & "" ' Dim <x>" & vbLf & "remark")
        Assert.Equal("<span style='color:blue'>If</span> a &lt; b <span style='color:blue'>Then</span> s = " &
            "<span style='color:maroon'>&quot;it&#39;s &amp; &quot;</span> <span style='color:green'>&#39; Dim &lt;x&gt;</span>" & vbLf & "remark", html)
    End Sub
End Class

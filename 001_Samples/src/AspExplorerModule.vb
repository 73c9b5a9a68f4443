Imports System.Web
Imports System.Web.Hosting
Imports System.Text
Imports System.Web.UI
Imports System.IO
Imports System.Xml
Imports System.Web.Caching

Imports Atlas.SyntaxHighlighting

''' <summary>
''' ASP.NET page view source module.   See documentation
''' in ReadMe.htm for details on how this module works.
''' </summary>
''' <remarks>
''' Uses the preservation information that ASP.NET stores
''' alongside each compiled page. This library will show the 
''' following information for compiled pages:
'''
''' - Virtual paths
''' - Compile hashes
''' - File Dependencies and Hashes
''' - Generated class name
''' - Syntax colored source code
'''
''' Drop into the bin folder of your app to enable the
''' module.
''' 
''' Requires that debug=true is set and the URL must
''' have an explicit '.aspx' on the page URL. To intercept ALL
''' pages you can use a handler mapping to route all requests
''' to ASP.NET. See the ReadMe.htm for details.
''' </remarks>
Public Class AspExplorerModule : Implements IHttpModule


    ''' <summary>
    ''' The HttpApplication instance that is attached to this module.
    ''' </summary>
    ''' <remarks>
    ''' Stored here so the application level event can be unwired.
    ''' </remarks>
    Dim _app As HttpApplication

    Public Sub Dispose() Implements System.Web.IHttpModule.Dispose

    End Sub

    ''' <summary>
    ''' Called when the module is first initialized. Hooks up the PostMapRequestHandler method
    ''' to allow hooking late on the Page class when its created.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Sub Init(ByVal context As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
        If context Is Nothing Then
            Throw New ArgumentNullException("[context] argument")
        End If

        _app = context

        ' *** Hook up request handler event so we intercept the page creation
        AddHandler context.PostMapRequestHandler, AddressOf OnPostMapRequestHandler
    End Sub

    ''' <summary>
    ''' This method checks if we have source=true on the query string of a local request
    ''' If we do, it attaches to the Page.PreRenderComplete event and overrides
    ''' the page renderer with a custom render mehtod
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnPostMapRequestHandler(ByVal source As Object, ByVal e As EventArgs)
        Dim handler As IHttpHandler = _app.Context.Handler

        Dim thePage As Page = TryCast(handler, Page)

        ' *** The real work is done in the HookUpPage method
        If Not thePage Is Nothing And IsSourceRequest() And _app.Request.IsLocal Then
            HookUpPage(thePage)
        End If
    End Sub

    Private Function IsSourceRequest() As Boolean
        Return String.Equals(_app.Request.QueryString.Item("source"), "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Hooks the pages' PreRenderComplete Event handler.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1012:AbstractTypesShouldNotHaveConstructors")> _
    Public Sub HookUpPage(ByVal thePage As Page)
        AddHandler thePage.PreRenderComplete, AddressOf Me.PreRenderComplete
    End Sub

    ''' <summary>
    ''' After all processing is done on the page (should also work for User controls) 
    ''' it passes the RenderSource method as the new render method to handle the page
    ''' rendering. Look for the page parameter at the end of the querystring.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs)
        ' *** Cast the sender back to a page
        Dim thePage As Page
        thePage = CType(sender, Page)

        thePage.SetRenderMethodDelegate(New RenderMethod(AddressOf Me.RenderSource))
    End Sub


    ''' <summary>
    ''' Custom render method that writes out the source code of the page
    ''' </summary>
    ''' <param name="output">Standard ASP.NET Output writer to write to</param>
    ''' <param name="container">Control or page to write out.</param>
    ''' <remarks>Calls the GetWebPageInfo() method and renders it out.</remarks>
    Private Sub RenderSource(ByVal output As System.Web.UI.HtmlTextWriter, ByVal container As System.Web.UI.Control)
        ' *** Cast control to a page type.
        Dim thePage As Page
        thePage = CType(container, Page)

        Dim pageData As String
        pageData = GetWebPageInfo(thePage)
        output.Write(pageData)
    End Sub

    ''' <summary>
    ''' Retrieves the source code for the specified page control and returns
    ''' it as a string to the caller.
    ''' </summary>
    ''' <param name="thePage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetWebPageInfo(ByVal thePage As Page) As String
        ' *** Get preservation info
        Dim pageData As PreservationInfo = GetPreservationInfo(thePage.Request)
        If pageData Is Nothing Then
            Return "<div>No preservation information for this page</div>"
        End If

        ' *** Format the data into an HTML string
        Dim sb As New StringBuilder("<div>")


        sb.Append("<table cellpadding=2 cellspacing=2 style='font-family:verdana;font-size:8pt'>")
        sb.AppendFormat("<tr><td bgcolor=lightyellow><b>Compilation folder</b><td>{0}</td></tr>", HttpRuntime.CodegenDir)
        sb.AppendFormat("<tr><td bgcolor=lightyellow><b>AppDomain ID</b><td>{0}</td></tr>", HttpRuntime.AppDomainId)
        sb.AppendFormat("<tr><td bgcolor=lightyellow><b>Page assembly</b><td>{0}</td></tr>", pageData.AssemblyName)
        sb.AppendFormat("<tr><td bgcolor=lightyellow><b>Page hash</b><td>{0}</td></tr>", pageData.Hash)
        sb.AppendFormat("<tr><td bgcolor=lightyellow><b>Dependency hash</b><td>{0}</td></tr>", pageData.FileHash)
        sb.Append("</table>")

        sb.Append("<table cellpadding=2 cellspacing=2 style='font-family:verdana;font-size:8pt'><tr>")
        sb.Append("<td valign=top><h3>File Dependencies</h3><ul>")
        Dim fileDep As String
        For Each fileDep In pageData.FileDeps
            sb.AppendFormat("<li>{0}</li>", fileDep)
        Next
        sb.Append("</ul></td>")

        sb.Append("<td valign=top><h3>Source Files</h3><ul>")
        Dim i As Integer
        For i = 0 To pageData.SourceFiles.Length - 1
            Dim sourcefile As String
            sourcefile = pageData.SourceFiles(i)
            If Not String.IsNullOrEmpty(sourcefile) Then
                sb.AppendFormat("<li><a href='#Source{0}'>{1}</a></li>", i, Path.GetFileName(sourcefile))
            End If
        Next
        sb.Append("</ul></td>")

        sb.Append("<td valign=top><h3>Loaded assemblies</h3><select>")
        For Each a As System.Reflection.Assembly In System.AppDomain.CurrentDomain.GetAssemblies
            sb.AppendFormat("<option>{0}</option>", Path.GetFileName(a.Location))
        Next
        sb.Append("</select></td>")

        sb.Append("</tr></table>")

        ' *** Display the source code for the files in the assembly 
        Dim oParser As New Atlas.SyntaxHighlighting.HtmlParser()
        Dim highlighter As New Atlas.SyntaxHighlighting.VBHighlighter(oParser)
        For i = 0 To pageData.SourceFiles.Length - 1
            Dim sourcefile = pageData.SourceFiles(i)

            If Not String.IsNullOrEmpty(sourcefile) Then
                sb.Append("<hr />")
                sb.AppendFormat("<h2 id='Source{0}'>{1}</h2>", i, Path.GetFileName(sourcefile))
                sb.AppendFormat("<pre >{0}</pre>", highlighter.Parse(ReadSource(sourcefile)))
            End If
        Next

        sb.Append("</div>")

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Finds the preservation information of the requested page
    ''' </summary>
    ''' <returns>PreservationInfo instance with dependency and source file information</returns>
    ''' <remarks>Searches the compilation folder for the .compiled files that
    ''' belong to the page name and picks the one whose virtual path matches the request.
    ''' <seealso>Class AspExplorerModule</seealso>
    ''' </remarks>
    Private Function GetPreservationInfo(ByVal request As HttpRequest) As PreservationInfo
        ' *** Get the page name 
        Dim page As String = request.Url.Segments(request.Url.Segments.Length - 1)

        ' *** Use the directory to find a list of files that match the name
        Dim match As String = String.Format("{0}.*.compiled", page)
        Dim files As String() = Directory.GetFiles(HttpRuntime.CodegenDir, match)

        Dim pi As PreservationInfo = Nothing
        For Each file As String In files
            If file.Contains("_CBMResult") Then
                ' *** Skip precompile merged files
                Continue For
            End If

            pi = New PreservationInfo(file)
            If String.Equals(pi.VirtualPath, request.Url.LocalPath, StringComparison.OrdinalIgnoreCase) Then
                Exit For
            End If
        Next

        ' *** Without a matching virtual path the last one read is returned
        Return pi
    End Function

    ''' <summary>
    ''' Raw source code reader
    ''' </summary>
    ''' <param name="file">File to read into memory</param>
    ''' <returns>Actual file string</returns>
    Private Function ReadSource(ByVal file As String) As String
        Dim reader As New StreamReader(file)
        Dim source As String = reader.ReadToEnd()
        reader.Close()
        Return source
    End Function
End Class


#Region "PreservationInfo Class"

''' <summary>
''' Extracts preservation information as XML from
''' a compiled ASP.NET page. 
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1815:OverrideEqualsAndOperatorEqualsOnValueTypes")> _
Public Class PreservationInfo
    Private _file As String
    Private node As XmlNode

    Public Sub New(ByVal file As String)
        _file = file
        Load()
    End Sub

    Private Sub Load()
        ' *** Create a document doc and load it.
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.Load(_file)

        ' *** The preserve node is the root node
        node = doc.DocumentElement

        If node Is Nothing Or Not String.Equals(node.Name, "preserve") Then
            Return
        End If

        Dim attributeValue As String
        attributeValue = node.Attributes("resultType").Value
        Integer.TryParse(attributeValue, ResultType)


        Me.VirtualPath = node.Attributes("virtualPath").Value
        Me.Hash = node.Attributes("hash").Value
        Me.FileHash = node.Attributes("filehash").Value

        attributeValue = node.Attributes("flags").Value
        ' *** Retrieve the Hex digit as string
        Integer.TryParse(attributeValue, System.Globalization.NumberStyles.HexNumber, Nothing, Me.Flags)
        Me.AssemblyName = node.Attributes("assembly").Value
        Me.TypeName = node.Attributes("type").Value

        ' *** Load up the dependencies 
        Dim depNodes As XmlNodeList = node.SelectNodes("filedeps/filedep")
        Me.FileDeps = Array.CreateInstance(GetType(String), depNodes.Count)

        Dim index As Integer

        For index = 0 To depNodes.Count - 1
            Me.FileDeps(index) = depNodes.Item(index).Attributes("name").Value
        Next

        ' *** Find any items that match the source files
        Dim match As String = String.Format("{0}.*", Me.AssemblyName)
        Dim files As String() = Directory.GetFiles(HttpRuntime.CodegenDir, match)
        Me.SourceFiles = Array.CreateInstance(GetType(String), files.Length)

        Dim info As FileInfo
        For index = 0 To files.Length - 1
            info = New FileInfo(files(index))
            If info.Extension = ".vb" Or info.Extension = ".cs" Then
                Me.SourceFiles(index) = files(index)
            End If
        Next
    End Sub


    ''' <summary>
    ''' The result code of the preserved compilation. These values
    ''' represent a code enumeration that indicate the type of class
    ''' result that is associated with the values preserved in this instance.
    ''' </summary>
    Public ResultType As Integer

    ''' <summary>
    ''' The path of the file in our web application
    ''' </summary>
    Public VirtualPath As String

    Public Hash As String
    Public FileHash As String
    Public Flags As Int64
    ''' <summary>
    ''' The ID of the assembly name used for the generated class.
    ''' This value should be the same for all partial classes
    ''' used in a single aspx page.
    ''' </summary>
    Public AssemblyName As String
    Public TypeName As String

    Public FileDeps As String()

    Public SourceFiles As String()

End Class

#End Region

' Stand-in for what Microsoft's ASP.NET does and Mono's does not: once a page is compiled and
' mapped to its handler, writes its preservation file <page>.<hash>.compiled into
' HttpRuntime.CodegenDir and copies Mono's kept sources <assembly>_<n>.cs there as <assembly>.<n>.cs.
Public Class PreservationModule : Implements IHttpModule

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
        AddHandler context.PostMapRequestHandler, Sub(sender, e) Preserve(context.Context)
    End Sub

    Private Sub Preserve(ByVal context As HttpContext)
        Dim page As Page = TryCast(context.Handler, Page)
        If page Is Nothing Then Return

        Dim virtualPath As String = context.Request.FilePath
        Dim deps As New List(Of String) From {virtualPath}
        deps.AddRange(BuildManager.GetVirtualPathDependencies(virtualPath).Cast(Of String)())
        Dim hash As String = HashOf({virtualPath}, context)
        Dim target As String = Path.Combine(HttpRuntime.CodegenDir, VirtualPathUtility.GetFileName(virtualPath) & "." & hash & ".compiled")
        If File.Exists(target) Then Return

        Dim assembly As String = page.GetType().Assembly.GetName().Name
        For Each source As String In Directory.GetFiles(HttpRuntime.CodegenDir, assembly & "_*.*")
            File.Copy(source, Path.Combine(HttpRuntime.CodegenDir, assembly & "." & Path.GetFileName(source).Substring(assembly.Length + 1)), True)
        Next

        Dim preserve = <preserve resultType="3" virtualPath=<%= virtualPath %> hash=<%= hash %> filehash=<%= HashOf(deps, context) %>
                           flags="0" assembly=<%= assembly %> type=<%= page.GetType().FullName %>>
                           <filedeps><%= From d In deps Select <filedep name=<%= d %>/> %></filedeps>
                       </preserve>
        preserve.Save(target)
    End Sub

    ''' <summary>
    ''' Hash of the contents of the files at these virtual paths.
    ''' </summary>
    Private Shared Function HashOf(ByVal virtualPaths As IEnumerable(Of String), ByVal context As HttpContext) As String
        Dim bytes As Byte() = virtualPaths.SelectMany(Function(p) File.ReadAllBytes(context.Server.MapPath(p))).ToArray()
        Return Hex(BitConverter.ToInt32(SHA1.Create().ComputeHash(bytes), 0)).ToLower()
    End Function
End Class

' Stands in for the web server: Debian's xsp4 does not start here, so this program hosts
' ASP.NET in-process, asks it for Default.aspx once and prints the page's HTML.
Imports System.IO
Imports System.Web
Imports System.Web.Hosting

Public Class ExampleHost
    Inherits MarshalByRefObject

    Public Function GetPage(ByVal page As String) As String
        Dim writer As New StringWriter()
        HttpRuntime.ProcessRequest(New SimpleWorkerRequest(page, "", writer))
        Return writer.ToString()
    End Function

    Public Shared Sub Main()
        Dim site As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        ' The control saves its images under LocalImageDirectory, relative to the current directory.
        Directory.SetCurrentDirectory(site)
        Directory.CreateDirectory("images")
        Dim host As ExampleHost = CType(ApplicationHost.CreateApplicationHost(GetType(ExampleHost), "/", site), ExampleHost)
        Console.WriteLine(host.GetPage("Default.aspx"))
    End Sub
End Class

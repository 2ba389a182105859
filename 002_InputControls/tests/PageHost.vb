Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

''' <summary>
''' A page built in code: the scenario that the test hands in adds the controls to its form, as a
''' page's markup would, and reports what the test checks into the rendered page.
''' </summary>
Public Class ScenarioPage
    Inherits Page
    Implements IRequiresSessionState

    Friend Shared Scenario As Action(Of ScenarioPage)

    Public ReadOnly Form As New HtmlForm()

    Public Sub New()
        EnableEventValidation = False
    End Sub

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        ' As for a page compiled from its .aspx file.
        AppRelativeVirtualPath = Request.AppRelativeCurrentExecutionFilePath
        Form.ID = "form1"
        Controls.Add(Form)
        Scenario(Me)
        MyBase.OnInit(e)
    End Sub

    ''' <summary>Writes "[name=value]" into the page, for the test to read.</summary>
    Public Sub Report(ByVal name As String, ByVal value As Object)
        Form.Controls.Add(New LiteralControl("[" & name & "=" & Convert.ToString(value) & "]"))
    End Sub
End Class

''' <summary>
''' Runs ASP.NET in process, in an application domain of its own over a temporary folder, and
''' serves ScenarioPage for each request.
''' </summary>
Public Class PageHost
    Inherits MarshalByRefObject

    Private Shared ReadOnly hosts As New Dictionary(Of String, PageHost)
    Private Shared ReadOnly gate As New Object

    Public Function Process(ByVal scenario As Action(Of ScenarioPage), ByVal page As String, ByVal query As String) As String
        ScenarioPage.Scenario = scenario
        Using writer As New StringWriter()
            HttpRuntime.ProcessRequest(New SimpleWorkerRequest(page, query, writer))
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Serves one request for the page that scenario builds; a query that names __EVENTTARGET is a
    ''' postback whose posted values are the query's. Every .aspx page is served this way, by an
    ''' application under appPath.
    ''' </summary>
    Public Shared Function Render(ByVal scenario As Action(Of ScenarioPage), Optional ByVal query As String = "", Optional ByVal page As String = "scenario.aspx", Optional ByVal appPath As String = "/app") As String
        SyncLock gate
            If Not hosts.ContainsKey(appPath) Then
                Dim appDir As String = Path.Combine(Path.GetTempPath(), "inputcontrols-tests-" & Diagnostics.Process.GetCurrentProcess().Id & appPath.Replace("/", "-"))
                Directory.CreateDirectory(Path.Combine(appDir, "bin"))
                For Each dll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
                    File.Copy(dll, Path.Combine(appDir, "bin", Path.GetFileName(dll)), True)
                Next
                File.WriteAllText(Path.Combine(appDir, "web.config"),
                    "<configuration><system.web>" &
                    "<globalization culture=""en-US"" uiCulture=""en-US""/>" &
                    "<pages enableEventValidation=""false"" enableViewStateMac=""false""/>" &
                    "<httpHandlers><add verb=""*"" path=""*.aspx"" type=""InputControls.Tests.ScenarioPage, InputControls.Tests""/></httpHandlers>" &
                    "</system.web></configuration>")
                hosts(appPath) = CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), appPath, appDir), PageHost)
            End If
            Return hosts(appPath).Process(scenario, page, query)
        End SyncLock
    End Function
End Class

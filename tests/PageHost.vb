''' <summary>
''' Serves a page holding a SeatingControl through ASP.NET itself: an application host over a
''' temporary app folder whose bin holds these assemblies and whose web.config maps test.page to
''' TestPage. Each request first hands the control to a setup, as a page's code would set it.
''' </summary>
Public Class PageHost
    Inherits MarshalByRefObject

    Private Shared ReadOnly Host As New Lazy(Of PageHost)(AddressOf CreateHost)

    Private Shared Function CreateHost() As PageHost
        Dim appDir As String = Path.Combine(Path.GetTempPath(), "braraTor-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(appDir, "bin"))
        For Each dll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            File.Copy(dll, Path.Combine(appDir, "bin", Path.GetFileName(dll)))
        Next
        File.WriteAllText(Path.Combine(appDir, "web.config"), "<configuration><system.web><httpHandlers>" &
            "<add verb=""*"" path=""test.page"" type=""braraTor.Tests.TestPage, braraTor.Tests""/></httpHandlers></system.web></configuration>")
        Return CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", appDir), PageHost)
    End Function

    ''' <summary>Renders the page; with form data it is a POST of that data back to the page.</summary>
    Public Shared Function Render(ByVal setup As Action(Of SeatingControl), Optional ByVal form As String = Nothing) As String
        Return Host.Value.Process(setup, form)
    End Function

    Public Function Process(ByVal setup As Action(Of SeatingControl), ByVal form As String) As String
        SyncLock GetType(TestPage)
            TestPage.Setup = setup
            Dim output As New StringWriter
            Dim request As New PageRequest(form, output)
            HttpRuntime.ProcessRequest(request)
            request.Done.WaitOne()
            Return output.ToString()
        End SyncLock
    End Function

    Private Class PageRequest
        Inherits SimpleWorkerRequest
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Private ReadOnly body As Byte()

        Public Sub New(ByVal form As String, ByVal output As TextWriter)
            MyBase.New("test.page", "", output)
            If form IsNot Nothing Then body = Text.Encoding.UTF8.GetBytes(form)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(body Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If body IsNot Nothing AndAlso index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If body IsNot Nothing AndAlso index = HeaderContentLength Then Return body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class
End Class

''' <summary>A page with one form that holds the control and a label that shows SelectedSeatsString after a postback.</summary>
Public Class TestPage
    Inherits Page
    Public Shared Setup As Action(Of SeatingControl)
    Private ReadOnly seating As New SeatingControl With {.ID = "Seating"}
    Private ReadOnly selected As New Label With {.ID = "Selected"}

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        Dim form As New HtmlForm With {.ID = "form1"}
        Controls.Add(form)
        form.Controls.Add(seating)
        form.Controls.Add(selected)
        Setup(seating)
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If IsPostBack Then selected.Text = seating.SelectedSeatsString
    End Sub
End Class

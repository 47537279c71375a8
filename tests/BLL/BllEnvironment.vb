Imports System.Net
Imports System.Runtime.CompilerServices
Imports VelriRen.MyobLiveIntegration.BLL
Imports VelriRenPsa

Namespace BLL
    ''' <summary>
    ''' Base of the BLL's tests: the config folder (XDG_CONFIG_HOME) in a temp folder, a MYOB library and
    ''' the PSA stand-in serving PsaData.json on a free loopback port, for each test.
    ''' </summary>
    Public MustInherit Class BllEnvironment
        Implements IDisposable
        Protected ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory().FullName
        Friend ReadOnly Library As New MyobTestLibrary()
        Protected ReadOnly PsaSite As String
        Private ReadOnly _server As New PsaServer()
        Private ReadOnly _previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

        Protected Sub New()
            ' Helper appends "\Cyvorix\..." to this folder, so its files land in Folder.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "cfg")).FullName)
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            _server.Start(port, PsaData())
            PsaSite = "http://127.0.0.1:" & port
        End Sub

        Private Shared Function PsaData(<CallerFilePath> Optional source As String = "") As String
            Return IO.Path.Combine(IO.Path.GetDirectoryName(source), "..", "PSA", "PsaData.json")
        End Function

        ' A file in Helper's config folder, e.g. "testhost.config".
        Protected Function ConfigFile(name As String) As String
            Return IO.Path.Combine(Folder, "cfg\Cyvorix\" & name)
        End Function

        ' A profile that reaches both stand-ins.
        Protected Function Settings(Optional myobPassword As String = "secret") As Configuration
            Return New Configuration With {.VelriRenSite = PsaSite, .VelriRenCompanyID = "acme", .VelriRenUserName = "ann", .VelriRenPassword = "pw1",
                .LibraryServer = "localhost", .SelectedCompanyID = Library.FileId.ToString(), .AccountRightLiveCompanyFileId = Library.FileId.ToString(),
                .MyobCompanyFilePath = "Clearwater.myox", .CompanyName = "Clearwater", .MyobLiveUsername = "Administrator", .MyobLivePassword = myobPassword}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _server.Stop()
            Library.Dispose()
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _previous)
            IO.Directory.Delete(Folder, True)
        End Sub
    End Class
End Namespace

Imports MYOB.AccountRight.SDK.Contracts
Imports VelriRen.MyobLiveIntegration.MYOBLive
Imports VelriRen.MyobLiveIntegration.MYOBLive.Entities

''' <summary>A MYOB library folder in a temp folder with one company file, served through MYOB_LIBRARY_PATH.</summary>
Friend NotInheritable Class MyobTestLibrary
    Implements IDisposable

    ''' <summary>
    ''' Builds a MYOB library on construction: it makes a FileId folder under a unique temp folder,
    ''' points MYOB_LIBRARY_PATH at the parent folder and writes the CompanyFile resource. Write
    ''' adds one JSON file per resource, and CompanyFile, LibraryFile and Repository build
    ''' connection objects that match this file id and the stored login. Dispose restores the
    ''' earlier variable and deletes the whole folder, so each instance must be disposed. The
    ''' variable is process-wide, so a second live instance would redirect the first.
    ''' </summary>
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "myoblib-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly FileId As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Read while the fields are initialised, before the constructor overwrites the variable. If it
    ''' was Nothing, restoring it in Dispose removes the variable.
    ''' </summary>
    Private ReadOnly _previous As String = Environment.GetEnvironmentVariable("MYOB_LIBRARY_PATH")

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, FileId.ToString()))
        Environment.SetEnvironmentVariable("MYOB_LIBRARY_PATH", Folder)
        ' The stored password secret is the one that CompanyFile's default and the successful
        ' connection case use.
        Write("CompanyFile", "{'Name':'Clearwater','LibraryPath':'Clearwater.myox','SerialNumber':'612345678901','Username':'Administrator','Password':'secret'}")
    End Sub

    ''' <summary>Writes a resource file; single quotes in the JSON stand for double quotes.</summary>
    Public Sub Write(resource As String, json As String)
        IO.File.WriteAllText(IO.Path.Combine(Folder, FileId.ToString(), resource & ".json"), json.Replace("'"c, """"c))
    End Sub

    Public Function CompanyFile(Optional password As String = "secret") As MyobCompanyFile
        Return New MyobCompanyFile With {.Scheme = "http", .LibraryServer = "localhost", .LibraryServerPort = 8080,
            .MyobUsername = "Administrator", .MyobPassword = password, .AccountRightLiveCompanyFileId = FileId}
    End Function

    Public Function LibraryFile(Optional id As Guid? = Nothing) As CompanyFile
        ' With no id given, the file points at FileId; any other id names a folder that was never
        ' created.
        Return New CompanyFile With {.Id = If(id, FileId), .Name = "Clearwater"}
    End Function

    Public Function Repository() As MyobNetRepository
        ' Uses the default password and FileId, so the repository only works while this folder and
        ' variable are in place.
        Return New MyobNetRepository(New MyobNetConnectionService().GetConnectionProperties(CompanyFile(), LibraryFile(), Nothing))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MYOB_LIBRARY_PATH", _previous)
        ' The recursive delete also removes every resource file that Write added.
        IO.Directory.Delete(Folder, True)
    End Sub
End Class

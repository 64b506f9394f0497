Imports System.IO.Compression

' What the tests share: the folder of the exe under test (its log, eTDS2012.exe.config and database
' lie there, as in an installation), and the folder the update server stand-in serves.
Module Fixture
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Repo As String = Path.GetFullPath(Path.Combine(Folder, "..", "..", "..", ".."))
    Public ReadOnly Www As String = Path.Combine(Repo, "stubs", "www")
    Public Const ServerUrl As String = "http://127.0.0.1:8712/"
    Private ReadOnly LogFile As String = Path.Combine(Folder, "Temp", "eTDS2021SyncService.txt")

    Public Function Log() As String
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile), "")
    End Function

    Public Sub ClearLog()
        File.Delete(LogFile)
    End Sub

    ' A new database at live update 2600, made from src/Schema.sql through the service's own executequery.
    Public Sub NewDatabase()
        Dim database As String = Path.Combine(Folder, "eTDS2012.db")
        File.WriteAllText(Path.Combine(Folder, "eTDS2012.exe.config"), "<configuration><connectionStrings><add name=""eTDS2012"" connectionString=""Provider=SQLOLEDB;Data Source=" & database & ";Initial Catalog=eTDS2012"" /></connectionStrings></configuration>")
        If ClsFileDetail.conn IsNot Nothing Then ClsFileDetail.conn.Close()
        ClsFileDetail.conn = Nothing
        File.Delete(database)
        ClsFileDetail.executequery(File.ReadAllText(Path.Combine(Repo, "src", "Schema.sql")))
        ClsFileDetail.executequery("INSERT INTO BaseVersion VALUES('2600')")
        ClsFileDetail.executequery("INSERT INTO etdsLiveUpdate VALUES(2600, 'Base version', GETDATE())")
    End Sub

    ' Publishes version on the update server, with a copy of the exe under test as its service pack.
    Public Sub Publish(version As String)
        Dim zipName As String = "eTDS2020ServicePack_Version" & version & ".zip"
        Directory.CreateDirectory(Www)
        File.Delete(Path.Combine(Www, zipName))
        Using zip As ZipArchive = ZipFile.Open(Path.Combine(Www, zipName), ZipArchiveMode.Create)
            zip.CreateEntryFromFile(Path.Combine(Folder, "eTDS2021SyncService.exe"), "eTDS_ServicePack.exe")
        End Using
        File.WriteAllText(Path.Combine(Www, "VerDetails.txt"), "{""ETDS"":{""Version"":""" & version & """,""Files"":[{""Filename"":""" & ServerUrl & zipName & """,""ModifiedDate"":""2026-12-01T00:00:00Z""}]}}")
    End Sub
End Module

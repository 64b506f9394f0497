Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Exercises ClsFileDetail's file-update helpers one at a time: installing a gzip-compressed
''' download, comparing file lists, listing a folder, and the string and file utilities. PublishFile
''' prepares each download by writing the compressed file under Www and clearing FileUpdate. It
''' returns the server's sfileInfo for that file, with both dates set to Modified. Tests that touch
''' disk make their own folder under Folder and delete it at the end.
''' </summary>
Public Class FileDetailTests
    Private ReadOnly Modified As New DateTime(2026, 11, 30, 10, 15, 0)

    ' Publishes text gzip-compressed on the update server as 2601/_bin/<serverName>.
    Private Function PublishFile(serverName As String, text As String) As ClsFileDetail.sfileInfo
        Directory.CreateDirectory(Path.Combine(Www, "2601", "_bin"))
        Using gzip As New GZipStream(File.Create(Path.Combine(Www, "2601", "_bin", serverName)), CompressionMode.Compress)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            gzip.Write(bytes, 0, bytes.Length)
        End Using
        Dim downloads As String = Path.Combine(Folder, "FileUpdate")
        If Directory.Exists(downloads) Then Directory.Delete(downloads, True)
        ' The dates travel as DateTime tick counts written as text. The first download test
        ' expects the installed file's last write time to be set from them.
        Return New ClsFileDetail.sfileInfo With {.filePath = "\bin", .CreatedDate = Modified.Ticks.ToString(), .UpdatedDate = Modified.Ticks.ToString()}
    End Function

    <Fact>
    Public Sub DownloadedProgramFileReplacesTheInstalledOne()
        Dim application As String = Path.Combine(Folder, "app")
        Directory.CreateDirectory(Path.Combine(application, "bin"))
        Dim fileDetail As ClsFileDetail.sfileInfo = PublishFile("eTDSReports~dll", "new reports")

        ' The server copy uses ~ in place of the dot and is stored gzip-compressed. The assertions
        ' expect it decompressed and installed under the given local name, in the bin folder named
        ' by filePath.
        ClsFileDetail.DownloadFileAndCopyOverwrite(ServerUrl & "2601/bin/eTDSReports~dll", application, Path.Combine(Folder, "FileUpdate"), "eTDSReports.dll", fileDetail, "2601")

        Dim installed As String = Path.Combine(application, "bin", "eTDSReports.dll")
        Assert.Equal("new reports", File.ReadAllText(installed))
        Assert.Equal(Modified, File.GetLastWriteTime(installed))
        Directory.Delete(application, True)
    End Sub

    <Fact>
    Public Sub DownloadedBaseVersionFileUpdatesTheDatabase()
        NewDatabase()
        Dim fileDetail As ClsFileDetail.sfileInfo = PublishFile("base2012etdsver~txt", "2600;Base version" & vbCrLf & "2601;Form 27Q fixes")

        ' Installing base2012etdsver.txt also loads its version lines into the database, so
        ' afterwards the newest live update is 2601 rather than 2600.
        ClsFileDetail.DownloadFileAndCopyOverwrite(ServerUrl & "2601/bin/base2012etdsver~txt", Folder, Path.Combine(Folder, "FileUpdate"), "base2012etdsver.txt", fileDetail, "2601")

        Assert.Contains("2601;Form 27Q fixes", File.ReadAllText(Path.Combine(SyncService.ApplicationPath, "base2012etdsver.txt")))
        Assert.Equal("2601", ClsFileDetail.executeScaler("SELECT MAX(LiveUpdateNo) FROM etdsLiveUpdate"))
    End Sub

    <Fact>
    Public Sub DifferencesKeepOnlyChangedAndNewFiles()
        Dim local As New ClsFileDetail.ListOfAllFiles
        local.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "eTDS2012.exe", .CreatedDate = "1", .UpdatedDate = "2", .Size = 10})
        local.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "eTDSReports.dll", .CreatedDate = "1", .UpdatedDate = "2", .Size = 10})
        local.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "etdsliveupdate.xml", .CreatedDate = "1", .UpdatedDate = "2", .Size = 10})
        Dim server As New ClsFileDetail.ListOfAllFiles
        server.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "eTDS2012.exe", .filePath = "\bin", .CreatedDate = "1", .UpdatedDate = "2", .Size = 10})
        server.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "eTDSReports.dll", .filePath = "\bin", .CreatedDate = "1", .UpdatedDate = "3", .Size = 10})
        server.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "eTDSForms.dll", .filePath = "\bin", .CreatedDate = "1", .UpdatedDate = "2", .Size = 10})
        server.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "etdsliveupdate.xml", .filePath = "", .CreatedDate = "5", .UpdatedDate = "5", .Size = 1})
        server.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "etdsliveupdateserver.xml", .filePath = "", .CreatedDate = "5", .UpdatedDate = "5", .Size = 1})
        server.sFileList.Add(New ClsFileDetail.sfileInfo With {.Name = "base2012etdsver.txt", .filePath = "\bin\Debug", .CreatedDate = "5", .UpdatedDate = "5", .Size = 1})

        ' Traced: eTDS2012.exe matches on every field and is dropped. eTDSReports.dll differs in
        ' UpdatedDate (3 against 2) and eTDSForms.dll is missing locally, so both are kept. Both
        ' liveupdate xml files are dropped, though one differs and one is new. base2012etdsver.txt
        ' is kept, with its path changed from \bin\Debug to \bin. The order follows the server
        ' list.
        Dim differences As List(Of ClsFileDetail.sfileInfo) = ClsFileDetail.GetDiffernces(server, local).sFileList

        Assert.Equal({"eTDSReports.dll", "eTDSForms.dll", "base2012etdsver.txt"}, differences.Select(Function(f) f.Name))
        Assert.Equal("\bin", differences.Last().filePath)
    End Sub

    <Fact>
    Public Sub FileListTakesFilesInsideAndOutsideBin()
        Dim application As String = Path.Combine(Folder, "listed")
        Directory.CreateDirectory(Path.Combine(application, "bin", "Debug"))
        File.WriteAllText(Path.Combine(application, "bin", "Debug", "eTDSReports.dll"), "reports")
        File.WriteAllText(Path.Combine(application, "readme.txt"), "readme")

        ' Main lists files in the folder and its subfolders. filePath is the folder relative to
        ' the root with a leading separator, and is empty for files in the root.
        Dim files As List(Of ClsFileDetail.sfileInfo) = New ClsFileDetail().Main(application).sFileList

        Assert.Equal({"eTDSReports.dll", "readme.txt"}, files.Select(Function(f) f.Name).OrderBy(Function(n) n))
        Assert.Equal("", files.Single(Function(f) f.Name = "readme.txt").filePath)
        Dim separator As Char = Path.DirectorySeparatorChar
        Assert.Equal(separator & "bin" & separator & "Debug", files.Single(Function(f) f.Name = "eTDSReports.dll").filePath)
        Directory.Delete(application, True)
    End Sub

    <Fact>
    Public Sub UnZipGivesTheTextBack()
        Dim text As Byte() = Encoding.Unicode.GetBytes("Data Source=eTDS;Initial Catalog=eTDS2012")
        Dim packed As New MemoryStream()
        ' UnZip expects a 4-byte length of the uncompressed bytes ahead of the gzip data, all
        ' Base64-encoded; here the 41 characters in UTF-16 give 82. leaveOpen keeps the
        ' MemoryStream usable after the GZipStream is disposed, since disposing is what writes the
        ' final compressed block.
        packed.Write(BitConverter.GetBytes(text.Length), 0, 4)
        Using gzip As New GZipStream(packed, CompressionMode.Compress, True)
            gzip.Write(text, 0, text.Length)
        End Using

        Assert.Equal("Data Source=eTDS;Initial Catalog=eTDS2012", ClsFileDetail.UnZip(Convert.ToBase64String(packed.ToArray())))
    End Sub

    <Fact>
    Public Sub EncryptedConnectionStringDecryptsToItself()
        Dim connection As String = "Provider=SQLOLEDB;Data Source=eTDS2012.db"

        Assert.Equal(connection, ClsFileDetail.DecryptString(ClsFileDetail.EncryptString(connection)))
        Assert.Equal("Initial Catalog=eTDS2012", ClsFileDetail.EncryptString("Initial Catalog=eTDS2012"))
    End Sub

    <Fact>
    Public Sub FileHeldOpenIsInUse()
        Dim held As String = Path.Combine(Folder, "held.txt")
        File.WriteAllText(held, "held")
        ' FileShare.None denies any other open while this handle lives, so IsFileInUse sees the
        ' file as busy until the Using block closes it.
        Using File.Open(held, FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.True(ClsFileDetail.IsFileInUse(held))
        End Using
        Assert.False(ClsFileDetail.IsFileInUse(held))
    End Sub
End Class

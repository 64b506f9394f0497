Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Compares a server file listing with a local one, downloads the files that differ, unpacks them
''' and copies them into the application folder with the server's timestamps. Version lines from a
''' base-version file are written into a live-update table. Main builds a listing from a folder
''' tree, and GetDiffernces keeps the server entries that don't match. DownloadFileAndCopyOverwrite
''' stages each file under LocalDownloadPath\CurrentVersion and passes it to
''' ExtractFileAndReplaceActualFile, while DownloadFileOverwrite fetches a package that
''' ExtractFileAndStartVersion unzips. All database work goes through the shared conn, which
''' open_connect builds lazily and which executequery and executeScaler open and close around every
''' single command.
''' </summary>
Public Class ClsFileDetail
#Region "Connection"
    ''' <summary>
    ''' Filled from the config file by open_connect or UpdateVersionDetailsInDB, and overridden with
    ''' a Jet file path on client installs.
    ''' </summary>
    Public Shared connectionString As String = ""
    ''' <summary>
    ''' One connection shared by every caller; it is created only while Nothing, except that
    ''' UpdateVersionDetailsInDB always replaces it.
    ''' </summary>
    Public Shared conn As OleDbConnection
    Public Shared cmd As OleDbCommand
    Public Shared ConnectionFile As String
    ''Purpose : Database connection
#End Region
    ''' <summary>
    ''' CreatedDate and UpdatedDate hold DateTime tick counts as decimal strings, so GetDiffernces
    ''' compares them as exact text and ExtractFileAndReplaceActualFile parses them back with CLng;
    ''' filePath is the folder relative to the scanned root, without a trailing backslash.
    ''' </summary>
    Public Class sfileInfo
        Public Property filePath As String
        Public Property fileName As String
        Public Property Name As String
        Public Property CreatedDate As String
        Public Property UpdatedDate As String
        Public Property Size As Long
    End Class
    Public Class ListOfAllFiles
        Public Property sFileList As New List(Of sfileInfo)
    End Class

    ''' <summary>
    ''' A server entry is returned unless a local entry has the same Name (case-sensitive) and
    ''' identical created ticks, updated ticks and Size. FindIndex is used only to run the lambda:
    ''' it writes the captured localcode flag and returns it, so the search stops at the first
    ''' match. Example: the server has a.dll with updated ticks 200 and the local a.dll has 199, so
    ''' localcode stays False and a.dll is returned. If strListLocal is empty the lambda never runs,
    ''' so every server entry is returned, including the two live-update XML files.
    ''' </summary>
    Public Shared Function GetDiffernces(ByVal strListServer As ListOfAllFiles, ByVal strListLocal As ListOfAllFiles) As ListOfAllFiles
        Dim diffListCodes As New ListOfAllFiles
        Try
            For Each serverItem In strListServer.sFileList
                Dim localcode As Boolean = False
                strListLocal.sFileList.FindIndex(
                    Function(e)
                        ' This changes the server list's own item, so callers later see "\bin" as
                        ' this file's filePath.
                        If serverItem.Name.ToLower = "base2012etdsver.txt" Then
                            serverItem.filePath = "\bin"
                        End If
                        ' Both live-update XML files count as matched, so they are never reported
                        ' when the local list has any entries.
                        If serverItem.Name.ToLower = "etdsliveupdate.xml" Then
                            'Server Upgrade File
                            localcode = True
                        End If
                        If serverItem.Name.ToLower = "etdsliveupdateserver.xml" Then
                            'Server Upgrade File
                            localcode = True
                        End If
                        If e.Name = serverItem.Name And Not localcode = True Then
                            If e.CreatedDate = serverItem.CreatedDate And e.UpdatedDate = serverItem.UpdatedDate And e.Size = serverItem.Size Then
                                localcode = True
                            Else
                                localcode = False
                            End If
                        End If
                        Return localcode
                    End Function)
                If localcode = False Then
                    diffListCodes.sFileList.Add(serverItem)
                End If
            Next
        Catch ex As Exception
            ' On an exception, the entries collected so far are still returned.
            eTDS2021SyncService.WriteToFile("[Error: 202108] " & ex.Message)
        End Try
        Return diffListCodes
    End Function
    Sub New()

    End Sub
    ''' <summary>
    ''' Lists every file under MainPath recursively. Example with MainPath "C:\App":
    ''' "C:\App\bin\x\a.dll" gets filePath "\bin\x", because everything before "\bin\" is dropped;
    ''' "C:\App\data\b.txt" gets "\data". The two live-update XML files lose MainPath and then
    ''' "\bin", so "C:\App\bin\etdsliveupdate.xml" gets "". All Replace and Contains calls here are
    ''' case-sensitive.
    ''' </summary>
    Public Function Main(ByVal MainPath As String) As ListOfAllFiles
        Dim fileList As New ListOfAllFiles
        Try
            Dim sFilearrays As String() = System.IO.Directory.GetFiles(MainPath, "*.*", IO.SearchOption.AllDirectories)

            For Each strFileNameWithPath As String In sFilearrays
                Dim fInfo As New sfileInfo
                ' If the file vanished after enumeration, an empty entry (no name, Size 0) is
                ' still added below.
                If System.IO.File.Exists(strFileNameWithPath) Then
                    fInfo.fileName = strFileNameWithPath
                    fInfo.Name = System.IO.Path.GetFileName(strFileNameWithPath)
                    Dim fullNameWithPath = System.IO.Path.GetDirectoryName(strFileNameWithPath) & "\"
                    If fInfo.Name.ToLower = "etdsliveupdate.xml" Or fInfo.Name.ToLower = "etdsliveupdateserver.xml" Then
                        fInfo.filePath = fullNameWithPath.Replace(MainPath, "").TrimEnd("\")
                        fInfo.filePath = fInfo.filePath.Replace("\bin", "").TrimEnd("\")
                    Else
                        fInfo.filePath = If(fullNameWithPath.Contains("\bin\"), fullNameWithPath.Substring(fullNameWithPath.IndexOf("\bin\")), fullNameWithPath.Replace(MainPath, "")).TrimEnd("\")
                    End If

                    ' Ticks of local times, matching what GetDiffernces compares against the other
                    ' listing.
                    fInfo.CreatedDate = Convert.ToString(System.IO.File.GetCreationTime(strFileNameWithPath).Ticks())
                    fInfo.UpdatedDate = Convert.ToString(System.IO.File.GetLastWriteTime(strFileNameWithPath).Ticks())
                    fInfo.Size = New System.IO.FileInfo(strFileNameWithPath).Length
                End If
                fileList.sFileList.Add(fInfo)
            Next
        Catch ex As Exception
            ' A missing or unreadable MainPath makes GetFiles throw, so an empty list is returned.
            eTDS2021SyncService.WriteToFile("[Error: 202109] " & ex.Message)
        End Try
        Return fileList
    End Function
    ''' <summary>
    ''' Reports in use when an exclusive read/write open fails for any reason, so a missing file or
    ''' denied access also returns True.
    ''' </summary>
    Public Shared Function IsFileInUse(sFile As String) As Boolean
        Try
            Using fs As New System.IO.FileStream(sFile, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                fs.Close()
            End Using
        Catch ex As Exception
            Return True
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Downloads a package whose local name is the URL's last segment into LocalDownloadPath and
    ''' then hands it to ExtractFileAndStartVersion. It tries three downloaders in turn, each
    ''' catching the previous one's failure: the chunked DownloadFileAsync, WebClient, then
    ''' My.Computer.Network. A failed delete of the old copy is ignored, so the Else branch then
    ''' extracts the file already on disk.
    ''' </summary>
    Public Shared Sub DownloadFileOverwrite(ByVal UrlAddress As String, ByVal eTDSApplicationPath As String, ByVal LocalDownloadPath As String, ByVal sActualFileName As String, ByVal CurrentVersion As String)
        Try
            ServicePointManager.Expect100Continue = True
            ' These ServicePointManager settings are process-wide and affect every later request,
            ' not just this one.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11
            If eTDS2021SyncService.ApplicationPath.ToLower.Contains("_client") Then
                ' Client installs, detected by "_client" in the application path, fetch the client
                ' package variant of the URL.
                UrlAddress = UrlAddress.Replace("eTDS2020ServicePack_Version", "eTDS2020ServicePack_Client_Version")
            End If
            Dim newFileName As String = IO.Path.GetFileName(UrlAddress)
            Dim actualFileName As String = IO.Path.Combine(LocalDownloadPath, newFileName)
            If IO.File.Exists(actualFileName) Then
                Try
                    IO.File.Delete(actualFileName)
                Catch ex As Exception
                End Try
            End If

            If (Not IO.File.Exists(actualFileName)) Then
                Dim isDownloaded As Boolean = False
                If IO.Directory.Exists(IO.Path.GetDirectoryName(actualFileName)) = False Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(actualFileName))
                End If

                Try
                    ' Blocks the calling thread until all chunks finish; any chunk failure drops
                    ' through to the WebClient attempt.
                    DownloadFileAsync(UrlAddress, actualFileName, 4).GetAwaiter().GetResult()
                    isDownloaded = True
                Catch ex As Exception
                    Try
                        Dim Client As New WebClient
                        Client.DownloadFile(UrlAddress, actualFileName)
                        isDownloaded = True
                    Catch exm As Exception
                        Try
                            My.Computer.Network.DownloadFile(UrlAddress, actualFileName, False, 10)
                            isDownloaded = True
                        Catch exm1 As Exception
                            isDownloaded = False
                            eTDS2021SyncService.WriteToFile("[Error: 202110] " & exm1.Message)
                        End Try
                    End Try
                End Try
                ' Extraction runs only after one of the three downloaders succeeded.
                If (isDownloaded = True) Then
                    ExtractFileAndStartVersion(actualFileName, eTDSApplicationPath, LocalDownloadPath, sActualFileName, CurrentVersion)
                End If
            Else
                ExtractFileAndStartVersion(actualFileName, eTDSApplicationPath, LocalDownloadPath, sActualFileName, CurrentVersion)
            End If

        Catch ex As Exception
            eTDS2021SyncService.WriteToFile("[Error: 202111] " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stages one changed file at LocalDownloadPath\CurrentVersion + filePath + URL file name, then
    ''' installs it via ExtractFileAndReplaceActualFile. Example: "D:\dl", "V5", "\bin\x" and a URL
    ''' ending "/bin/x/a~dll.gz" give "D:\dl\V5\bin\x\a~dll.gz". An already staged file is reused
    ''' without downloading. The fallback order here is My.Computer.Network then WebClient, with no
    ''' chunked attempt.
    ''' </summary>
    Public Shared Sub DownloadFileAndCopyOverwrite(ByVal UrlAddress As String, ByVal eTDSApplicationPath As String, ByVal LocalDownloadPath As String, ByVal sActualFileName As String, ByVal fileDetail As sfileInfo, ByVal CurrentVersion As String)
        Try
            ' Server folders named bin are requested as _bin, matching case-insensitively.
            UrlAddress = System.Text.RegularExpressions.Regex.Replace(UrlAddress, "/bin/", "/_bin/", RegexOptions.IgnoreCase)
            Dim actualFileName As String = IO.Path.Combine(LocalDownloadPath & "\" & CurrentVersion & fileDetail.filePath & "\" & IO.Path.GetFileName(UrlAddress))
            If (Not IO.File.Exists(actualFileName)) Then
                Dim isDownloaded As Boolean = False
                If IO.Directory.Exists(IO.Path.GetDirectoryName(actualFileName)) = False Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(actualFileName))
                End If
                Try
                    My.Computer.Network.DownloadFile(UrlAddress, actualFileName, False, 10)
                    isDownloaded = True
                Catch ex As Exception
                    Try
                        Dim Client As New WebClient
                        Client.DownloadFile(UrlAddress, actualFileName)
                        isDownloaded = True
                    Catch exm As Exception
                        eTDS2021SyncService.WriteToFile("[Error: 202110] " & exm.Message)
                        isDownloaded = False
                    End Try
                End Try
                If (isDownloaded = True) Then
                    ExtractFileAndReplaceActualFile(actualFileName, eTDSApplicationPath, LocalDownloadPath, sActualFileName, fileDetail, CurrentVersion)
                End If
            Else
                ExtractFileAndReplaceActualFile(actualFileName, eTDSApplicationPath, LocalDownloadPath, sActualFileName, fileDetail, CurrentVersion)
            End If

        Catch ex As Exception
            eTDS2021SyncService.WriteToFile("[Error: 202111] " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' destinationFolder is actually a file path: the staged name without its last extension, with
    ''' "~" turned into ".", so "a~dll.gz" becomes "a.dll". Non-zip targets are GZip-decompressed
    ''' into it. Zip targets are instead copied into the matching binZip2 folder with "~zip"
    ''' removed. The result then goes into the application folder with the server's timestamps,
    ''' except the base-version file, which goes to the application root and feeds
    ''' UpdateVersionDetailsInDB.
    ''' </summary>
    Public Shared Sub ExtractFileAndReplaceActualFile(ByVal DownLoadedFileName As String, ByVal eTDSApplicationPath As String, ByVal LocalDownloadPath As String, ByVal sActualFileName As String, ByVal fileDetail As sfileInfo, ByVal CurrentVersion As String)
        Try
            Dim downloadedFile As New System.IO.FileInfo(DownLoadedFileName)
            Dim actualFilePath As String = downloadedFile.FullName
            Dim destinationFolder As String = System.IO.Path.GetDirectoryName(actualFilePath) & "\" & System.IO.Path.GetFileNameWithoutExtension(downloadedFile.FullName).Replace("~", ".")
            If System.IO.Path.GetExtension(sActualFileName) <> ".zip" Then
                Using OriginalFileStream As System.IO.FileStream = downloadedFile.OpenRead()
                    Using DecompressedFileStream As System.IO.FileStream = System.IO.File.Create(destinationFolder)
                        Using Decompressor As New System.IO.Compression.GZipStream(OriginalFileStream, System.IO.Compression.CompressionMode.Decompress)
                            Decompressor.CopyTo(DecompressedFileStream)
                        End Using
                    End Using
                End Using
            ElseIf System.IO.Path.GetExtension(sActualFileName) = ".zip" Then
                System.IO.File.Copy(downloadedFile.FullName.Replace("~zip", ""), System.IO.Path.GetDirectoryName(downloadedFile.FullName).Replace("binZip", "binZip2") & "\\" & downloadedFile.Name.Replace("~zip", ""), True)
            End If
            ' Every occurrence of the version text is removed from the target name before it is
            ' used in the destination path and in the base-version check.
            sActualFileName = sActualFileName.Replace(CurrentVersion, "")
            ' A tick string that CLng cannot parse throws to the outer handler, so nothing is
            ' copied.
            Dim ctime As New DateTime(CLng(fileDetail.CreatedDate))
            Dim utime As New DateTime(CLng(fileDetail.UpdatedDate))
            Try
                ' The path stamped here is the downloaded name with each "~" turned into "." and
                ' ".zip" removed; failures are only logged and don't stop the copy.
                If (downloadedFile.FullName.Replace("~", ".").Replace(".zip", "") <> "") Then
                    IO.File.SetCreationTime(downloadedFile.FullName.Replace("~", ".").Replace(".zip", ""), ctime)
                    IO.File.SetLastWriteTime(downloadedFile.FullName.Replace("~", ".").Replace(".zip", ""), utime)
                End If
            Catch ex As Exception
                eTDS2021SyncService.WriteToFile("[Error: 202113] " & ex.Message)
            End Try
            If sActualFileName.ToLower <> "base2012etdsver.txt" Then
                Dim sDestinationpath As String = ""
                Try
                    ' Strips "\bin\debug" in any case and collapses doubled segments. Example:
                    ' "C:\App\bin\Debug" becomes "C:\App", so running from a build folder still
                    ' targets the application root.
                    eTDSApplicationPath = System.Text.RegularExpressions.Regex.Replace(eTDSApplicationPath, "\\bin\\debug", "", RegexOptions.IgnoreCase)
                    eTDSApplicationPath = eTDSApplicationPath.Replace("\bin\bin\", "\bin\")
                    eTDSApplicationPath = eTDSApplicationPath.Replace("\Debug\Debug\", "\Debug\")
                Catch exz As Exception
                    eTDS2021SyncService.WriteToFile("[Error: 202115] " & exz.Message)
                End Try
                Try
                    ' Path.Combine with a single argument returns it as built. Example: "C:\App",
                    ' "\bin\x" and "a.dll" give "C:\App\bin\x\a.dll".
                    sDestinationpath = IO.Path.Combine(eTDSApplicationPath & "\" & fileDetail.filePath.TrimEnd("\") & "\" & sActualFileName)
                    sDestinationpath = sDestinationpath.Replace("\\", "\").Replace("\bin\bin\", "\bin\").Replace("\Debug\Debug\", "\Debug\")
                    eTDS2021SyncService.WriteToFile("[Coping File] " & sDestinationpath)
                    IO.File.Copy(destinationFolder, sDestinationpath, True)
                Catch ex As Exception
                    eTDS2021SyncService.WriteToFile("[Error: 202112] " & ex.Message)
                    ' Used when the first copy fails, for example when the target is locked: the
                    ' name gets "_N" before its extension. For "a.dll" the directory part is
                    ' empty, so the result is "\a_N.dll", and the doubled backslash is collapsed
                    ' below. If this copy also fails, the outer handler logs it and the timestamps
                    ' are skipped.
                    Dim AppendStr As String = IO.Path.GetDirectoryName(sActualFileName) & "\" & IO.Path.GetFileNameWithoutExtension(sActualFileName) & "_N" & IO.Path.GetExtension(sActualFileName)
                    sDestinationpath = eTDSApplicationPath & "\" & fileDetail.filePath.TrimEnd("\") & "\" & AppendStr
                    sDestinationpath = sDestinationpath.Replace("\\", "\").Replace("\\", "\").Replace("\bin\bin\", "\bin\").Replace("\Debug\Debug\", "\Debug\")
                    eTDS2021SyncService.WriteToFile("[Coping File with N] " & sDestinationpath)
                    IO.File.Copy(destinationFolder, sDestinationpath, True)
                End Try
                Try
                    ' Stamps whichever destination path was written last, so the files look
                    ' identical to GetDiffernces on the next comparison.
                    If (sDestinationpath <> "") Then
                        IO.File.SetCreationTime(sDestinationpath, ctime)
                        IO.File.SetLastWriteTime(sDestinationpath, utime)
                    End If
                Catch ex As Exception
                    eTDS2021SyncService.WriteToFile("[Error: 202113] " & ex.Message)
                End Try
            Else
                eTDS2021SyncService.WriteToFile("[Updating Baseversion] ")
                ' Goes to the application root regardless of filePath, under the decompressed
                ' staging name.
                Dim sDestinationpath As String = IO.Path.Combine(eTDS2021SyncService.ApplicationPath & "\" & IO.Path.GetFileName(destinationFolder))
                IO.File.Copy(destinationFolder, sDestinationpath, True)
                IO.File.SetCreationTime(destinationFolder, ctime)
                IO.File.SetLastWriteTime(destinationFolder, utime)
                IO.File.SetCreationTime(sDestinationpath, ctime)
                IO.File.SetLastWriteTime(sDestinationpath, utime)
                ' The staged copy, not the installed one, is read for the version lines.
                UpdateVersionDetailsInDB(destinationFolder)
            End If
        Catch ex As Exception
            eTDS2021SyncService.WriteToFile("[Error: 202114] " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Expects Base64 text whose first 4 bytes are the uncompressed length in platform byte order,
    ''' followed by GZip data that decodes as UTF-16. Example: a length of 10 gives a 10-byte
    ''' buffer, which is 5 characters.
    ''' </summary>
    Public Shared Function UnZip(ByVal compressedText As String) As String
        ' convert string into array of bytes
        Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
        Using memoryStream As New MemoryStream()
            Dim dataLength As Integer = BitConverter.ToInt32(gZipBuffer, 0)
            memoryStream.Write(gZipBuffer, 4, gZipBuffer.Length - 4)

            Dim buffer = New Byte(dataLength - 1) {}

            memoryStream.Position = 0
            Using gZipStream = New GZipStream(memoryStream, CompressionMode.Decompress)
                gZipStream.Read(buffer, 0, buffer.Length)
            End Using

            Return Encoding.Unicode.GetString(buffer, 0, buffer.Length)
        End Using
    End Function
    ''' <summary>
    ''' Acts only when the target name ends in ".zip" (any case); other files are left as
    ''' downloaded. It extracts into a folder named after the download without its extension, with
    ''' "~" turned into ".". If that folder already exists, it returns at once and the existing
    ''' contents are kept.
    ''' </summary>
    Public Shared Sub ExtractFileAndStartVersion(ByVal DownLoadedFileName As String, ByVal eTDSApplicationPath As String, ByVal LocalDownloadPath As String, ByVal sActualFileName As String, ByVal CurrentVersion As String)
        Try
            Dim downloadedFile As New System.IO.FileInfo(DownLoadedFileName)
            Dim actualFilePath As String = downloadedFile.FullName
            Dim destinationFolder As String = System.IO.Path.GetDirectoryName(actualFilePath) & "\" & System.IO.Path.GetFileNameWithoutExtension(downloadedFile.FullName).Replace("~", ".")

            If System.IO.Path.GetExtension(sActualFileName).ToLower = ".zip" Then
                If IO.Directory.Exists(destinationFolder) Then
                    Exit Sub
                End If
                ZipFile.ExtractToDirectory(actualFilePath, destinationFolder)
            End If
        Catch ex As Exception
            eTDS2021SyncService.WriteToFile("[Error: 202114] " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads "number;description" lines and inserts each one whose number is greater than the
    ''' current maximum LiveUpdateNo. It returns True only after the whole file is read; any failure
    ''' is logged and gives False. The connection string comes from the second attribute of the
    ''' first entry under connectionStrings in eTDS2012.exe.config, which sits beside the running
    ''' assembly. On client installs it is replaced with a local Jet database path.
    ''' </summary>
    Public Shared Function UpdateVersionDetailsInDB(ByVal strVersionFileName As String) As Boolean

        Try

            Dim ConfigFilePath As String = System.IO.Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath) & "\eTDS2012.exe.config"
            Try
                If System.IO.File.Exists(ConfigFilePath) Then
                    Dim xDoc As New Xml.XmlDocument
                    xDoc.Load(ConfigFilePath)
                    connectionString = xDoc.GetElementsByTagName("connectionStrings").Item(0).FirstChild.Attributes(1).InnerText
                    xDoc.GetElementsByTagName("connectionStrings").Item(0).FirstChild.Attributes(1).InnerText = EncryptString(connectionString)
                    connectionString = DecryptString(connectionString).Trim
                Else
                    eTDS2021SyncService.WriteToFile("[Error: 202117A] Connection not established.")
                End If
                If eTDS2021SyncService.ApplicationPath.ToLower.Contains("_client") Then
                    connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & eTDS2021SyncService.ApplicationPath & "\ValrelixeData\eTDS2012_Client.mdb;Jet OLEDB:Database Password=<DB_PASSWORD>;"
                End If
                ' Replaces the shared connection even when one exists, so later commands use this
                ' string.
                conn = New OleDbConnection(connectionString)
                Dim objStreamReader As IO.StreamReader
                objStreamReader = My.Computer.FileSystem.OpenTextFileReader(strVersionFileName)
                Using objStreamReader
                Dim strFile As String = ""
                Do
                    strFile = objStreamReader.ReadLine
                    Dim strArr As String()
                    strArr = Split(strFile, ";")
                    Dim MaxPatchId As String = ""
                    MaxPatchId = executeScaler("SELECT max(LiveUpdateNo) From etdsLiveUpdate").Trim
                    ' Non-numeric values, including an empty table's maximum, count as 0. A line
                    ' without ";" whose number beats the maximum throws on strArr(1), which skips
                    ' the remaining lines and returns False.
                    If CheckNumericValue(strArr(0)) > CheckNumericValue(MaxPatchId.Trim) Then
                        executequery("INSERT INTO etdsLiveUpdate(LiveUpdateNo,Description,DateOfLiveUpdate) VALUES('" & CheckNumericValue(strArr(0)) & "','" & strArr(1).Trim.Replace("'", "''") & "', GETDATE())")
                    End If
                Loop Until strFile Is Nothing
                objStreamReader.Close()
                End Using
                Return True
            Catch ex As Exception
                eTDS2021SyncService.WriteToFile("[Error: 202116] " & ex.Message)
            End Try
            If connectionString.Trim = "" Then
                eTDS2021SyncService.WriteToFile("[Error: 202117B] Connection not established.")
            End If
        Catch exm As Exception
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Opens the shared connection, runs one non-query and always closes it in Finally; returns
    ''' False and logs on failure. CommandTimeout is in seconds.
    ''' </summary>
    Public Shared Function executequery(ByVal str As String) As Boolean
        Dim bln As Boolean = False
        Try
            open_connect()
            cmd = New OleDbCommand(str, conn)
            cmd.CommandTimeout = 16000
            cmd.ExecuteNonQuery()
            bln = True
        Catch ex As Exception
            bln = False
            eTDS2021SyncService.WriteToFile("[Error: 202118] " & ex.Message)
        Finally
            close_connect()
        End Try
        Return bln
    End Function
    ''' <summary>
    ''' Returns the scalar converted to String, or "" after logging a failure; the Finally close
    ''' also runs on the successful Return.
    ''' </summary>
    Public Shared Function executeScaler(ByVal str As String) As String
        Try
            open_connect()
            cmd = New OleDbCommand(str, conn)
            cmd.CommandTimeout = 16000
            Return cmd.ExecuteScalar
        Catch ex As Exception
            eTDS2021SyncService.WriteToFile("[Error: 202119] " & ex.Message)
        Finally
            close_connect()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Makes up to three attempts, looping through the GoTo label. After the third failure it
    ''' returns silently, and the caller's command then fails and is logged there. The config is
    ''' read only while conn is Nothing. When the file is missing on a non-client install, the
    ''' previous connectionString is used.
    ''' </summary>
    Public Shared Sub open_connect()
        Dim cntr = 0
ReConnect:
        Try
            cntr += 1
            If conn Is Nothing Then
                Dim ConfigFilePath As String = System.IO.Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath) & "\eTDS2012.exe.config"
                If System.IO.File.Exists(ConfigFilePath) Then
                    Dim xDoc As New Xml.XmlDocument
                    xDoc.Load(ConfigFilePath)
                    connectionString = xDoc.GetElementsByTagName("connectionStrings").Item(0).FirstChild.Attributes(1).InnerText
                    xDoc.GetElementsByTagName("connectionStrings").Item(0).FirstChild.Attributes(1).InnerText = EncryptString(connectionString)
                    connectionString = DecryptString(connectionString).Trim
                Else
                    eTDS2021SyncService.WriteToFile("[Error: 202117C] Connection not established.")
                End If
                If eTDS2021SyncService.ApplicationPath.ToLower.Contains("_client") Then
                    connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & eTDS2021SyncService.ApplicationPath & "\ValrelixeData\eTDS2012_Client.mdb;Jet OLEDB:Database Password=<DB_PASSWORD>;"
                End If
                conn = New OleDbConnection(connectionString)
            End If
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
        Catch ex As Exception
            If cntr < 3 Then
                GoTo ReConnect
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Retries the close up to five times before giving up quietly; when conn is Nothing each
    ''' attempt throws, so it exits after five.
    ''' </summary>
    Public Shared Sub close_connect(Optional ExitApp As Boolean = False)
        Dim cntr = 0
        Do
            Try
                GC.WaitForFullGCComplete()
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                Exit Sub
            Catch ex As Exception
                cntr += 1
                If cntr = 5 Then
                    Exit Sub
                End If
            End Try
        Loop
    End Sub
    ''' <summary>
    ''' Wraps text containing "data source" (any case) as a 7-character marker, the Base64 of its
    ''' UTF-8 bytes, and a second 7-character marker. Base64 and both markers contain no space, so
    ''' an already wrapped value never matches and comes back unchanged.
    ''' </summary>
    Public Shared Function EncryptString(ByVal text As String) As String
        If Not text.ToLower.Contains("data source") Then
            Return text
        End If
        Try
            Dim encbuff As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            Dim enStr As String = Convert.ToBase64String(encbuff)
            text = "G$H01L2" & enStr & "X#45YR0"
            Return text
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reverses EncryptString: plain strings containing "data source" pass through unchanged.
    ''' Otherwise the first and last 7 characters are dropped and the rest is Base64-decoded as
    ''' UTF-8. Input shorter than 14 characters or invalid Base64 gives "".
    ''' </summary>
    Public Shared Function DecryptString(ByVal text As String) As String
        If text.ToLower.Contains("data source") Then
            Return text
        End If
        Try
            Dim str As String = text
            str = str.Substring(7, str.Length - 14)
            Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
            Dim utf8Decode As System.Text.Decoder = encoding.GetDecoder()
            Dim todecode_byte As Byte() = Convert.FromBase64String(str)
            Dim charCount As Integer = utf8Decode.GetCharCount(todecode_byte, 0, todecode_byte.Length)
            Dim decoded_char As Char() = New Char(charCount - 1) {}
            utf8Decode.GetChars(todecode_byte, 0, todecode_byte.Length, decoded_char, 0)
            Dim result As String = New [String](decoded_char)
            Return result
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Non-numeric input becomes 0. Numbers pass through Double, and CInt rounds halves to even, so
    ''' "2.5" gives 2 and "3.5" gives 4. Values outside Integer range throw an OverflowException to
    ''' the caller.
    ''' </summary>
    Public Shared Function CheckNumericValue(ByVal strValue) As Integer
        Return CInt(CDbl(IIf(IsNumeric(strValue), strValue, 0)))
    End Function

#Region "Downloader Class"

    ''' <summary>
    ''' A HEAD request gives the size, and a missing Content-Length throws on .Value. The file is
    ''' split into chunkCount byte ranges, and the last range takes the remainder. Example: size 10
    ''' and 4 chunks give chunkSize 2 and ranges 0-1, 2-3, 4-5 and 6-9. Each range is fetched in
    ''' parallel into outputFile.partN. Any response other than 206 Partial Content throws, and
    ''' WhenAll rethrows it.
    ''' </summary>
    Public Shared Async Function DownloadFileAsync(url As String, outputFile As String, chunkCount As Integer) As Task
        Using client = New Net.Http.HttpClient()
            Dim response = Await client.SendAsync(New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Head, url))
            Dim fileSize As Long = response.Content.Headers.ContentLength.Value

            Console.WriteLine("Total file size: " & fileSize)

            Dim tasks As New List(Of Task)()
            Dim partFiles As New List(Of String)()

            Dim chunkSize As Long = fileSize \ chunkCount

            For i = 0 To chunkCount - 1
                ' Variables declared inside the loop body are new in each iteration, so each
                ' lambda captures its own range and part file.
                Dim startByte As Long = i * chunkSize
                Dim endByte As Long = If(i = chunkCount - 1, fileSize - 1, (i + 1) * chunkSize - 1)
                Dim partFile As String = outputFile & ".part" & i

                partFiles.Add(partFile)

                Console.WriteLine($"Chunk {i}: {startByte}-{endByte}")

                Dim chunkTask As Task =
          Task.Run(
            Async Function()
              Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, url)
              request.Headers.Range = New Net.Http.Headers.RangeHeaderValue(startByte, endByte)

              Dim partResponse = Await client.SendAsync(request)
              If partResponse.StatusCode <> Net.HttpStatusCode.PartialContent Then Throw New Net.Http.HttpRequestException(partResponse.StatusCode.ToString())
              Dim partBytes = Await partResponse.Content.ReadAsByteArrayAsync()

              File.WriteAllBytes(partFile, partBytes)
            End Function)

                tasks.Add(chunkTask)
            Next

            Await Task.WhenAll(tasks)

            ' partFiles is in byte order, so appending the parts in sequence rebuilds the file;
            ' each part is deleted once copied.
            Using fileStream = File.Create(outputFile)
                For Each partFile In partFiles
                    Using partStream = File.OpenRead(partFile)
                        partStream.CopyTo(fileStream)
                    End Using

                    File.Delete(partFile)
                Next
            End Using
        End Using
    End Function
#End Region

End Class

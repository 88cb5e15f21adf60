' Reads, extracts and builds zip archives through SharpZipLib's ZipFile and ZipOutputStream. The
' extraction methods open the archive, work out an output path for each entry, mostly check it
' with CheckInsideFolder so that entries cannot land outside the chosen folder, and pass the entry
' stream to ReadZipData, which copies it to disk in chunks. Archive creation runs the other way:
' ZipFolder walks the source tree through the recursive CreateZip, and each file, like the single
' file in ZipFile, is written by WriteZipData. Failures are handled differently by method: the
' query methods return False or Nothing, UnzipSPSfolderToDisc writes to the console, and the
' others let the exception reach the caller after closing the archive.
Imports System
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports ICSharpCode.SharpZipLib.Core
Imports System.Threading

''' <summary>
''' Wraps SharpZipLib to list, read, extract and create archives. Paths are joined with the platform's separator.
''' </summary>
Public Class ZipHandler

    ''' <summary>
    ''' Returns True as soon as the archive opens and yields a first entry. An archive with no
    ''' entries gives False, and any exception while opening or reading is turned into False. The
    ''' Finally block still closes the archive after the early Return.
    ''' </summary>
    Public Function IsZipFile(ByVal sourceFile As String) As Boolean
        Dim fileName As String = Path.GetFileName(sourceFile)
        Dim zipentry As ZipEntry = Nothing
        Dim zipfile As ZipFile = Nothing
        Try

            zipfile = New ZipFile(sourceFile)
            For Each zipentry In zipfile
                Return True
            Next
            Return False
        Catch
            Return False
        Finally
            Try
                If zipfile IsNot Nothing Then
                    zipfile.Close()
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Collects the stored names of file entries in archive order and skips directory entries. On
    ''' any failure it returns Nothing rather than an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Function GetZipFileList(ByVal sourceFile As String) As Generic.List(Of String)
        Dim Result As New Generic.List(Of String)
        Dim zipentry As ZipEntry = Nothing
        Dim zipfile As ZipFile = Nothing
        Try

            zipfile = New ZipFile(sourceFile)
            For Each zipentry In zipfile
                If Not zipentry.IsDirectory Then Result.Add(zipentry.Name)
            Next
            Return Result
        Catch
            Return Nothing
        Finally
            Try
                If zipfile IsNot Nothing Then
                    zipfile.Close()
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Reads one entry into memory and returns a reader positioned at its start. Finally does not
    ''' close the MemoryStream, because the returned reader wraps it; closing the reader is the
    ''' caller's job. Any exception returns Nothing.
    ''' </summary>
    Public Function UnzipFileToMemory(ByVal fileName As String, ByVal sourceFile As String) As StreamReader
        Dim zipfile As ZipFile = Nothing
        Dim zipentry As ZipEntry = Nothing
        Dim memstream As MemoryStream
        Dim sWriter As StreamWriter
        Dim reader As StreamReader
        Dim iRead As Integer = 2048
        ' VB array bounds are inclusive, so data(2048) holds 2049 bytes. iRead is then reused to
        ' hold the byte count of each read.
        Dim data(iRead) As Byte 'buffer for read/write

        Dim zipstream As Stream = Nothing

        memstream = New MemoryStream
        sWriter = New StreamWriter(memstream)
        reader = Nothing

        Try
            zipfile = New ZipFile(sourceFile)
            zipentry = zipfile.GetEntry(fileName)

            zipstream = zipfile.GetInputStream(zipentry)

            iRead = zipstream.Read(data, 0, data.Length) '// read first buffer worth

            Do While iRead > 0
                ' // write the data to the current output stream.   


                Dim CharArray(iRead) As String
                ' Each byte becomes the character with the same numeric code, from 0 to 255, one
                ' at a time. No multi-byte text decoding takes place here.
                For i As Integer = 0 To iRead - 1
                    CharArray(i) = Convert.ToChar(data(i))
                    sWriter.Write(CharArray(i))
                Next

                iRead = zipstream.Read(data, 0, data.Length) '// Try to read the entire buffer again.   
            Loop
            ' Flush pushes buffered characters into the MemoryStream, and the seek rewinds it, so
            ' the reader sees the content from its first byte.
            sWriter.Flush()
            memstream.Seek(0, SeekOrigin.Begin)
            reader = New StreamReader(memstream)
            Return reader
        Catch
            Return Nothing
        Finally
            Try
                If zipstream IsNot Nothing Then
                    zipstream.Close()
                End If
                If zipfile IsNot Nothing Then
                    zipfile.Close()
                End If
            Catch
            End Try

        End Try


    End Function

    ''' <summary>
    ''' Extracts one named entry. If destinationFile is given, its folder is created and the entry
    ''' is written there. Otherwise the entry's stored name is appended to the archive's folder; for
    ''' example, cfg.xml in C:\data\a.zip goes to C:\data\cfg.xml. There is no Catch, so failures
    ''' propagate after the streams are closed.
    ''' </summary>
    Public Sub UnZipFileToDisc(ByVal fileName As String, ByVal sourceFile As String, Optional ByVal destinationFile As String = "")
        Dim zipfile As ZipFile = Nothing
        Dim zipentry As ZipEntry = Nothing
        Dim zipstream As Stream = Nothing
        Dim destinationName As String = ""
        Dim destinationDirectoryName As String = ""
        Try
            zipfile = New ZipFile(sourceFile)
            zipentry = zipfile.GetEntry(fileName)
            If (destinationFile <> "") Then
                destinationDirectoryName = System.IO.Path.GetDirectoryName(destinationFile) & Path.DirectorySeparatorChar
                If Not Directory.Exists(destinationDirectoryName) Then
                    Directory.CreateDirectory(destinationDirectoryName)
                End If
            End If

            destinationName = CType(IIf(destinationFile = "", System.IO.Path.GetDirectoryName(sourceFile) & Path.DirectorySeparatorChar & zipentry.Name, destinationFile), String)
            If destinationFile = "" Then
                ' Only the default path is checked, because there the location comes from a name
                ' stored inside the archive.
                CheckInsideFolder(System.IO.Path.GetDirectoryName(sourceFile), destinationName)
            End If
            zipstream = zipfile.GetInputStream(zipentry)
            ReadZipData(zipstream, destinationName)


        Finally
            Try
                If zipstream IsNot Nothing Then
                    zipstream.Close()
                End If
                If zipfile IsNot Nothing Then
                    zipfile.Close()
                End If
            Catch
            End Try

        End Try


    End Sub

    ''' <summary>
    ''' Extracts every entry. By default it uses a folder named after the archive, next to it; for
    ''' example, C:\data\pack.zip unpacks into C:\data\pack. Directory entries become folders, and
    ''' root-level files go straight into the destination. Files inside a folder are written under
    ''' their file name into the matching subfolder, which is created if missing.
    ''' </summary>
    Public Sub UnzipFolderToDisc(ByVal sourceFile As String, Optional ByVal destinationFolder As String = "")
        Dim targetDirectory As String
        Dim zipfolder As String = CType(IIf(destinationFolder = "", System.IO.Path.GetDirectoryName(sourceFile) & Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(sourceFile), destinationFolder), String)
        Dim zipfile As ZipFile = Nothing
        Dim zipentry As ZipEntry = Nothing
        Dim zipstream As Stream = Nothing
        Try


            If Not Directory.Exists(zipfolder) Then Directory.CreateDirectory(zipfolder)

            zipfile = New ZipFile(sourceFile)
            For Each zipentry In zipfile
                ' For a root-level name such as readme.txt, GetDirectoryName gives an empty string
                ' and selects the root branch. For sub/a.txt it gives sub.
                Dim folderstring As String = System.IO.Path.GetDirectoryName(zipentry.Name)

                If zipentry.IsDirectory Then
                    targetDirectory = zipfolder & Path.DirectorySeparatorChar & folderstring
                    ' Paths are checked before any folder is created or file written. An entry
                    ' name that climbs out with .. raises an IOException, and no further entries
                    ' are extracted.
                    CheckInsideFolder(zipfolder, targetDirectory)
                    If Not Directory.Exists(targetDirectory) Then Directory.CreateDirectory(targetDirectory)
                Else
                    If String.IsNullOrEmpty(folderstring) Then
                        targetDirectory = zipfolder
                        CheckInsideFolder(zipfolder, targetDirectory & Path.DirectorySeparatorChar & zipentry.Name)
                        zipstream = zipfile.GetInputStream(zipentry)
                        ReadZipData(zipstream, targetDirectory & Path.DirectorySeparatorChar & zipentry.Name)
                    Else
                        targetDirectory = zipfolder & Path.DirectorySeparatorChar & folderstring
                        CheckInsideFolder(zipfolder, targetDirectory)
                        If Not Directory.Exists(targetDirectory) Then Directory.CreateDirectory(targetDirectory)
                        zipstream = zipfile.GetInputStream(zipentry)
                        ReadZipData(zipstream, targetDirectory & Path.DirectorySeparatorChar & System.IO.Path.GetFileName(zipentry.Name))
                    End If
                End If

            Next

        Finally
            Try
                If zipstream IsNot Nothing Then zipstream.Close()
                If zipfile IsNot Nothing Then zipfile.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same traversal and checks as UnzipFolderToDisc. However, every exception,
    ''' including a path rejected by CheckInsideFolder, is caught and written to the console, so the
    ''' caller sees no error and entries already written stay on disk.
    ''' </summary>
    Public Sub UnzipSPSfolderToDisc(ByVal sourceFile As String, ByVal subFolder As String, Optional ByVal destinationFolder As String = "")
        Dim targetDirectory As String = ""
        Dim zipfolder As String = CType(IIf(destinationFolder = "", System.IO.Path.GetDirectoryName(sourceFile) & Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(sourceFile), destinationFolder), String)
        Dim zipfile As ZipFile = Nothing
        Dim zipentry As ZipEntry = Nothing
        Dim zipstream As Stream = Nothing
        Dim createsubfolder As Boolean = False
        Try

            If Not Directory.Exists(zipfolder) Then Directory.CreateDirectory(zipfolder)


            zipfile = New ZipFile(sourceFile)
            For Each zipentry In zipfile
                Dim folderstring As String
                folderstring = System.IO.Path.GetDirectoryName(zipentry.Name)

                If zipentry.IsDirectory Then
                    targetDirectory = zipfolder & Path.DirectorySeparatorChar & folderstring
                    CheckInsideFolder(zipfolder, targetDirectory)
                    If Not Directory.Exists(targetDirectory) Then Directory.CreateDirectory(targetDirectory)
                Else
                    If String.IsNullOrEmpty(folderstring) Then
                        targetDirectory = zipfolder
                        CheckInsideFolder(zipfolder, targetDirectory & Path.DirectorySeparatorChar & zipentry.Name)
                        zipstream = zipfile.GetInputStream(zipentry)
                        ReadZipData(zipstream, targetDirectory & Path.DirectorySeparatorChar & zipentry.Name)
                    ElseIf Not String.IsNullOrEmpty(folderstring) Then

                        targetDirectory = zipfolder & Path.DirectorySeparatorChar & folderstring
                        CheckInsideFolder(zipfolder, targetDirectory)
                        If Not Directory.Exists(targetDirectory) Then
                            Directory.CreateDirectory(targetDirectory)
                        End If
                        Dim ZipFilename As String = ""

                        If System.IO.Path.GetFileNameWithoutExtension(zipentry.Name) = subFolder Then
                            ZipFilename = subFolder + (System.IO.Path.GetExtension(zipentry.Name))
                        Else
                            ZipFilename = zipentry.Name
                        End If
                        zipstream = zipfile.GetInputStream(zipentry)
                        ReadZipData(zipstream, targetDirectory & Path.DirectorySeparatorChar & System.IO.Path.GetFileName(ZipFilename))

                    End If
                End If
            Next
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        Finally
            Try

                If zipstream IsNot Nothing Then zipstream.Close()
                If zipfile IsNot Nothing Then zipfile.Close()

            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Extracts only entries whose folder path contains subFolder as a substring and redirects them
    ''' into zipfolder\newSubFolderName. Because the match is on a substring, subFolder cfg also
    ''' matches a folder named mycfg.
    ''' </summary>
    Public Sub UnzipSubfolderToDisc(ByVal sourceFile As String, ByVal subFolder As String, ByVal newSubFolderName As String, Optional ByVal destinationFolder As String = "")
        Dim targetDirectory As String
        Dim zipfolder As String = CType(IIf(destinationFolder = "", System.IO.Path.GetDirectoryName(sourceFile) & Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(sourceFile), destinationFolder), String)
        Dim zipfile As ZipFile = Nothing
        Dim zipentry As ZipEntry = Nothing
        Dim zipstream As Stream = Nothing
        targetDirectory = ""
        Dim createsubfolder As Boolean = False

        Try
            If Not Directory.Exists(zipfolder) Then Directory.CreateDirectory(zipfolder)
            zipfile = New ZipFile(sourceFile)
            For Each zipentry In zipfile
                ' Reset for every entry, because the nested branch below may narrow it to a child
                ' folder.
                targetDirectory = zipfolder & Path.DirectorySeparatorChar & newSubFolderName
                Dim folderstring As String
                folderstring = System.IO.Path.GetDirectoryName(zipentry.Name)

                If Not String.IsNullOrEmpty(folderstring) AndAlso folderstring.Contains(subFolder) Then
                    ' createsubfolder makes the clear-out happen once per call, on the first
                    ' matching entry. An existing target folder is deleted with its contents and
                    ' recreated after a 100 ms pause. Later entries keep what earlier ones wrote.
                    If Directory.Exists(targetDirectory) AndAlso Not createsubfolder Then
                        Directory.Delete(targetDirectory, True)
                        Thread.Sleep(100)
                        Directory.CreateDirectory(targetDirectory)
                        createsubfolder = True
                    ElseIf Not createsubfolder Then
                        Directory.CreateDirectory(targetDirectory)
                        createsubfolder = True
                    End If
                    ' When the folder path has more than one level, only its last segment is kept
                    ' under the new folder. For example, with subFolder cfg and newSubFolderName
                    ' out, root/cfg/a.xml lands in out\cfg\a.xml, while cfg/a.xml lands directly
                    ' in out\a.xml.
                    If Not String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(folderstring)) Then
                        targetDirectory = zipfolder + Path.DirectorySeparatorChar + newSubFolderName + Path.DirectorySeparatorChar + folderstring.Substring(folderstring.LastIndexOf(Path.DirectorySeparatorChar) + 1)
                        CheckInsideFolder(zipfolder + Path.DirectorySeparatorChar + newSubFolderName, targetDirectory)
                        If Not Directory.Exists(targetDirectory) Then Directory.CreateDirectory(targetDirectory)
                    End If

                    Dim ZipFilename As String = ""

                    ' A file whose base name equals subFolder is renamed to newSubFolderName and
                    ' keeps its extension; for example, cfg.ini becomes out.ini.
                    If System.IO.Path.GetFileNameWithoutExtension(zipentry.Name) = subFolder Then
                        ZipFilename = newSubFolderName + (System.IO.Path.GetExtension(zipentry.Name))
                    Else
                        ZipFilename = zipentry.Name
                    End If

                    zipstream = zipfile.GetInputStream(zipentry)
                    ReadZipData(zipstream, targetDirectory & Path.DirectorySeparatorChar & System.IO.Path.GetFileName(ZipFilename))


                End If
            Next

        Finally
            Try
                If zipstream IsNot Nothing Then zipstream.Close()
                If zipfile IsNot Nothing Then zipfile.Close()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Throws an IOException unless targetPath resolves to baseFolder itself or to a path beneath
    ''' it. GetFullPath resolves .. segments before the comparison. The prefix must be the base plus
    ''' a separator, so C:\out2 does not pass as inside C:\out. Case is ignored.
    ''' </summary>
    Private Shared Sub CheckInsideFolder(ByVal baseFolder As String, ByVal targetPath As String)
        ' Adding a separator before trimming gives the same basePath whether or not the caller passed
        ' a trailing separator.
        Dim basePath As String = Path.GetFullPath(baseFolder & Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim fullPath As String = Path.GetFullPath(targetPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If Not fullPath.Equals(basePath, StringComparison.OrdinalIgnoreCase) AndAlso _
           Not fullPath.StartsWith(basePath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Zip entry path lies outside the target folder: " & targetPath)
        End If
    End Sub

    ''' <summary>
    ''' Copies the entry stream until Read returns 0, writing only the bytes actually read each
    ''' time. FileMode.Create truncates an existing file, so the result holds only this entry. The
    ''' zip stream is left open for the caller to close.
    ''' </summary>
    Private Sub ReadZipData(ByVal zipStream As Stream, ByVal destinationFile As String)
        Dim fs As FileStream = Nothing
        Dim iRead As Integer = 2048
        Dim data(iRead) As Byte 'buffer for read/write

        Try
            If Not File.Exists(destinationFile) Then
                File.AppendAllText(destinationFile, "")
            End If

            fs = New FileStream(destinationFile, FileMode.Create, FileAccess.Write)
            iRead = zipStream.Read(data, 0, data.Length) '// read first buffer worth

            Do While iRead > 0
                ' // write the data to the current output stream.   

                fs.Write(data, 0, iRead)
                iRead = zipStream.Read(data, 0, data.Length) '// Try to read the entire buffer again.   
            Loop

        Finally
            Try
                If fs IsNot Nothing Then fs.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Archives one file under its bare file name, with no folder part, and replaces any existing
    ''' destinationFile. The archive's FileStream has no other reference, so it is closed through
    ''' zip in Finally.
    ''' </summary>
    Public Sub ZipFile(ByVal fileName As String, ByVal destinationFile As String, Optional ByVal comment As String = "")
        Dim zip As ZipOutputStream = Nothing
        Dim fs As FileStream = Nothing
        Try
            zip = New ZipOutputStream(New FileStream(destinationFile, FileMode.Create))
            Dim theFile As String
            zip.SetComment(comment)
            fs = File.OpenRead(fileName)
            theFile = Path.GetFileName(fileName)
            Dim ze As New ZipEntry(theFile)
            Dim info As New FileInfo(fileName)
            WriteZipData(zip, fs, ze)
            fs.Close()
        Finally
            Try
                If zip IsNot Nothing Then zip.Close()
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Starts CreateZip at sourceFolder with an empty relative path, so entry names are relative to
    ''' sourceFolder.
    ''' </summary>
    Public Sub ZipFolder(ByVal sourceFolder As String, ByVal destinationFile As String, Optional ByVal comment As String = "")
        Dim zip As ZipOutputStream = Nothing
        Try
            zip = New ZipOutputStream(New FileStream(destinationFile, FileMode.Create))
            zip.SetComment(comment)
            CreateZip(zip, sourceFolder, "")

        Finally
            Try
                If zip IsNot Nothing Then zip.Close()
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Adds the files directly in rootFolder\subFolder, then recurses into each child folder, so a
    ''' parent's files come before its children's. Entry names use the platform separator; for
    ''' example, C:\src\a\b.txt becomes a\b.txt.
    ''' </summary>
    Private Sub CreateZip(ByVal outputStream As ZipOutputStream, ByVal rootFolder As String, ByVal subFolder As String)
        Dim fs As FileStream = Nothing

        Try

            Dim theFiles() As String = Directory.GetFiles(rootFolder & Path.DirectorySeparatorChar & subFolder)
            For Each theFile As String In theFiles

                Dim relativeFile As String = Path.GetFileName(theFile)
                If subFolder <> "" Then
                    relativeFile = subFolder & Path.DirectorySeparatorChar & relativeFile
                End If

                'open the file to be zipped
                fs = File.OpenRead(theFile)

                'create the zip entry for the file;
                'it should include the relative filename
                Dim ze As New ZipEntry(relativeFile)

                Dim info As New FileInfo(theFile)

                'write the actual zip data
                WriteZipData(outputStream, fs, ze)

                'close the file being zipped
                fs.Close()
            Next
        Finally

            ' Errors from CloseEntry are ignored. Exceptions from the file loop still propagate
            ' after it.
            Try

                'close the current zip entry;
                'without out this, you will not be able to write more
                'than one file to the zip
                outputStream.CloseEntry()

            Catch

            End Try

        End Try

        Dim theFolders() As String = Directory.GetDirectories(rootFolder & Path.DirectorySeparatorChar & subFolder)
        For Each theFolder As String In theFolders
            Dim relativeFolder As String = theFolder
            ' Strips rootFolder and the separator after it to get the relative path. For example,
            ' with root C:\src (6 characters) and folder C:\src\a\c, Substring(7) gives a\c. This
            ' requires rootFolder to have no trailing separator.
            relativeFolder = relativeFolder.Substring(rootFolder.Length + 1, relativeFolder.Length - rootFolder.Length - 1)
            CreateZip(outputStream, rootFolder, relativeFolder)
        Next
    End Sub

    ''' <summary>
    ''' Opens ze as the current entry and copies the file into it in chunks of up to 2049 bytes,
    ''' leaving inputStream open for the caller. SharpZipLib's PutNextEntry closes any entry still
    ''' open, so files can follow one another without an explicit CloseEntry.
    ''' </summary>
    Private Sub WriteZipData(ByVal outputStream As ZipOutputStream, ByVal inputStream As FileStream, ByVal ze As ZipEntry)
        Dim iRead As Integer = 2048
        Dim data(iRead) As Byte 'buffer for read/write

        outputStream.PutNextEntry(ze)
        'get the first byte array
        iRead = inputStream.Read(data, 0, data.Length) '// read first buffer worth
        Do While iRead > 0
            ' write it to the current zip output stream!
            outputStream.Write(data, 0, iRead)
            '// get the next byte array and recalculate number of bytes read.
            iRead = inputStream.Read(data, 0, data.Length) '// Try to read the entire buffer again.   

        Loop

    End Sub

End Class

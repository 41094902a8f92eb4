' Stand-in for the outside ZipForge.NET component (ComponentAce): password-protected AES-256 zip archives, done with DotNetZip.
Namespace ComponentAce.Compression.Archiver

    Public Enum EncryptionAlgorithm
        AES_256
    End Enum

    Public Class ArchiverOptions
        ''' <summary>
        ''' Whether AddFiles also takes matching files from subfolders.
        ''' </summary>
        Public Property Recurse As Boolean
    End Class

End Namespace

Namespace ComponentAce.Compression.ZipForge

    ''' <summary>
    ''' Use: set FileName, Password and EncryptionAlgorithm, OpenArchive, set BaseDir, AddFiles or
    ''' ExtractFiles, CloseArchive. An empty Password gives an archive without encryption.
    ''' </summary>
    Public Class ZipForge

        Private zip As Ionic.Zip.ZipFile
        Private mustSave As Boolean

        Public Property FileName As String
        Public Property Password As String
        ''' <summary>
        ''' The folder relative file masks are read from, and the folder ExtractFiles writes into.
        ''' </summary>
        Public Property BaseDir As String
        Public Property EncryptionAlgorithm As Global.ComponentAce.Compression.Archiver.EncryptionAlgorithm
        Public ReadOnly Property Options As New Global.ComponentAce.Compression.Archiver.ArchiverOptions

        ''' <summary>
        ''' FileMode.Create or CreateNew starts a new archive (written to FileName by CloseArchive);
        ''' any other mode reads the existing archive FileName.
        ''' </summary>
        Public Sub OpenArchive(ByVal mode As FileMode)
            CloseArchive()
            If mode = FileMode.Create Or mode = FileMode.CreateNew Then
                zip = New Ionic.Zip.ZipFile()
                mustSave = True
            Else
                zip = Ionic.Zip.ZipFile.Read(FileName)
                mustSave = False
            End If
        End Sub

        ''' <summary>
        ''' Adds the files matching fileMask: a file name or wildcard mask relative to BaseDir, or a
        ''' full path. A mask without wildcards must name an existing file.
        ''' </summary>
        Public Sub AddFiles(ByVal fileMask As String)
            CheckOpen()
            Dim fullMask As String = fileMask
            If Not Path.IsPathRooted(fullMask) Then
                fullMask = Path.Combine(If(BaseDir, ""), fullMask)
            End If
            Dim folder As String = Path.GetDirectoryName(fullMask)
            Dim pattern As String = Path.GetFileName(fullMask)
            If folder = "" Then
                folder = "."
            End If
            folder = Path.GetFullPath(folder)
            If pattern.IndexOfAny(New Char() {"*"c, "?"c}) < 0 AndAlso Not File.Exists(fullMask) Then
                Throw New FileNotFoundException("The file to add to the archive does not exist.", fullMask)
            End If

            Dim depth As SearchOption = If(Options.Recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            For Each filePath As String In Directory.GetFiles(folder, pattern, depth)
                ' Files from subfolders keep their path below the searched folder.
                Dim folderInArchive As String = Path.GetDirectoryName(filePath).Substring(folder.Length).Trim(Path.DirectorySeparatorChar)
                If String.IsNullOrEmpty(Password) Then
                    zip.Password = Nothing
                    zip.Encryption = Ionic.Zip.EncryptionAlgorithm.None
                Else
                    zip.Password = Password
                    zip.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
                End If
                zip.UpdateFile(filePath, folderInArchive)
                mustSave = True
            Next
        End Sub

        ''' <summary>
        ''' Extracts the entries whose file name matches fileMask ("*.*" or "*" is every entry) into
        ''' BaseDir, overwriting existing files.
        ''' </summary>
        Public Sub ExtractFiles(ByVal fileMask As String)
            CheckOpen()
            For Each entry As Ionic.Zip.ZipEntry In zip.Entries
                If Not entry.IsDirectory AndAlso MatchesMask(Path.GetFileName(entry.FileName), fileMask) Then
                    entry.ExtractWithPassword(If(BaseDir, ""), Ionic.Zip.ExtractExistingFileAction.OverwriteSilently, Password)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes a new or changed archive to FileName and releases it. Does nothing when no archive is open.
        ''' </summary>
        Public Sub CloseArchive()
            If zip Is Nothing Then
                Return
            End If
            Try
                If mustSave Then
                    zip.Save(FileName)
                End If
            Finally
                zip.Dispose()
                zip = Nothing
                mustSave = False
            End Try
        End Sub

        Private Sub CheckOpen()
            If zip Is Nothing Then
                Throw New InvalidOperationException("The archive is not open.")
            End If
        End Sub

        Private Shared Function MatchesMask(ByVal name As String, ByVal fileMask As String) As Boolean
            If fileMask = "*" Or fileMask = "*.*" Then
                Return True
            End If
            Return LCase(name) Like LCase(fileMask)
        End Function

    End Class

End Namespace

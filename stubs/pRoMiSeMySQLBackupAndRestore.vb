' Stand-in for the outside pRoMiSeMySQLBackupAndRestore library: dumps tables into a file with the mysqldump program.
Imports System.Diagnostics
Imports System.Text

Namespace pRoMiSeMySQLBackupAndRestore

    Public Class pRoMiSeBackupAndRestoreMySQLData

        ''' <summary>
        ''' Dumps tableNames (separated by commas, semicolons or spaces; empty means the whole
        ''' database) of dbName on server ipAddress into outputFile.
        ''' mySQLDumpPath is the mysqldump program or the folder holding it; when it does not exist,
        ''' mysqldump is taken from the PATH. The account comes from POS_DB_USER / POS_DB_PASSWORD
        ''' (default "pos" / "pos"), the port from POS_DB_PORT (default 3306). extraOptions is added to
        ''' the command line as it is. The three switches turn on DROP TABLE statements, table
        ''' structure and table data. A failed dump throws, with mysqldump's error text.
        ''' </summary>
        Public Shared Sub MySQLDumpData(ByVal mySQLDumpPath As String, ByVal ipAddress As String, ByVal dbName As String,
                                        ByVal extraOptions As String, ByVal tableNames As String, ByVal outputFile As String,
                                        ByVal workingFolder As String, ByVal addDropTable As Boolean, ByVal includeStructure As Boolean,
                                        ByVal includeData As Boolean)
            Dim args As New StringBuilder
            args.Append("--host=" & Quote(ipAddress))
            args.Append(" --port=" & POSMySQL.POSControl.CDBUtil.EnvironmentValue("POS_DB_PORT", "3306"))
            args.Append(" --user=" & Quote(POSMySQL.POSControl.CDBUtil.EnvironmentValue("POS_DB_USER", "pos")))
            args.Append(" --default-character-set=utf8mb4")
            If Not addDropTable Then
                args.Append(" --skip-add-drop-table")
            End If
            If Not includeStructure Then
                args.Append(" --no-create-info")
            End If
            If Not includeData Then
                args.Append(" --no-data")
            End If
            If Not String.IsNullOrEmpty(extraOptions) Then
                args.Append(" " & extraOptions)
            End If
            args.Append(" --result-file=" & Quote(outputFile))
            args.Append(" " & Quote(dbName))
            For Each tableName As String In If(tableNames, "").Split(New Char() {","c, ";"c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                args.Append(" " & Quote(tableName))
            Next

            Dim outputFolder As String = Path.GetDirectoryName(Path.GetFullPath(outputFile))
            Directory.CreateDirectory(outputFolder)

            Dim info As New ProcessStartInfo(FindMySQLDump(mySQLDumpPath), args.ToString())
            info.UseShellExecute = False
            info.CreateNoWindow = True
            info.RedirectStandardError = True
            ' The password goes through the environment, not the command line.
            info.EnvironmentVariables("MYSQL_PWD") = POSMySQL.POSControl.CDBUtil.EnvironmentValue("POS_DB_PASSWORD", "pos")
            If Not String.IsNullOrEmpty(workingFolder) AndAlso Directory.Exists(workingFolder) Then
                info.WorkingDirectory = workingFolder
            End If

            Using dump As Process = Process.Start(info)
                Dim errorText As String = dump.StandardError.ReadToEnd()
                dump.WaitForExit()
                If dump.ExitCode <> 0 Then
                    Throw New Exception("mysqldump failed with exit code " & dump.ExitCode & ": " & errorText)
                End If
            End Using
        End Sub

        Private Shared Function FindMySQLDump(ByVal mySQLDumpPath As String) As String
            If Not String.IsNullOrEmpty(mySQLDumpPath) Then
                If File.Exists(mySQLDumpPath) Then
                    Return mySQLDumpPath
                End If
                If Directory.Exists(mySQLDumpPath) Then
                    For Each programName As String In New String() {"mysqldump.exe", "mysqldump"}
                        If File.Exists(Path.Combine(mySQLDumpPath, programName)) Then
                            Return Path.Combine(mySQLDumpPath, programName)
                        End If
                    Next
                End If
            End If
            Return "mysqldump"
        End Function

        Private Shared Function Quote(ByVal text As String) As String
            Return """" & text.Replace("""", "\""") & """"
        End Function

    End Class

End Namespace

Imports System.IO
Imports POSMySQL
Imports MySql.Data.MySqlClient

Module RunningSQLScriptModule

    '/**
    '  Name     : RunPatchSQLScript
    '               This function is responsible for running the patch sql scripts in IP and DB currently being used
    '  Input    : FileName, ThreadNo
    '  Returns  : Boolean
    '  Remarks  :
    '  Revision : 
    '   #  Date          Time          Remarks
    '   1  20080620 
    '  	  (1) remove multiple use of connection
    ' */
    Friend Function RunPatchSQLScript(ByVal fileName As String, ByVal threadNo As Integer) As Boolean

        Dim ocdbUtil As New POSMySQL.POSControl.CDBUtil
        Dim ocon As MySqlConnection
        Dim sqlString, tString As String
        Dim tranx As MySqlTransaction
        If GlobalVariable.IPAddress = "" Or GlobalVariable.DBName = "" Then
            Return False
        End If

        Try
            ocon = ocdbUtil.EstablishConnection(GlobalVariable.IPAddress, GlobalVariable.DBName)
        Catch ex As Exception
            WriteSQLErrorToLogFile("Can not establish connection for runing SQL script.", ex.ToString, threadNo)
            RunPatchSQLScript = False
            Exit Function
        End Try

        tranx = ocon.BeginTransaction(IsolationLevel.Serializable)

        Try

            Dim fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim sr As New StreamReader(fs, System.Text.Encoding.Default)
            While sr.Peek() > -1
                '22/6/2006 AllSQLScripts 2.sql for "End$"
                sqlString = ""
                While sr.Peek() > -1
                    tString = Trim(sr.ReadLine())
                    If tString <> "" Then
                        If Mid(tString, Len(tString)) = ";" Then          ' ; found and read it is end of a sql statement in a file
                            sqlString = sqlString & " " & tString
                            Exit While
                        Else
                            If Mid(Trim(tString), 1, 2) <> "--" Then     'if the line is a comment, then doing nothing
                                sqlString = sqlString & " " & tString   ' no ";" , so read a line
                            End If
                        End If
                    End If
                End While

                If sqlString <> "" Then
                    Try
                        ocdbUtil.sqlExecute(sqlString, ocon, tranx)
                    Catch ex As Exception
                        Dim index As Integer = InStrRev(fileName, System.IO.Path.DirectorySeparatorChar)
                        If index > 0 Then
                            tString = Mid(fileName, index + 1)
                        Else
                            tString = fileName
                        End If

                        WriteSQLErrorToLogFile("Error When Running SQL Script(" & tString & ") ." & vbLf & sqlString, ex.ToString, threadNo)
                    End Try
                End If

            End While
            sr.Close()
            fs.Close()
        Catch ex As Exception
            WriteSQLErrorToLogFile("Error When Running SQL Script.", ex.ToString, threadNo)
            tranx.Rollback()
            ocon.Close()
            RunPatchSQLScript = False
            Exit Function
        End Try

        tranx.Commit()
        ocon.Close()
        RunPatchSQLScript = True

    End Function

End Module

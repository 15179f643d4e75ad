Imports System.Data.OleDb

''' <summary>
''' A module holding the shared helpers that run SQL against an Access database file.
''' </summary>
Module SQLforAccess
    Public Sub AccessSQL(SQL As String, DBName As String)

        Dim strconnection As String = CYNORENMobileDBBuild.connectionstring & DBName & ";"

        Using connection As New OleDbConnection(strconnection)
            ExecuteSQL(SQL, connection)
        End Using

    End Sub

    ''' <summary>
    ''' Errors never propagate from here; a failure only adds one to the shared ErrorCount and
    ''' is logged, so callers must check that counter.
    ''' </summary>
    Public Sub ExecuteSQL(SQL As String, connection As OleDbConnection)
        Try
            If connection.State <> ConnectionState.Open Then connection.Open()

            Using command As New OleDbCommand(SQL, connection)
                command.ExecuteNonQuery()
            End Using
        Catch myerror As Exception
            CYNORENMobileDBBuild.ErrorCount += 1
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "DB Build Failed " & myerror.Message, LogLevel.Error)
        End Try
    End Sub

    Public Sub ExecuteMultipleSQL(sqlCommands As IEnumerable(Of String), DBName As String) 'Used when preparing full volunteer access database ready for first use

        Dim strconnection As String = CYNORENMobileDBBuild.connectionstring & DBName & ";"

        Try
            Using connection As New OleDbConnection(strconnection)
                ' One connection serves every command; ExecuteSQL sees it open and does not reopen
                ' it.
                connection.Open()

                For Each sql As String In sqlCommands
                    ExecuteSQL(sql, connection)
                    ' The counter is not reset here, so a nonzero value left from an earlier call
                    ' stops the loop after its first command.
                    If CYNORENMobileDBBuild.ErrorCount > 0 Then Exit For 'Will stop builds if any command FAILS
                Next
            End Using

        Catch myerror As Exception
            ' Reached when opening fails, which counts as a failed build too.
            CYNORENMobileDBBuild.ErrorCount += 1
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "DB Build Failed " & myerror.Message, LogLevel.Error)
        End Try
    End Sub

End Module

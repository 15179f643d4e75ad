' Returns True if a response stream from a public web page opens, and False on any exception.
Imports System.Net

Module InternetCheck

    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client As New WebClient()
                Using stream As IO.Stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function


End Module

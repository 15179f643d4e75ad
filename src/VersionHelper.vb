' Reads the AssemblyFileVersion text of the assembly holding this code and returns it unparsed.
Imports System.Reflection

Public Class VersionHelper
    ' Helper for version retrieval
    Public Shared Function GetVersion() As String
        Return Assembly.GetExecutingAssembly().GetCustomAttribute(Of AssemblyFileVersionAttribute)().Version
    End Function
End Class

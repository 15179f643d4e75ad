' Copies every row of the CYNORENMobile table into a JSON file. An OLE DB reader walks the rows,
' and each row becomes a dictionary of column name to value. Newtonsoft.Json then serializes the
' whole list, which is written out in one call.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports Newtonsoft.Json

Module ExportToJson
    Public Sub ExportCYNORENMobileToJson(DBName As String, OutputFile As String)
        Try
            Dim query As String = "SELECT AircraftID, Aircraft, ModeS, ModeSCountry, Registration, ICAOTypecode, SerialNo, RegisteredOwners, OperatorFlagCode, MuseumLocation, FKnonefield, FKCMXO, LastModified FROM CYNORENMobile"
            Using connection As New OleDbConnection(CYNORENMobileDBBuild.connectionstring & DBName & ";")
                connection.Open()
                Using command As New OleDbCommand(query, connection)
                    Using reader As OleDbDataReader = command.ExecuteReader()
                        Dim tableData As New List(Of Dictionary(Of String, Object))()
                        While reader.Read()
                            Dim row As New Dictionary(Of String, Object)()
                            For i As Integer = 0 To reader.FieldCount - 1
                                ' Database nulls become Nothing so they serialize as JSON null
                                ' rather than as a DBNull object. Keys follow the column order and
                                ' names of the SELECT.
                                row.Add(reader.GetName(i), If(reader.IsDBNull(i), Nothing, reader.GetValue(i)))
                            Next
                            tableData.Add(row)
                        End While
                        Dim json As String = JsonConvert.SerializeObject(tableData, Formatting.Indented)
                        ' UTF8Encoding(False) writes no byte order mark. Any existing file is
                        ' replaced, and an empty table produces the JSON text "[]".
                        File.WriteAllText(OutputFile, json, New UTF8Encoding(False))
                        Logger.Log(CYNORENMobileDBBuild.logfilepath, "JSON Export Successful", LogLevel.Info)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' A failed export adds one to ErrorCount. No exception reaches the caller.
            CYNORENMobileDBBuild.ErrorCount += 1
            Logger.Log(CYNORENMobileDBBuild.logfilepath, "JSON Export Failed", LogLevel.Error)
            Logger.Log(CYNORENMobileDBBuild.logfilepath, ex.Message, LogLevel.Error)
        End Try
    End Sub
End Module

' Loads the JSON array of records that the last log load could not insert, shows one record at a
' time in text boxes, and on Save writes the edited list back, or deletes the file when no records
' remain. records holds the parsed objects and currentIndex the one on screen. Typed edits reach a
' record only when StoreRecord runs, which Previous, Next and Save do before they move or write.
' Delete works in memory only, and Close discards everything, because only Save touches the disk.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Edits the log records that Process Logs could not load (LastFailedRecords.json). The next Process
''' Logs run tries the saved records again.
''' </summary>
Public Class FailedRecordsEditor

    ''' <summary>
    ''' LogLoad reads this same path as its failed records and rewrites it after each run, so
    ''' records saved here are retried by the next run.
    ''' </summary>
    Private ReadOnly filePath As String = Path.Combine(My.Settings.DataFolder, "LastFailedRecords.json")
    Private records As New List(Of JObject)()
    Private currentIndex As Integer = 0

    Public Sub New()
        InitializeComponent()
        LoadFailedRecords()
    End Sub

    Private Sub LoadFailedRecords()
        Try
            If File.Exists(filePath) Then
                ' A missing file leaves records empty. Array entries that are not objects are
                ' dropped by OfType, so they vanish on the next Save. JSON that cannot be parsed
                ' lands in the Catch.
                records = JArray.Parse(File.ReadAllText(filePath, Encoding.UTF8)).OfType(Of JObject)().ToList()
            End If

            If records.Count = 0 Then
                ' The second File.Exists tells a missing file apart from one that holds an empty
                ' array.
                lblStatus.Text = If(File.Exists(filePath), "Failed records file is empty", "No failed records file found")
                lblStatus.ForeColor = Color.Gray
                ShowNoRecords()
                btnSave.Enabled = False
            Else
                lblStatus.Text = $"Found {records.Count} failed record(s)"
                lblStatus.ForeColor = Color.DarkOrange
                DisplayRecord(0)
            End If

        Catch ex As Exception
            lblStatus.Text = $"Error loading failed records: {ex.Message}"
            lblStatus.ForeColor = Color.Red
            ShowNoRecords()
            btnSave.Enabled = False
        End Try
    End Sub

    ' Empties the boxes and disables browsing and Delete.
    Private Sub ShowNoRecords()
        lblRecordNumber.Text = "No failed records"
        For Each box As TextBox In fieldBoxes.Values
            box.Text = ""
        Next
        txtFailReason.Text = ""
        btnPrevious.Enabled = False
        btnNext.Enabled = False
        btnDelete.Enabled = False
    End Sub

    Private Sub DisplayRecord(index As Integer)
        currentIndex = index
        ' Callers keep index in range: Previous and Next are enabled only when a neighbouring
        ' record exists, and Delete clamps the index with Math.Min.
        Dim record As JObject = records(index)
        lblRecordNumber.Text = $"Record {index + 1} of {records.Count}"
        For Each key As String In FieldKeys
            ' A key the record lacks shows as an empty box. txtFailReason only displays the
            ' reason, because StoreRecord never copies it back.
            fieldBoxes(key).Text = If(record(key)?.ToString(), "")
        Next
        txtFailReason.Text = If(record("failReason")?.ToString(), "")

        btnPrevious.Enabled = (index > 0)
        btnNext.Enabled = (index < records.Count - 1)
        btnDelete.Enabled = True
        btnSave.Enabled = True
    End Sub

    ' Keeps the edits of the shown record. A key the record lacks is added only when a value was typed.
    Private Sub StoreRecord()
        ' After Delete empties the list, currentIndex is still 0 while Count is 0, so the call
        ' from Save returns here instead of indexing.
        If currentIndex >= records.Count Then Return
        Dim record As JObject = records(currentIndex)
        For Each key As String In FieldKeys
            ' Example: a record without notes and with an empty box stays without notes, while
            ' notes "x" cleared to "" is stored as "". Every key already present is rewritten as a
            ' string, numbers included.
            If record(key) IsNot Nothing OrElse fieldBoxes(key).Text <> "" Then
                record(key) = fieldBoxes(key).Text
            End If
        Next
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As EventArgs)
        StoreRecord()
        DisplayRecord(currentIndex - 1)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs)
        StoreRecord()
        DisplayRecord(currentIndex + 1)
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        records.RemoveAt(currentIndex)
        If records.Count = 0 Then
            lblStatus.Text = "All failed records deleted. Save to remove the file."
            lblStatus.ForeColor = Color.Green
            ' ShowNoRecords leaves Save enabled, so Save can still remove the file.
            ShowNoRecords()
        Else
            ' Example: with 3 records, deleting index 2 shows index 1 as record 2 of 2, and
            ' deleting index 0 shows the former second record at index 0.
            DisplayRecord(Math.Min(currentIndex, records.Count - 1))
            lblStatus.Text = $"Record deleted. {records.Count} record(s) remaining."
            lblStatus.ForeColor = Color.Green
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        Try
            StoreRecord()
            If records.Count = 0 Then
                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If
            Else
                ' The file is written as UTF-8 without a byte order mark, the same form LogLoad
                ' writes.
                File.WriteAllText(filePath, New JArray(records).ToString(Newtonsoft.Json.Formatting.Indented), New UTF8Encoding(False))
            End If
            ' The dialog closes only after a successful write; after an error it stays open and
            ' shows the message.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Error saving failed records: {ex.Message}", LogLevel.[Error])
            lblStatus.Text = $"Error saving failed records: {ex.Message}"
            lblStatus.ForeColor = Color.Red
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class

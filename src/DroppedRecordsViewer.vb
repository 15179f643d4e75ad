' Shows the discarded aircraft records kept as a JSON array in DroppedRecords.json under the
' configured data folder, one at a time, and lets the user page through them, delete one, or wipe
' the whole file. The constructor loads the file into the records list, and DisplayRecord fills
' the text boxes from a record, moves currentIndex and sets the navigation buttons. Delete changes
' the list first, then rewrites the file through SaveDroppedRecords and puts the record back if
' that write throws. Clear deletes the file outright and closes the dialog with an OK result.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class DroppedRecordsViewer

    ''' <summary>
    ''' Parsed record objects in file order. Delete and save work on this list, so after a
    ''' successful save it matches the file.
    ''' </summary>
    Private records As New List(Of JObject)()
    ''' <summary>
    ''' Zero-based position of the shown record. DisplayRecord only changes it to an index inside
    ''' the list.
    ''' </summary>
    Private currentIndex As Integer = 0

    Public Sub New()
        Me.Text = "Discarded Records Viewer"
        Me.Size = New Size(800, 700)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        InitializeComponent()
        ' Runs after InitializeComponent because loading writes into the labels, text boxes and
        ' buttons that call creates.
        LoadDroppedRecords()
    End Sub

    Private Sub LoadDroppedRecords()
        Try
            Dim filePath As String = Path.Combine(My.Settings.DataFolder, "DroppedRecords.json")

            If Not File.Exists(filePath) Then
                lblStatus.Text = "No discarded records file found"
                lblStatus.ForeColor = Color.Gray
                lblRecordNumber.Text = "No discarded records"
                ClearAllFields()
                btnPrevious.Enabled = False
                btnNext.Enabled = False
                btnClear.Enabled = False
                btnDelete.Enabled = False
                Return
            End If

            Dim jsonContent As String = File.ReadAllText(filePath, Encoding.UTF8)
            Dim jsonArray As JArray = JArray.Parse(jsonContent)

            ' OfType keeps only object elements, so an array such as [ {...}, 5, {...} ] gives two
            ' records. A root that is not an array makes Parse throw, and the catch below reports
            ' it.
            records = jsonArray.OfType(Of JObject)().ToList()

            If records.Count = 0 Then
                lblStatus.Text = "Discarded records file is empty"
                lblStatus.ForeColor = Color.Gray
                lblRecordNumber.Text = "No discarded records"
                ClearAllFields()
                btnPrevious.Enabled = False
                btnNext.Enabled = False
                btnClear.Enabled = False
                btnDelete.Enabled = False
            Else
                lblStatus.Text = $"Found {records.Count} discarded record(s)"
                lblStatus.ForeColor = Color.DarkOrange
                currentIndex = 0
                ' Showing index 0 also sets Previous off and enables Next only when there is a
                ' second record.
                DisplayRecord(0)
            End If

        Catch ex As Exception
            lblStatus.Text = $"Error loading discarded records: {ex.Message}"
            lblStatus.ForeColor = Color.Red
            MessageBox.Show($"Error loading discarded records: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Empties every record field. Each box is checked for Nothing first, so a missing control is
    ''' skipped instead of throwing.
    ''' </summary>
    Private Sub ClearAllFields()
        If txtAircraftID IsNot Nothing Then txtAircraftID.Text = ""
        If txtRegistration IsNot Nothing Then txtRegistration.Text = ""
        If txtAircraft IsNot Nothing Then txtAircraft.Text = ""
        If txtDate IsNot Nothing Then txtDate.Text = ""
        If txtLocation IsNot Nothing Then txtLocation.Text = ""
        If txtOperator IsNot Nothing Then txtOperator.Text = ""
        If txtUnit IsNot Nothing Then txtUnit.Text = ""
        If txtAcCode IsNot Nothing Then txtAcCode.Text = ""
        If txtTailCode IsNot Nothing Then txtTailCode.Text = ""
        If txtAircraftName IsNot Nothing Then txtAircraftName.Text = ""
        If txtSpecialMarks IsNot Nothing Then txtSpecialMarks.Text = ""
        If txtFalseReg IsNot Nothing Then txtFalseReg.Text = ""
        If txtFleetNo IsNot Nothing Then txtFleetNo.Text = ""
        If txtSerialNo IsNot Nothing Then txtSerialNo.Text = ""
        If txtMpdo IsNot Nothing Then txtMpdo.Text = ""
        If txtNotes IsNot Nothing Then txtNotes.Text = ""
        If txtDropReason IsNot Nothing Then txtDropReason.Text = ""
    End Sub

    Private Sub DisplayRecord(index As Integer)
        ' An index outside the list does nothing, so the screen and currentIndex keep their
        ' previous values.
        If records.Count <> 0 AndAlso index >= 0 AndAlso index < records.Count Then
            currentIndex = index
            Dim record As JObject = records(index)

            ' Update record number
            lblRecordNumber.Text = $"Record {index + 1} of {records.Count}"

            ' Populate all fields
            txtAircraftID.Text = If(record("AircraftID")?.ToString(), "")
            ' The JObject indexer returns Nothing for a key that is absent, and If then gives an
            ' empty string. Keys must match exactly in case, for example "AircraftID" and
            ' "SerialNo" with capitals and the rest camelCase.
            txtRegistration.Text = If(record("registration")?.ToString(), "")
            txtAircraft.Text = If(record("aircraft")?.ToString(), "")
            txtDate.Text = If(record("date")?.ToString(), "")
            txtLocation.Text = If(record("location")?.ToString(), "")
            txtOperator.Text = If(record("operator")?.ToString(), "")
            txtUnit.Text = If(record("unit")?.ToString(), "")
            txtAcCode.Text = If(record("acCode")?.ToString(), "")
            txtTailCode.Text = If(record("tailCode")?.ToString(), "")
            txtAircraftName.Text = If(record("aircraftName")?.ToString(), "")
            txtSpecialMarks.Text = If(record("specialMarks")?.ToString(), "")
            txtFalseReg.Text = If(record("falseReg")?.ToString(), "")
            txtFleetNo.Text = If(record("fleetNo")?.ToString(), "")
            txtSerialNo.Text = If(record("SerialNo")?.ToString(), "")
            txtMpdo.Text = If(record("mpdo")?.ToString(), "")
            txtNotes.Text = If(record("notes")?.ToString(), "")
            ' This is the only field with a non-empty default. A record without dropReason shows
            ' "Duplicate record".
            txtDropReason.Text = If(record("dropReason")?.ToString(), "Duplicate record")

            ' Update button states
            btnPrevious.Enabled = (index > 0)
            ' With 3 records, index 2 shows "Record 3 of 3", enables Previous and disables Next.
            ' Index 0 does the reverse.
            btnNext.Enabled = (index < records.Count - 1)
            btnClear.Enabled = (records.Count > 0)
            btnDelete.Enabled = (records.Count > 0)
        End If
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As EventArgs)
        If currentIndex > 0 Then
            DisplayRecord(currentIndex - 1)
        End If
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs)
        ' The bound check repeats DisplayRecord's range rule, so a click at the last record leaves
        ' the display unchanged.
        If currentIndex < records.Count - 1 Then
            DisplayRecord(currentIndex + 1)
        End If
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs)
        Dim result = MessageBox.Show($"Are you sure you want to clear all {records.Count} discarded records? This action cannot be undone.",
                                    "Clear Discarded Records", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        If result = DialogResult.Yes Then
            Try
                Dim filePath As String = Path.Combine(My.Settings.DataFolder, "DroppedRecords.json")
                ' The list and screen are reset only when the file exists. Otherwise the confirmed
                ' click leaves everything as it is.
                If File.Exists(filePath) Then
                    File.Delete(filePath)

                    records.Clear()
                    currentIndex = 0

                    lblStatus.Text = "All discarded records have been cleared"
                    lblStatus.ForeColor = Color.Green
                    lblRecordNumber.Text = "No discarded records"

                    ' Clear all fields
                    ClearAllFields()

                    btnPrevious.Enabled = False
                    btnNext.Enabled = False
                    btnClear.Enabled = False
                    btnDelete.Enabled = False

                    MessageBox.Show("All discarded records have been cleared.", "Cleared", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    ' Closing with OK tells the caller the stored records changed. btnClose_Click
                    ' returns the same result.
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                End If

            Catch ex As Exception
                MessageBox.Show($"Error clearing discarded records: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        ' Nothing is deleted when the list is empty or the index is out of range. This guards the
        ' records(currentIndex) lookups in the prompt.
        If records.Count = 0 OrElse currentIndex < 0 OrElse currentIndex >= records.Count Then
            Return
        End If

        Dim result = MessageBox.Show($"Are you sure you want to delete record {currentIndex + 1} of {records.Count}?" & vbCrLf &
                                    $"Registration: {records(currentIndex)("registration")?.ToString()}" & vbCrLf &
                                    $"Aircraft: {records(currentIndex)("aircraft")?.ToString()}",
                                    "Delete Record", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

        If result = DialogResult.Yes Then
            ' Kept so the catch can reinsert the same object at the same position.
            Dim removedRecord = records(currentIndex)
            Try
                ' Remove the record
                records.RemoveAt(currentIndex)

                ' Save the updated list
                SaveDroppedRecords()

                ' Refresh display
                If records.Count = 0 Then
                    lblStatus.Text = "All discarded records have been cleared"
                    lblStatus.ForeColor = Color.Green
                    lblRecordNumber.Text = "No discarded records"
                    ClearAllFields()
                    btnPrevious.Enabled = False
                    btnNext.Enabled = False
                    btnClear.Enabled = False
                    btnDelete.Enabled = False
                Else
                    ' Adjust current index if necessary
                    If currentIndex >= records.Count Then
                        currentIndex = records.Count - 1
                    End If
                    ' Deleting the last of 3 records (index 2) leaves 2, and the index moves to 1,
                    ' showing "Record 2 of 2". Deleting a middle record keeps the index, so the
                    ' following record slides into view.
                    DisplayRecord(currentIndex)

                    lblStatus.Text = $"Record deleted. {records.Count} record(s) remaining."
                    lblStatus.ForeColor = Color.Green
                End If

            Catch ex As Exception
                ' The file still holds the record, so it is kept in the list as well.
                records.Insert(currentIndex, removedRecord)
                MessageBox.Show($"Error deleting record: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the records list back to DroppedRecords.json, creating the data folder if needed. An
    ''' empty list removes the file, so the next load reports that no file was found.
    ''' </summary>
    Private Sub SaveDroppedRecords()
        Try
            Dim filePath As String = Path.Combine(My.Settings.DataFolder, "DroppedRecords.json")
            Dim dataFolder As String = My.Settings.DataFolder

            ' Ensure directory exists
            If Not Directory.Exists(dataFolder) Then
                Directory.CreateDirectory(dataFolder)
            End If

            ' Convert to JSON
            Dim jsonArray As New JArray()
            For Each record In records
                jsonArray.Add(record)
            Next

            ' Delete the file if array is empty
            If jsonArray.Count = 0 Then
                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If
            Else
                ' Indented JSON without a byte order mark. The whole file is replaced by the
                ' current list.
                File.WriteAllText(filePath, jsonArray.ToString(Newtonsoft.Json.Formatting.Indented),
                                 New UTF8Encoding(False))
            End If

        Catch ex As Exception
            Logger.Log(CYNORENMobileDBBuild.logfilepath, $"Error saving dropped records: {ex.Message}", LogLevel.[Error])
            ' The error is logged and then rethrown, so btnDelete_Click's catch runs and restores
            ' the removed record.
            Throw
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        ' Closing always returns OK, whether or not anything was changed.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

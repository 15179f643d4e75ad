' Tests for FailedRecordsEditor and DroppedRecordsViewer, which page through the records in
' LastFailedRecords.json or DroppedRecords.json, let them be edited or deleted, and write the
' result back. The editor is also reached from the main form's button, which is shown only while
' the file exists. ThreeRecords serves as input for both kinds of file.
Imports Newtonsoft.Json.Linq
Imports TelviVik

Public Class RecordsReviewTests
    Private ReadOnly failedFile As String
    Private ReadOnly droppedFile As String
    ''' <summary>
    ''' Three records: one with a missing aircraft and two with invalid dates, so the tests can
    ''' edit, delete and keep records in different places.
    ''' </summary>
    Private Const ThreeRecords As String = "[{""AircraftID"": 99, ""registration"": ""G-ONE"", ""date"": ""2024-07-01"", ""failReason"": ""Aircraft not found""},
        {""AircraftID"": 1, ""registration"": ""G-TWO"", ""date"": ""bad"", ""failReason"": ""Invalid date""},
        {""AircraftID"": 1, ""registration"": ""G-THREE"", ""date"": ""worse"", ""failReason"": ""Invalid date""}]"

    Public Sub New()
        ResetData()
        failedFile = Path.Combine(DataFolder, "LastFailedRecords.json")
        droppedFile = Path.Combine(DataFolder, "DroppedRecords.json")
    End Sub

    Private Sub Click(form As Form, button As String)
        Field(Of Button)(form, button).PerformClick()
    End Sub

    <Fact>
    Public Sub FailedRecordsEditor_KeepsEditsAcrossRecordsAndSavesThem()
        File.WriteAllText(failedFile, ThreeRecords)
        Using editor As New FailedRecordsEditor()
            editor.Show()
            ' One text box per field name, reused for every record. Edits must therefore be stored
            ' when the user pages away.
            Dim boxes = Field(Of Dictionary(Of String, TextBox))(editor, "fieldBoxes")
            Assert.Equal("Record 1 of 3", Field(Of Label)(editor, "lblRecordNumber").Text)
            ' The first record's AircraftID is edited and the second record's date is fixed.
            ' Deleting the third leaves two, with the second shown as "Record 2 of 2".
            boxes("AircraftID").Text = "2"
            Click(editor, "btnNext")
            boxes("date").Text = "2024-07-02"
            Click(editor, "btnNext")
            Click(editor, "btnDelete")
            Assert.Equal("Record 2 of 2", Field(Of Label)(editor, "lblRecordNumber").Text)
            Click(editor, "btnPrevious")
            ' Going back shows the first record with its edit kept.
            Assert.Equal("2", boxes("AircraftID").Text)
            Click(editor, "btnSave")
            Assert.Equal(DialogResult.OK, editor.DialogResult)
        End Using
        Dim saved As JArray = JArray.Parse(File.ReadAllText(failedFile))
        ' failReason is not compared. Only the edited fields and the order of the saved records
        ' matter.
        Assert.Equal({"2|G-ONE|2024-07-01", "1|G-TWO|2024-07-02"}, saved.Select(Function(r) $"{r("AircraftID")}|{r("registration")}|{r("date")}"))
    End Sub

    <Fact>
    Public Sub FailedRecordsEditor_DeletingTheLastRecordRemovesTheFileAndTheButton()
        File.WriteAllText(failedFile, "[{""AircraftID"": 99, ""date"": ""2024-07-01"", ""failReason"": ""Aircraft not found""}]")
        Using form As New CYNORENMobileDBBuild()
            form.Show()
            Assert.True(form.btnFailedRecords.Visible)
            ' The editor opens as a dialog. Delete removes its only record, and Save must then
            ' delete the file and hide the main form's button.
            AnsweringDialogs(Sub() form.btnFailedRecords.PerformClick(), "Delete", "Save")
            Assert.False(File.Exists(failedFile))
            Assert.False(form.btnFailedRecords.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub FailedRecordsEditor_WithoutAFile_OffersOnlyClose()
        Using editor As New FailedRecordsEditor()
            ' The constructor alone, without Show, already sets the state for a missing file.
            Assert.Equal("No failed records file found", Field(Of Label)(editor, "lblStatus").Text)
            Assert.False({"btnPrevious", "btnNext", "btnDelete", "btnSave"}.Any(Function(b) Field(Of Button)(editor, b).Enabled))
            Assert.True(Field(Of Button)(editor, "btnClose").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub DroppedRecordsViewer_BrowsesDeletesOneAndClearsAll()
        File.WriteAllText(droppedFile, ThreeRecords.Replace("failReason", "dropReason"))
        Using viewer As New DroppedRecordsViewer()
            viewer.Show()
            Click(viewer, "btnNext")
            Assert.Equal("G-TWO", Field(Of TextBox)(viewer, "txtRegistration").Text)
            ' Delete asks for one Yes confirmation and removes only the record shown, the second
            ' one.
            Assert.Single(AnsweringDialogs(Sub() Click(viewer, "btnDelete"), "Yes"))
            Assert.Equal({"G-ONE", "G-THREE"}, JArray.Parse(File.ReadAllText(droppedFile)).Select(Function(r) CStr(r("registration"))))
            ' Clear asks for Yes and then confirms with OK. It removes the whole file.
            AnsweringDialogs(Sub() Click(viewer, "btnClear"), "Yes", "OK")
            Assert.False(File.Exists(droppedFile))
        End Using
    End Sub
End Class

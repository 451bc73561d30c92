' Each job through Form1 and TiTaN.Gender, against the SQL Server stand-in that run.sh starts.
Imports System.Data
Imports System.Windows.Forms
Imports SampleTiTaNClasses
Imports SampleTiTaNClasses.TiTaN
Imports Xunit

''' <summary>
''' Runs each test on a fresh, shown Form1 and Gender, since xUnit builds the class for every test
''' and disposes it afterwards, while the server's rows persist from test to test. Tests that touch
''' row 3 therefore call Arrange first to fix whether it exists. Buttons are clicked by control
''' name, and the grid's DataView is read back by Genderid.
''' </summary>
Public Class GenderJobsTests
    Implements IDisposable

    Private ReadOnly form As New Form1()
    Private ReadOnly data As New Gender()
    ''' <summary>
    ''' Key 3 lies beyond the seeded ids 1 and 2, so the seeded rows are never changed.
    ''' </summary>
    Private ReadOnly row3 As New Gender With {.GenderGenderid = 3, .GenderGender = "male2", .GenderNotes = ""}

    Public Sub New()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ' Leaves row 3 out of the table, or in it as 'male2'.
    Private Sub Arrange(withRow3 As Boolean)
        ' The delete comes first so that the insert cannot hit a duplicate key, and deleting an
        ' absent row only affects zero rows.
        data.GenderDelete(row3)
        If withRow3 Then data.GenderInsert(row3)
    End Sub

    Private Function Click(name As String) As DataView
        CType(form.Controls(name), Button).PerformClick()
        Return CType(CType(form.Controls("DataGrid1"), DataGrid).DataSource, DataView)
    End Function

    Private Function GenderOf(rows As DataView, id As Integer) As Object
        ' This searches the underlying table rather than the view, so any RowFilter on the view is
        ' ignored.
        Dim found As DataRow() = rows.Table.Select("Genderid = " & id)
        Return If(found.Length = 0, Nothing, found(0)("Gender"))
    End Function

    <Fact>
    Public Sub SelectListsTheSeededRows()
        Dim rows As DataView = Click("btnSelect")
        Assert.Equal("male", GenderOf(rows, 1))
        Assert.Equal("female", GenderOf(rows, 2))
    End Sub

    <Fact>
    Public Sub InsertAddsRow3()
        Arrange(False)
        Assert.Equal("male2", GenderOf(Click("btnInsert"), 3))
    End Sub

    <Fact>
    Public Sub UpdateChangesRow3()
        Arrange(True)
        Assert.Equal("female2", GenderOf(Click("btnUpdate"), 3))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRow3()
        Arrange(True)
        Assert.Null(GenderOf(Click("btnDelete"), 3))
    End Sub

    <Fact>
    Public Sub SelectAllAppliesTheSortExpression()
        Arrange(False)
        Dim rows As DataView = data.GenderSelectAll(New Gender With {.SortExpression = "Gender ASC"})
        ' The server returns rows in key order (male, female), so seeing female first shows that
        ' the SortExpression was applied.
        Assert.Equal({"female", "male"}, rows.Cast(Of DataRowView).Select(Function(r) r("Gender")))
    End Sub

    <Fact>
    Public Sub InsertOfAnExistingIdCarriesTheDuplicateKeyMessage()
        Arrange(True)
        ' xUnit's Throws requires exactly Exception, not a subclass such as SqlException.
        Dim failure As Exception = Assert.Throws(Of Exception)(Function() data.GenderInsert(row3))
        Assert.Contains("duplicate key", failure.Message)
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteOfAMissingIdReturnZeroOnTheInstanceCalled()
        Arrange(False)
        ' The value 9 is a marker: reading 0 afterwards shows that the call wrote RowsAffected
        ' rather than leaving it unchanged.
        data.RowsAffected = 9
        Assert.Equal(0, data.GenderUpdate(row3))
        Assert.Equal(0, data.RowsAffected)
        data.RowsAffected = 9
        Assert.Equal(0, data.GenderDelete(row3))
        Assert.Equal(0, data.RowsAffected)
    End Sub

    <Fact>
    Public Sub NothingStringParameterIsNotSupplied()
        Arrange(False)
        row3.GenderNotes = Nothing
        Dim failure As Exception = Assert.Throws(Of Exception)(Function() data.GenderInsert(row3))
        Assert.Contains("expects parameter '@Notes'", failure.Message)
    End Sub

    <Fact>
    Public Sub ButtonAfterTheEmptyGridHadTheFocus()
        form.Controls("DataGrid1").Focus()
        form.Controls("btnSelect").Focus()
        Assert.Equal("male", GenderOf(Click("btnSelect"), 1))
    End Sub

End Class

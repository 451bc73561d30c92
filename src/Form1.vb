' A Windows Forms window that runs fixed read, insert, update and delete calls through the Gender
' class and shows the gender table in a DataGrid. Each button handler fills one Gender instance
' with parameter values and calls the data method on a second instance. It then rebinds the grid
' to a fresh GenderSelectAll view so the grid shows the table after the change. Insert, update and
' delete all use the hard-coded id 3, and any exception is reported only as a message box.
Option Strict On

Imports System.Data.SqlClient
Imports System.ComponentModel
Imports SampleTiTaNClasses.TiTaN

Partial Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Mono's DataGrid fails on leaving focus while it has no DataSource.
        DataGrid1.DataSource = New DataTable

    End Sub

    ''' <summary>
    ''' STAThread puts the UI thread in a single-threaded apartment, as Windows Forms controls
    ''' require; Run blocks until this form closes.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    Private Sub btnSelect_Click(ByVal sender As Object, ByVal e As _
   System.EventArgs) Handles btnSelect.Click
        Dim objParameterClass As New Gender
        Dim objGetData As New Gender
        Try
            ' The parameter object leaves SortExpression unset, so the view is bound in the order
            ' the stored procedure returned.
            DataGrid1.DataSource = objGetData.GenderSelectAll(objParameterClass)
        Catch myException As Exception
            MsgBox(myException.Message)
        End Try
    End Sub

    Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsert.Click
        Dim cls As New Gender
        Dim getdata As New Gender
        Try
            cls.GenderGenderid = 3
            cls.GenderGender = "male2"
            cls.GenderNotes = "this is male2 because male already exist"

            getdata.GenderInsert(cls)
            ' The grid is refilled from the database rather than updated locally, so it shows
            ' whatever the procedure actually stored.
            DataGrid1.DataSource = getdata.GenderSelectAll(cls)
        Catch eEX As Exception
            MsgBox(eEX.Message)
        End Try

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim cls As New Gender
        Dim getdata As New Gender
        Try
            cls.GenderGenderid = 3
            cls.GenderGender = "female2"
            cls.GenderNotes = "i will change the value of the table we added in the previous sub"

            getdata.GenderUpdate(cls)
            DataGrid1.DataSource = getdata.GenderSelectAll(cls)
        Catch eEX As Exception
            MsgBox(eEX.Message)
        End Try

    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim cls As New Gender
        Dim getdata As New Gender
        Try
            ' Only the id matters for a delete; GenderDelete sends no name or notes.
            cls.GenderGenderid = 3

            getdata.GenderDelete(cls)
            DataGrid1.DataSource = getdata.GenderSelectAll(cls)
        Catch eEX As Exception
            MsgBox(eEX.Message)
        End Try

    End Sub
End Class

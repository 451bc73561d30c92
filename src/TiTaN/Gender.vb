' Holds one gender record's fields and runs the SQL Server stored procedures that read and change
' the gender table. A Gender instance plays two roles: one carries parameter values (id, name,
' notes, sort expression), and another runs the methods that read them. Each method builds its own
' connection from the shared connection string, runs one stored procedure, and disposes the
' connection and command in Finally. The write methods return the server's affected-row count and
' also keep it in RowsAffected on the executing instance, not on the parameter instance. Failures
' are rethrown as a plain Exception that carries only the original message.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System


Namespace TiTaN
Public Class Gender

#Region "Private Read-only connection string"

    ''' <summary>
    ''' Integrated security connects with the Windows account of the running process, so no user
    ''' name or password is stored here.
    ''' </summary>
    Private Const strConnectionString As String = "workstation id=local;packet size=4096;integrated security=SSPI;initial catalog=gender;persist security info=False"

#End Region

#Region "Public Methods in order to Connect to SQL"

    ''' <summary>
    ''' Shared, so every instance and every method connects to the same database.
    ''' </summary>
    Public Shared ReadOnly Property GeneralConnectionString() As String
        Get
            Return strConnectionString
        End Get
    End Property

#End Region

#Region "Private Declaration variables for Save procedures"

    Private iGenderGenderid As Integer
    Private strGenderGender As String
    Private strGenderNotes As String
    ''' <summary>
    ''' Read only by GenderSelectAll, which assigns it to DataView.Sort, e.g. "Gender DESC".
    ''' </summary>
    Private strSortExpression As String
    ''' <summary>
    ''' Overwritten by each insert, update or delete run on this instance.
    ''' </summary>
    Private iRowsAffected As Integer

#End Region

#Region "Public Accessor for the private sort expression used to sort grids in Ascending or Descending order"

    Public Property SortExpression() As String
        Get
            Return strSortExpression
        End Get
        Set(ByVal Value As String)
            strSortExpression = Value
        End Set
    End Property

#End Region

#Region "Public Get the number of RowsAffected in the SPROC if INSERT, UPDATE, DELETE"

    Public Property RowsAffected() As Integer
        Get
            Return iRowsAffected
        End Get
        Set(ByVal Value As Integer)
            iRowsAffected = Value
        End Set
    End Property

#End Region

#Region "Public Accessor and Modifier"

    Public Property GenderGenderid() As Integer
        Get
            Return iGenderGenderid
        End Get
        Set(ByVal Value As Integer)
            iGenderGenderid = Value
        End Set
    End Property

    Public Property GenderGender() As String
        Get
            Return strGenderGender
        End Get
        Set(ByVal Value As String)
            strGenderGender = Value
        End Set
    End Property

    Public Property GenderNotes() As String
        Get
            Return strGenderNotes
        End Get
        Set(ByVal Value As String)
            strGenderNotes = Value
        End Set
    End Property

#End Region

#Region "Gender SelectAll Method which counts on a class being passed for future use"

    ''' <summary>
    ''' SqlDataAdapter.Fill opens and closes the connection itself, which is why there is no
    ''' explicit Open here. The result is a DataView over the first table the procedure returns.
    ''' </summary>
    Public Function GenderSelectAll(ByVal parameterClass As Gender) As System.Data.DataView
        'database connection
        Dim objConnection As New SqlConnection(GeneralConnectionString)
        Dim objCommand As New SqlCommand()
        Dim sqlDtsetGender As New DataSet()
        ' Its Sort comes from parameterClass; an unset value keeps row order, and a column name
        ' that is not in the result throws, which reaches the Catch below.
        Dim sqlRowsview As New DataView()

        'data adapters data
        Dim objAdapter As New SqlDataAdapter()

        objCommand.Connection = objConnection
        objAdapter.SelectCommand = objCommand

        'try to get data from our data source
        Try
            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spGenderSelectAll"
            End With

            'fill the dataset
            objAdapter.Fill(sqlDtsetGender)

            'filter the data rows
            sqlRowsview.Table = sqlDtsetGender.Tables(0)

            'sort expression
            sqlRowsview.Sort = parameterClass.SortExpression

            ' The view keeps its own reference to the filled table, so the caller can still use it
            ' after the DataSet is disposed in Finally.
            Return sqlRowsview

        Catch eException As Exception
            ' Wrapping drops the original exception type and stack trace, so callers can tell
            ' failures apart only by their message text.
            Throw New Exception(eException.Message)
        Finally
            ' Finally also runs after the Return above, so the objects are released once the view
            ' has been handed back.
            objConnection.Dispose() : objCommand.Dispose() : sqlDtsetGender.Dispose() : objAdapter.Dispose()
            objConnection = Nothing : objCommand = Nothing : sqlDtsetGender = Nothing : objAdapter = Nothing
        End Try

    End Function

#End Region


#Region "Gender Update Method"

    ''' <summary>
    ''' Sends all three record fields to spGenderUpdate, which matches the parameters by name.
    ''' </summary>
    Public Function GenderUpdate(ByVal parameterClass As Gender) As Integer

        'database connection
        Dim objConnection As New SqlConnection()
        Dim objCommand As New SqlCommand()
        Try
            objConnection.ConnectionString = GeneralConnectionString
            objCommand.Connection = objConnection

            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spGenderUpdate"
                .Parameters.Add("@Genderid", SqlDbType.Int).Value = parameterClass.GenderGenderid
                .Parameters.Add("@Gender", SqlDbType.NVarChar).Value = parameterClass.GenderGender
                .Parameters.Add("@Notes", SqlDbType.NVarChar).Value = parameterClass.GenderNotes
            End With

            'open connection
            objConnection.Open()

            ' ExecuteNonQuery reports rows affected, or -1 if the procedure turns row counting off
            ' with SET NOCOUNT ON.
            RowsAffected = objCommand.ExecuteNonQuery()

            'close connection
            objConnection.Close()

            ' If the query throws, the explicit Close is skipped, but Dispose in Finally still
            ' closes the connection.
            Return RowsAffected

        Catch eException As Exception
            Throw New Exception(eException.Message)

        Finally
            objConnection.Dispose() : objCommand.Dispose()
            objConnection = Nothing : objCommand = Nothing
        End Try

    End Function

#End Region

#Region "Gender Insert Method"

    ''' <summary>
    ''' Same steps as GenderUpdate, but runs spGenderInsert. The caller supplies the id, so the
    ''' form's hard-coded 3 becomes the new row's key.
    ''' </summary>
    Public Function GenderInsert(ByVal parameterClass As Gender) As Integer

        'database connection
        Dim objConnection As New SqlConnection()
        Dim objCommand As New SqlCommand()
        Try
            objConnection.ConnectionString = GeneralConnectionString
            objCommand.Connection = objConnection

            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spGenderInsert"
                .Parameters.Add("@Genderid", SqlDbType.Int).Value = parameterClass.GenderGenderid
                .Parameters.Add("@Gender", SqlDbType.NVarChar).Value = parameterClass.GenderGender
                .Parameters.Add("@Notes", SqlDbType.NVarChar).Value = parameterClass.GenderNotes
            End With

            'open connection
            objConnection.Open()

            RowsAffected = objCommand.ExecuteNonQuery()

            'close connection
            objConnection.Close()

            Return RowsAffected

        Catch eException As Exception
            Throw New Exception(eException.Message)

        Finally
            objConnection.Dispose() : objCommand.Dispose()
            objConnection = Nothing : objCommand = Nothing
        End Try

    End Function

#End Region

#Region "Gender Delete Method"

    Public Function GenderDelete(ByVal parameterClass As Gender) As Integer

        'database connection
        Dim objConnection As New SqlConnection()
        Dim objCommand As New SqlCommand()
        Try
            objConnection.ConnectionString = GeneralConnectionString
            objCommand.Connection = objConnection

            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spGenderDelete"
                .Parameters.Add("@Genderid", SqlDbType.Int).Value = parameterClass.GenderGenderid
            End With

            'open connection
            objConnection.Open()

            RowsAffected = objCommand.ExecuteNonQuery()

            'close connection
            objConnection.Close()

            ' A count of 0 means the procedure changed no row, for example when no row has that
            ' id.
            Return RowsAffected

        Catch eException As Exception
            Throw New Exception(eException.Message)

        Finally
            objConnection.Dispose() : objCommand.Dispose()
            objConnection = Nothing : objCommand = Nothing
        End Try

    End Function

#End Region

End Class
End Namespace

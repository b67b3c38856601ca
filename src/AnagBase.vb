Imports System.Data.SqlClient
Imports TPSqlServer

''' <summary>
''' Base of the registries that hand their table layout over instead of writing the common
''' queries themselves: table, view, ID field, code field and the key fields of ItemList.
''' </summary>
Public MustInherit Class AnagBase
    Implements IDisposable

    ''' <summary>
    ''' Every query of this class goes through this connection. The constructor that takes DBParams
    ''' opens it, the other constructor leaves it Nothing, and Dispose sets it back to Nothing.
    ''' </summary>
    Protected _DBConn As SqlConnection = Nothing

    Private ReadOnly _TableName As String
    Private ReadOnly _ViewName As String
    Private ReadOnly _IDField As String
    Private ReadOnly _CodeField As String
    Private ReadOnly _KeyFields As String()

    ''' <summary>
    ''' Stores the table layout through the other constructor first, then opens the one connection
    ''' that ItemList, Count and GetItemCode all use.
    ''' </summary>
    Protected Sub New(DBParams As MSSqlServer.DBParameters, TableName As String, ViewName As String, IDField As String, CodeField As String, KeyFields As String())
        Me.New(TableName, ViewName, IDField, CodeField, KeyFields)

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Only records the layout and opens no connection, so _DBConn stays Nothing unless a derived
    ''' class sets it.
    ''' </summary>
    Protected Sub New(TableName As String, ViewName As String, IDField As String, CodeField As String, KeyFields As String())
        _TableName = TableName
        _ViewName = ViewName
        _IDField = IDField
        _CodeField = CodeField
        _KeyFields = KeyFields
    End Sub

    ''' <summary>
    ''' Filter and Sort are appended unchanged after WHERE and ORDER BY and must be valid SQL
    ''' over the view.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim Template As String = "SELECT {0} FROM {1}"
        ' A missing or empty field list selects every column. Otherwise the names are joined with
        ' commas, so {"Codice", "Descrizione"} gives SELECT Codice,Descrizione FROM followed by
        ' the view name.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Template = String.Format(Template, "*", _ViewName)
        Else
            Template = String.Format(Template, String.Join(",", Fields), _ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then
            Template &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            Template &= " ORDER BY " & Sort
        End If

        Dim MSDB As New MSSqlServer
        ' ItemList reads the view, while Count and GetItemCode read the table, so a Filter must
        ' name columns of whichever one is queried.
        Return MSDB.GetDataTable(Template, _DBConn, _KeyFields, 360)

    End Function

    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLQuery As String = String.Format("SELECT COUNT(*) FROM {0}", _TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= " WHERE " & Filter

        Return New MSSqlServer().ExecuteScalar(SQLQuery, _DBConn)
    End Function

    Public Function GetItemCode(ByVal ID As Integer) As String
        ' For ID 7 the text becomes SELECT TOP 1, then the code field FROM the table WHERE the ID
        ' field = 7. The integer is formatted straight into the query, so it needs no quoting.
        Dim SQLQuery As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", _CodeField, _TableName, _IDField, ID)
        Dim MSDB As New MSSqlServer
        ' Convert.ToString turns a Nothing or DBNull result into an empty string, so Trim never
        ' meets Nothing.
        Return Convert.ToString(MSDB.ExecuteScalar(SQLQuery, _DBConn)).Trim
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The connection is closed and released only if the first call passes disposing True;
        ' after that, disposedValue is set and later calls do nothing.
        If Not disposedValue Then
            If disposing AndAlso _DBConn IsNot Nothing Then
                _DBConn.Close()
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

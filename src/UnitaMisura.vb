' Reads unit-of-measure records from a single SQL Server table over one connection, which the
' constructor opens and Dispose releases. The public column-name constants are shared by the list
' query, the lookups and the row reader, so a column rename needs only one constant changed. The
' lookups by symbol, by code or by default flag return -1 when nothing matches. GetItem fills a
' structure that starts from its default values. Every query runs on the stored connection, so it
' works only after construction and before Dispose sets that connection to Nothing.
Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

Public Class UnitaMisura
  Implements IDisposable

  ''' <summary>
  ''' Assigned only in the constructor and released in Dispose; every query method passes it to the
  ''' helper.
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing


  Public Const TableName As String = "UnitaMisura"
  Public Const TableField_ID As String = "IDUnitaMisura"
  Public Const TableField_Codice As String = "Codice"
  Public Const TableField_Descrizione As String = "Descrizione"
  Public Const TableField_Sigla As String = "Sigla"
  Public Const TableField_SiglaUMRif As String = "SiglaUMRif"
  Public Const TableField_FLImballo As String = "FLImballo"
  Public Const TableField_FLUMVendCorpo As String = "FLUMVendCorpo"
  Public Const TableField_FLUMVendPeso As String = "FLUMVendPeso"
  Public Const TableField_FLUMVendLun As String = "FLUMVendLun"
  Public Const TableField_FLUMVendVol As String = "FLUMVendVol"
  Public Const TableField_FLQuantitaRichiesta As String = "FLQuantitaRichiesta"
  Public Const TableField_FLQtaMisuraRichiesta As String = "FLQtaMisuraRichiesta"
  Public Const TableField_FLDefault As String = "FLDefault"
  Public Const TableField_CoefConvUMRif As String = "CoefConvUMRif"
  Public Const TableField_Ordinamento As String = "Ordinamento"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"

  ''' <summary>
  ''' Holds one table row in memory; SetDefault gives the not-found state that GetItem returns when
  ''' no row matches.
  ''' </summary>
  Public Structure UnitaMisuraItem
    Dim ID As Integer
    Dim Codice As String
    Dim Descrizione As String
    Dim Sigla As String
    Dim SiglaUMRif As String
    Dim CoefConvUMRif As Decimal
    Dim Imballo As Boolean
    Dim UMVendCorpo As Boolean
    Dim UMVendPeso As Boolean
    Dim UMVendLun As Boolean
    Dim UMVendVol As Boolean
    Dim QuantitaRichiesta As Boolean
    Dim QtaMisuraRichiesta As Boolean
    Dim Predefinito As Boolean
    Dim TimeStamp As Object
    Public Sub SetDefault()
      ID = -1
      Codice = String.Empty
      Descrizione = String.Empty
      Sigla = String.Empty
      SiglaUMRif = String.Empty
      ' Defaults to 1, a neutral factor, rather than 0.
      CoefConvUMRif = 1
      Imballo = False
      UMVendCorpo = False
      UMVendPeso = False
      UMVendLun = False
      UMVendVol = False
      QuantitaRichiesta = False
      QtaMisuraRichiesta = False
      Predefinito = False

      TimeStamp = Nothing
    End Sub
  End Structure


  ''' <summary>
  ''' Builds the SELECT text; a Nothing or empty Fields array selects "*". Fields
  ''' {"Codice","Sigla"}, Filter "FLDefault = 1" and Sort "Ordinamento" give "SELECT Codice,Sigla
  ''' FROM UnitaMisura WHERE FLDefault = 1 ORDER BY Ordinamento". Filter and Sort are appended
  ''' verbatim, so callers must pass valid SQL fragments with any quoting already applied.
  ''' </summary>
  Function ItemList(Optional ByVal Fields() As String = Nothing,
                  Optional ByVal Filter As String = Nothing,
                  Optional ByVal Sort As String = Nothing) As DataTable


    Dim commandString As String = "SELECT {0} FROM {1}"

    If Fields Is Nothing OrElse Fields.Length = 0 Then
      commandString = String.Format(commandString, "*", TableName)
    Else
      commandString = String.Format(commandString, String.Join(",", Fields), TableName)
    End If

    ' Blank or whitespace-only values are skipped, so no empty WHERE or ORDER BY clause is
    ' produced.
    If Not String.IsNullOrWhiteSpace(Filter) Then
      commandString = commandString & " WHERE " & Filter
    End If

    If Not String.IsNullOrWhiteSpace(Sort) Then
      commandString = commandString & " ORDER BY " & Sort
    End If

    Dim sqlSr As New MSSqlServer

    Return sqlSr.GetDataTable(commandString, _DBConn, TableField_ID, 360)

  End Function

  Public Function GetItemIDBySigla(ByVal Sigla As String) As Integer
    ' Doubling single quotes keeps the value inside the SQL literal: O'K becomes 'O''K'. Nothing
    ' is treated as an empty string.
    Dim SiglaSql As String = If(Sigla, String.Empty).Replace("'", "''")

    Dim ListDT As DataTable = ItemList({TableField_ID}, $"{TableField_Sigla} = '{SiglaSql}'")

    ' An empty or missing table returns -1, the same no-match value the other lookups use, and the
    ' table is disposed on both paths.
    If ListDT Is Nothing OrElse ListDT.Rows.Count = 0 Then
      If ListDT IsNot Nothing Then
        ListDT.Dispose()
        ListDT = Nothing
      End If
      Return -1
    End If


    ' If several rows share the symbol, only the first is used; without a Sort argument the row
    ' order is not fixed.
    Dim ID As Integer = ListDT.Rows(0)(TableField_ID)

    ListDT.Dispose()
    ListDT = Nothing

    Return ID


  End Function
  Public Function GetItemID(ByVal Codice As String) As Integer

    Dim CodiceSql As String = If(Codice, String.Empty).Replace("'", "''")

    Dim CommandSQL As String = $"SELECT {TableField_ID} FROM {TableName} WHERE Codice = '{CodiceSql}'"

    Dim sqlSrv As New MSSqlServer

    ' A Nothing or DBNull result means no match and maps to -1; otherwise the Object is converted
    ' implicitly to Integer on return.
    Dim retObject As Object = sqlSrv.ExecuteScalar(CommandSQL, _DBConn)

    If retObject Is Nothing OrElse retObject Is DBNull.Value Then
      Return -1
    End If

    Return retObject

  End Function

  Function GetDefaultItemID() As Integer

    ' There is no ORDER BY, so if more than one row is flagged as default, the query does not pick
    ' a particular one.
    Dim CommandSql As String = $"SELECT {TableField_ID} FROM {TableName} WHERE {TableField_FLDefault} = 1"


    Dim sqlSrv As New MSSqlServer

    Dim retObject As Object = sqlSrv.ExecuteScalar(CommandSql, _DBConn)

    If retObject Is Nothing OrElse retObject Is DBNull.Value Then
      Return -1
    End If

    Return retObject


  End Function

  ''' <summary>
  ''' The ID is an Integer interpolated directly, so it needs no quoting. When no row matches, the
  ''' result keeps ID -1 from SetDefault.
  ''' </summary>
  Function GetItem(ByVal IDUnitaMisura As Integer) As UnitaMisuraItem
    Dim ClsSQLSrv As New MSSqlServer

    Dim SqlReader As SqlDataReader

    SqlReader = ClsSQLSrv.ExecuteReader($"SELECT * FROM {TableName} WHERE {TableField_ID} = {IDUnitaMisura}", _DBConn, CommandBehavior.SingleResult)

    Dim retUM As New UnitaMisuraItem

    retUM.SetDefault()

    If SqlReader.Read Then
      retUM.ID = SqlReader.Item(TableField_ID)
      retUM.Codice = SqlReader.Item(TableField_Codice).ToString
      retUM.Descrizione = SqlReader.Item(TableField_Descrizione).ToString
      retUM.Sigla = SqlReader.Item(TableField_Sigla).ToString
      retUM.SiglaUMRif = SqlReader.Item(TableField_SiglaUMRif).ToString
      ' Numeric and flag columns are converted implicitly from the reader values. A DBNull here
      ' raises a conversion error, whereas the text columns above turn DBNull into an empty string
      ' through ToString.
      retUM.CoefConvUMRif = SqlReader.Item(TableField_CoefConvUMRif)
      retUM.Imballo = SqlReader.Item(TableField_FLImballo)
      retUM.UMVendCorpo = SqlReader.Item(TableField_FLUMVendCorpo)
      retUM.UMVendPeso = SqlReader.Item(TableField_FLUMVendPeso)
      retUM.UMVendLun = SqlReader.Item(TableField_FLUMVendLun)
      retUM.UMVendVol = SqlReader.Item(TableField_FLUMVendVol)
      retUM.QuantitaRichiesta = SqlReader.Item(TableField_FLQuantitaRichiesta)
      retUM.QtaMisuraRichiesta = SqlReader.Item(TableField_FLQtaMisuraRichiesta)
      retUM.Predefinito = SqlReader.Item(TableField_FLDefault)

      retUM.TimeStamp = SqlReader.Item(TableField_TimeStampCol)
    End If

    ' Closing the reader detaches it from the shared connection before the next query runs on it.
    SqlReader.Close()

    Return retUM

  End Function

  Public Sub New(ByVal DBParams As DBParameters)
    Dim sqlSrv As New MSSqlServer
    ' Opens the connection once, and it stays open for the object's lifetime.
    _DBConn = sqlSrv.OpenDBConn(DBParams, 400S, 120S)
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' The connection is closed and released here, whatever its state.
        If _DBConn IsNot Nothing Then
          _DBConn.Close()
          _DBConn.Dispose()
          _DBConn = Nothing
        End If
      End If
    End If
    ' The flag is set even when disposing is False, so any later call does nothing.
    Me.disposedValue = True
  End Sub
  ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region


End Class

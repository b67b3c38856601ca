Imports System.Data.SqlClient
Imports TPSqlServer

Public Class ContiCorrente
  Implements IDisposable

  ''' <summary>
  ''' Connection opened once by the constructor and shared by every ItemList call until Dispose
  ''' closes it and sets it back to Nothing.
  ''' </summary>
  Private _DBConn As SqlConnection = Nothing

  Public Const TableName = "ContoCorrente"
  Public Const TableField_ID = "IDContoCorrente"
  Public Const TableField_Descrizione = "Descrizione"
  Public Const TableField_IBAN = "IBAN"

  Public Const CaptionField_Descrizione = "Descrizione"
  Public Const CaptionField_IBAN = "IBAN"

  Function ItemList(Optional ByVal Fields() As String = Nothing,
                    Optional ByVal Filter As String = Nothing,
                    Optional ByVal Sort As String = Nothing) As DataTable

    ' Example: Fields {"IBAN","Descrizione"} and Sort "Descrizione" give "SELECT IBAN,Descrizione
    ' FROM ContoCorrente ORDER BY Descrizione".
    Dim sSql As String = "SELECT {0} FROM {1}"
    ' Nothing or an empty array selects every column with *.
    If (Fields Is Nothing OrElse Fields.Length = 0) Then
      sSql = String.Format(sSql, "*", TableName)
    Else
      sSql = String.Format(sSql, String.Join(",", Fields), TableName)
    End If
    ' Filter and Sort are appended as given; blank or whitespace-only values add no clause.
    If (Not String.IsNullOrWhiteSpace(Filter)) Then sSql = sSql & " WHERE " & Filter
    If (Not String.IsNullOrWhiteSpace(Sort)) Then sSql = sSql & " ORDER BY " & Sort

    Dim db As MSSqlServer = New MSSqlServer
    ' Uses the shared connection, so after Dispose it passes Nothing.
    Return db.GetDataTable(sSql, _DBConn, TableField_ID, 360)
  End Function

  Sub New(ByVal DBParams As MSSqlServer.DBParameters)
    Dim db As MSSqlServer = New MSSqlServer
    _DBConn = db.OpenDBConn(DBParams, 400, 120)
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' Rilevamento chiamate ridondanti

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' The flag makes later Dispose calls do nothing.
    If Not Me.disposedValue Then
      If disposing Then
        If (_DBConn IsNot Nothing) Then
          _DBConn.Close()
          _DBConn.Dispose()
          _DBConn = Nothing
        End If
      End If
    End If
    ' Set even when disposing is False, so a later Dispose(True) will not close the connection.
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

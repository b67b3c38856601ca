Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Imports TPCommon

''' <summary>
''' Manages payment tender rows for one IDPV through a single connection opened in the constructor
''' and closed in Dispose. Items are written through stored procedures. The GetItemID overloads find
''' a tender by code or by description, optionally creating it, and one of them first resolves a
''' PuntoVendita code to IDPV.
''' </summary>
Public Class TendersRegistratoreCassa
    Implements IDisposable

#Region "Private"
    Private _DBConn As SqlConnection = Nothing
#End Region

#Region "Constants"
    ''' <summary>
    ''' Every query, including ItemList, reads this table directly.
    ''' </summary>
    Public Const TableName As String = "RegistratoreCassa_Tender"

    Public Const TableField_ID As String = "IDTenderRegCassa"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
#End Region

#Region "Structure"
    Public Structure TenderRegistratoreCassa
        Public ID As Integer
        Public IDPV As Integer
        Public Codice As String
        Public Descrizione As String
        Public IsContanti As Boolean
        Public Nota As String
        ''' <summary>
        ''' Filled by AddItem and UpdItem from the procedure result. UpdItem and DelItem send it
        ''' back, so it must be the latest value.
        ''' </summary>
        Public TimeStamp As Object    'Gestione della concorrenza
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            Codice = String.Empty
            Descrizione = String.Empty
            IsContanti = False
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "Function/Sub"
    'Funzioni di manipolazione tender
    Public Sub AddItem(ByRef Item As TenderRegistratoreCassa)
        ' The new ID and timestamp are read back from IDFieldValue and TimeStampFieldValue into
        ' the ByRef Item. The matching slots are sent as Nothing and -1.
        Dim SPParameters As New StoredProcedureProperty("uspInsRegistratoreCassaTender", "@TimeStampCol", "@IDTenderRegCassa")
        SPParameters.ParametersName = {"@IDPV", "@Codice", "@Descrizione", "@FLContanti", "@Nota", "@TimeStampCol", "@IDTenderRegCassa"}
        ' IIf turns the Boolean into 1 or 0. The value positions must match the names in
        ' ParametersName.
        SPParameters.ParametersValue = {Item.IDPV, Item.Codice, Item.Descrizione, IIf(Item.IsContanti, 1, 0), Item.Nota, Nothing, -1}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)

        Item.ID = SPParameters.IDFieldValue
        Item.TimeStamp = SPParameters.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As TenderRegistratoreCassa)
        Dim SPParameters As New StoredProcedureProperty("uspUpdRegistratoreCassaTender", "@TimeStampCol")
        SPParameters.ParametersName = {"@IDTenderRegCassa", "@IDPV", "@Codice", "@Descrizione", "@FLContanti", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPParameters.ParametersValue = {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, IIf(Item.IsContanti, 1, 0), Item.Nota, Item.TimeStamp, Nothing}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)

        Item.TimeStamp = SPParameters.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only ID and TimeStamp are passed, and the Item keeps them afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As TenderRegistratoreCassa)
        Dim SPParameters As New StoredProcedureProperty("uspDelRegistratoreCassaTender")
        SPParameters.ParametersName = {"@IDTenderRegCassa", "@TimeStampCol"}
        SPParameters.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)
    End Sub

    ''' <summary>
    ''' Resolves CodicePV (trimmed, quotes doubled) to the first matching IDPV, then delegates to
    ''' the code overload. Here Descrizione comes before MakeItem. A call such as GetItemID("X", 5,
    ''' True) binds to the description overload, not the code one, because a Boolean third argument
    ''' fits that overload exactly.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal CodicePV As String, Optional ByVal Descrizione As String = Nothing, Optional ByVal MakeItem As Boolean = False) As Integer
        'La funzione restituisce l'identificativo del tender a partire dalle info (Codice, Codice Punto Vendita)
        'Se impostato, se il tender non viene trovato la funzione provvede a crearlo sulla base dati
        Dim MSDB As MSSqlServer
        Dim strSQL As String
        Dim IDPV As Integer

        MSDB = New MSSqlServer
        strSQL = String.Format("SELECT TOP 1 IDPV FROM PuntoVendita WHERE Codice = '{0}'", CodicePV.Trim.Replace("'", "''"))
        ' If(…, -1) maps a Nothing result to -1, and an unknown point of sale then returns -1
        ' without any tender lookup.
        IDPV = If(MSDB.ExecuteScalar(strSQL, _DBConn), -1)
        If IDPV = -1 Then Return -1

        Return GetItemID(Codice, IDPV, Descrizione, MakeItem)
    End Function

    Public Function GetItemID(ByVal Codice As String, ByVal IDPV As Integer, Optional ByVal Descrizione As String = Nothing, Optional ByVal MakeItem As Boolean = False) As Integer
        'La funzione restituisce l'identificativo del tender a partire dal codice e dal punto vendita
        Dim Rtn As Integer
        Dim MSDB As MSSqlServer
        Dim strSQL As String
        Dim obj As Object

        Rtn = -1
        ' The code is trimmed and its quotes doubled before matching within the given IDPV.
        strSQL = String.Format("SELECT IDTenderRegCassa FROM {0} WHERE Codice = '{1}' AND IDPV = {2}", TableName, Codice.Trim.Replace("'", "''"), IDPV)

        MSDB = New MSSqlServer
        obj = MSDB.ExecuteScalar(strSQL, _DBConn)
        ' Nothing leaves Rtn at -1. Otherwise the result is converted implicitly to Integer.
        If Not obj Is Nothing Then Rtn = obj

        ' With MakeItem True and no match, the tender is inserted and its new ID returned.
        ' IsContanti stays False and Nota stays empty from SetDefault.
        If Rtn = -1 AndAlso MakeItem Then
            Dim NewItem As TenderRegistratoreCassa

            NewItem = New TenderRegistratoreCassa
            NewItem.SetDefault()

            NewItem.IDPV = IDPV
            NewItem.Codice = Codice.Trim
            ' The stored code is trimmed, but the default description uses Codice as passed, for
            ' example "Tender 05" for code 05. A supplied description is uppercased and trimmed.
            If String.IsNullOrWhiteSpace(Descrizione) Then
                NewItem.Descrizione = "Tender " & Codice
            Else
                NewItem.Descrizione = Descrizione.ToUpper.Trim
            End If

            AddItem(NewItem)

            Rtn = NewItem.ID
        End If

        Return Rtn
    End Function
    ''' <summary>
    ''' Matches on the trimmed description, not uppercased. A tender created here gets an uppercased
    ''' description and keeps an empty Codice from SetDefault.
    ''' </summary>
    Public Function GetItemID(ByVal Descrizione As String, ByVal IDPV As Integer, ByVal MakeItem As Boolean) As Integer
        'La funzione restituisce l'identificativo del tender a partire dalla descrizione e dal punto vendita
        Dim Rtn As Integer
        Dim MSDB As MSSqlServer
        Dim strSQL As String
        Dim obj As Object

        Rtn = -1
        strSQL = String.Format("SELECT IDTenderRegCassa FROM {0} WHERE Descrizione = '{1}' AND IDPV = {2}", TableName, Descrizione.Trim.Replace("'", "''"), IDPV)

        MSDB = New MSSqlServer
        obj = MSDB.ExecuteScalar(strSQL, _DBConn)
        If Not obj Is Nothing Then Rtn = obj

        If Rtn = -1 AndAlso MakeItem Then
            Dim NewItem As TenderRegistratoreCassa

            NewItem = New TenderRegistratoreCassa
            NewItem.SetDefault()

            NewItem.IDPV = IDPV
            NewItem.Descrizione = Descrizione.ToUpper.Trim

            AddItem(NewItem)

            Rtn = NewItem.ID
        End If

        Return Rtn
    End Function
    Public Function GetItemCode(ByVal IDTenderRegCassa As Integer) As String
        Dim MSDB As MSSqlServer
        Dim strSQL As String

        strSQL = String.Format("SELECT Codice FROM {0} WHERE IDTenderRegCassa = {1}", TableName, IDTenderRegCassa)
        MSDB = New MSSqlServer
        ' Convert.ToString returns an empty string when the query yields Nothing or DBNull, so an
        ' unknown ID gives "".
        Return Convert.ToString(MSDB.ExecuteScalar(strSQL, _DBConn))
    End Function

    ''' <summary>
    ''' Filter and Sort are appended after WHERE and ORDER BY exactly as passed, and Fields are
    ''' comma-joined or replaced by *. Blank values leave a clause out.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim strSQL As String
        Dim MSDB As MSSqlServer

        'Gestione campi da estrarre
        strSQL = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            strSQL = String.Format(strSQL, "*", TableName)
        Else
            strSQL = String.Format(strSQL, String.Join(",", Fields), TableName)
        End If

        'Gestione filtro dati
        If Not String.IsNullOrWhiteSpace(Filter) Then
            strSQL &= " WHERE " & Filter
        End If

        'Gestione ordinamento dati
        If Not String.IsNullOrWhiteSpace(Sort) Then
            strSQL &= " ORDER BY " & Sort
        End If

        'Estrazione dei dati
        MSDB = New MSSqlServer
        Return MSDB.GetDataTable(strSQL, _DBConn, TableField_ID, 360)
    End Function

#End Region

#Region "New/Dispose"
    Sub New(ByVal DBParams As DBParameters)
        Dim MSDB As MSSqlServer = New MSSqlServer
        ' The connection opened here serves every method until Dispose.
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag and the Nothing assignment make later Dispose calls do nothing. With disposing
        ' False the connection is left open, but the flag is still set.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

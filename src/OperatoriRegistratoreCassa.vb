Imports TPCommon
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Imports ZenraVia.OperatoriRegistratoreCassa.OperatoreRegistratoreCassa

Public Class OperatoriRegistratoreCassa
    Implements IDisposable

    ''' <summary>
    ''' The same key is used for Stringhe.Encode when a password is sent on insert or update, and
    ''' for Stringhe.Decode when GetItem reads it, so the two stay paired.
    ''' </summary>
    Private Const ENCODE_KEY As String = "YOUR_ENCODE_KEY"

    ''' <summary>
    ''' The single connection opened by the constructor. Lookups, the uniqueness check, inserts and
    ''' the password check through GetItem all run on it until Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public ReadOnly Property DBConn As SqlClient.SqlConnection
        Get
            Return _DBConn
        End Get
    End Property

#Region " Prodotto "
    ''' <summary>
    ''' Copied on every pass, so AddItem, UpdItem and CheckItem take it ByRef. Password holds the
    ''' value as the caller set it or as Stringhe.Decode returned it; only the value sent to the
    ''' procedures is encoded.
    ''' </summary>
    Public Structure OperatoreRegistratoreCassa
        Dim ID As Integer
        Dim IDPV As Integer
        Dim FLAbilitato As Boolean
        Dim Codice As String
        Dim Password As String
        Dim Descrizione As String
        Dim CodAbilitazioni As OperatoriRegistratoreCassa.Abilitazioni
        Dim CodRapporti As OperatoriRegistratoreCassa.Rapporti
        Dim PrelievoMax As Decimal
        Dim PrelievoMin As Decimal
        Dim VersamentoMax As Decimal
        Dim VersamentoMin As Decimal
        Dim ResoMax As Decimal
        Dim ResoMin As Decimal
        Dim Nota As String

        Dim TimeStamp As Object

        ''' <summary>
        ''' These defaults give an enabled operator with Vendita only and no reports. Every minimum
        ''' is 0 and every maximum is 9999999999.99 for prelievo, versamento and reso. ID -1 marks a
        ''' record that is unsaved or not found, and GetItem also uses it for a wrong password.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            FLAbilitato = True
            Codice = String.Empty
            Password = String.Empty
            Descrizione = String.Empty
            CodAbilitazioni = Abilitazioni.Vendita
            CodRapporti = Rapporti.Nessuno
            PrelievoMax = 9999999999.99
            PrelievoMin = 0
            VersamentoMax = 9999999999.99
            VersamentoMin = 0
            ResoMax = 9999999999.99
            ResoMin = 0
            Nota = String.Empty

            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Each member is a distinct power of two, so permissions combine with Or. For example, Vendita
    ''' Or Sconti is 1 + 4 = 5, and AperturaCassetto Or Correzione is 2 + 32 = 34. Nessuna (0) means
    ''' no permission at all.
    ''' </summary>
    <Flags()> Public Enum Abilitazioni As Long
        Nessuna = 0
        Vendita = 2 ^ 0
        AperturaCassetto = 2 ^ 1
        Sconti = 2 ^ 2
        Maggiorazioni = 2 ^ 3
        AnnulloScontrino = 2 ^ 4
        Correzione = 2 ^ 5
        SospensioneScontrino = 2 ^ 6
    End Enum

    ''' <summary>
    ''' Only Nessuno (0) is defined, so CodRapporti is always sent as "0" unless the caller stores
    ''' other bits.
    ''' </summary>
    <Flags()> Public Enum Rapporti As Long
        Nessuno = 0

    End Enum


    ''' <summary>
    ''' GetItem and the uniqueness check read the table. ItemList reads the view, which also carries
    ''' DescrPV.
    ''' </summary>
    Public Const TableName As String = "RegistratoreCassa_Operatore"
    Public Const ViewName As String = "viewRegistratoreCassa_Operatore"

    ''' <summary>
    ''' Each constant is also turned into a procedure parameter by putting "@" in front of it, so
    ''' the names must match both the table columns and the procedure parameters.
    ''' </summary>
    Public Const TableField_ID As String = "IDOperatoreRegCassa"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_FLAbilitato As String = "FLAbilitato"
    Public Const TableField_Password As String = "Password"
    Public Const TableField_CodAbilitazioni As String = "CodAbilitazioni"
    Public Const TableField_CodRapporti As String = "CodRapporti"
    Public Const TableField_PrelievoMax As String = "PrelievoMax"
    Public Const TableField_PrelievoMin As String = "PrelievoMin"
    Public Const TableField_VersamentoMax As String = "VersamentoMax"
    Public Const TableField_VersamentoMin As String = "VersamentoMin"
    Public Const TableField_ResoMax As String = "ResoMax"
    Public Const TableField_ResoMin As String = "ResoMin"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const TableField_DescrPV As String = "DescrPV"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_FLAbilitato As String = "Abilitato"
    Public Const CaptionField_DescrPV As String = "Punto Vendita"

    ''' <summary>
    ''' Returns True when no other row in the same IDPV has the trimmed Codice. With ItemID -1 every
    ''' row counts. Otherwise the item's own row is excluded, so re-saving an unchanged code passes.
    ''' Single quotes are doubled before the code enters the literal: O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer, ByVal IDPV As Integer) As Boolean
        Dim strSQL As String
        If ItemID = -1 Then ' verifico l'univocità dell'articolo solo rispetto al codice, non alla descrizione
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'", TableName, IDPV, Codice.Trim.Replace("'", "''"))
        Else
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND IDOperatoreRegCassa <> {2} AND Codice = '{3}'", TableName, IDPV, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        Dim ms As New MSSqlServer
        ' The COUNT scalar is converted with CInt; zero matches means the code is free.
        Return CInt(ms.ExecuteScalar(strSQL, _DBConn)) = 0
    End Function

    ''' <summary>
    ''' Names and values match by position. The password is encoded, and the flag enums are sent as
    ''' decimal text through ToString("D"), so Vendita Or Sconti goes as "5". The placeholders
    ''' Nothing and -1 occupy the timestamp and ID slots, which are copied back from sp into Item
    ''' afterwards.
    ''' </summary>
    Public Sub AddItem(ByRef Item As OperatoreRegistratoreCassa)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspInsRegistratoreCassaOperatore", TableField_TimeStampCol, TableField_ID)
        sp.ParametersName = New String() {"@" & TableField_IDPV,
                                          "@" & TableField_FLAbilitato,
                                          "@" & TableField_Codice, "@" & TableField_Password,
                                          "@" & TableField_Descrizione,
                                          "@" & TableField_CodAbilitazioni, "@" & TableField_CodRapporti,
                                          "@" & TableField_PrelievoMax, "@" & TableField_PrelievoMin,
                                          "@" & TableField_VersamentoMax, "@" & TableField_VersamentoMin,
                                          "@" & TableField_ResoMax, "@" & TableField_ResoMin,
                                          "@" & TableField_Nota,
                                          "@" & sp.TimeStampFieldName, "@" & sp.IDFieldName}
        sp.ParametersValue = New Object() {Item.IDPV,
                                           Item.FLAbilitato,
                                           Item.Codice, Stringhe.Encode(Item.Password, ENCODE_KEY),
                                           Item.Descrizione,
                                           Item.CodAbilitazioni.ToString("D"), Item.CodRapporti.ToString("D"),
                                           Item.PrelievoMax, Item.PrelievoMin,
                                           Item.VersamentoMax, Item.VersamentoMin,
                                           Item.ResoMax, Item.ResoMin,
                                           Item.Nota,
                                           Nothing, -1}
        Dim ms As New MSSqlServer
        ms.ExecStoredProcedure(sp, _DBConn)

        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As OperatoreRegistratoreCassa)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspUpdRegistratoreCassaOperatore", TableField_TimeStampCol)
        sp.ParametersName = New String() {"@" & TableField_ID,
                                          "@" & TableField_IDPV,
                                          "@" & TableField_FLAbilitato,
                                          "@" & TableField_Codice, "@" & TableField_Password,
                                          "@" & TableField_Descrizione,
                                          "@" & TableField_CodAbilitazioni, "@" & TableField_CodRapporti,
                                          "@" & TableField_PrelievoMax, "@" & TableField_PrelievoMin,
                                          "@" & TableField_VersamentoMax, "@" & TableField_VersamentoMin,
                                          "@" & TableField_ResoMax, "@" & TableField_ResoMin,
                                          "@" & TableField_Nota,
                                          "@Original" & sp.TimeStampFieldName, "@" & sp.TimeStampFieldName}
        sp.ParametersValue = New Object() {Item.ID,
                                           Item.IDPV,
                                           Item.FLAbilitato,
                                           Item.Codice, Stringhe.Encode(Item.Password, ENCODE_KEY),
                                           Item.Descrizione,
                                           Item.CodAbilitazioni.ToString("D"), Item.CodRapporti.ToString("D"),
                                           Item.PrelievoMax, Item.PrelievoMin,
                                           Item.VersamentoMax, Item.VersamentoMin,
                                           Item.ResoMax, Item.ResoMin,
                                           Item.Nota,
                                           Item.TimeStamp, Nothing}
        Dim ms As New MSSqlServer
        ms.ExecStoredProcedure(sp, _DBConn)

        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only the ID and the last known TimeStamp are passed; Item is not changed.
    ''' </summary>
    Public Sub DelItem(ByRef Item As OperatoreRegistratoreCassa)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspDelRegistratoreCassaOperatore")
        sp.ParametersName = New String() {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        sp.ParametersValue = New Object() {Item.ID, Item.TimeStamp}
        Dim ms As New MSSqlServer
        ms.ExecStoredProcedure(sp, _DBConn)
    End Sub

    ''' <summary>
    ''' Returns the operator's ID for this code within one IDPV. When nothing matches, it creates
    ''' the operator if MakeItem is True and otherwise returns -1. Codice must not be Nothing, since
    ''' its Length is read first.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal IDPV As Integer, Optional ByVal MakeItem As Boolean = False) As Integer
        Dim retID As Integer = -1
        ' The code is cut to 10 characters before Trim, so leading spaces count toward the limit.
        ' For example, "  ABCDEFGHIJ" becomes "  ABCDEFGH" and is looked up as "ABCDEFGH".
        If Codice.Length > 10 Then Codice = Codice.Substring(0, 10)

        ' Operatore
        Dim strSQL As String = String.Format("SELECT IDOperatoreRegCassa FROM {0} WHERE Codice = '{1}' AND IDPV = {2}", TableName, Codice.Trim.Replace("'", "''"), IDPV)
        Dim ms As New MSSqlServer
        Dim result As Object = ms.ExecuteScalar(strSQL, _DBConn)

        ' A missing row leaves retID at -1. A found value is converted implicitly from the scalar
        ' object.
        If result IsNot Nothing Then
            retID = result
        End If

        ' The new operator keeps the SetDefault values plus IDPV, the trimmed code and a
        ' description built from the truncated code, e.g. "Operatore 42". It goes straight to
        ' AddItem without CheckItem, and the ID returns through the ByRef tmpItem.
        If retID = -1 AndAlso MakeItem Then
            Dim tmpItem As New OperatoreRegistratoreCassa
            tmpItem.SetDefault()

            tmpItem.IDPV = IDPV
            tmpItem.Codice = Codice.Trim
            tmpItem.Descrizione = "Operatore " & Codice

            AddItem(tmpItem)

            retID = tmpItem.ID
        End If

        Return retID
    End Function

    ''' <summary>
    ''' First resolves the store code to its IDPV. If no PuntoVendita row matches, it returns -1 and
    ''' creates nothing, even when MakeItem is True.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal CodicePV As String, Optional ByVal MakeItem As Boolean = False) As Integer

        ' Recupero IDPV
        Dim ms As New MSSqlServer
        Dim strSQL As String = String.Format("SELECT TOP 1 IDPV FROM PuntoVendita WHERE Codice = '{0}'", CodicePV.Trim.Replace("'", "''"))
        ' The two-argument If yields -1 when the scalar is Nothing; otherwise the IDPV found is
        ' converted to Integer.
        Dim IDPV As Integer = If(ms.ExecuteScalar(strSQL, _DBConn), -1)
        If IDPV = -1 Then Return -1

        Return GetItemID(Codice, IDPV, MakeItem)
    End Function

    ''' <summary>
    ''' Never creates an operator. For an unknown operator or store, the ID lookup yields -1, and
    ''' GetItem returns the defaults when no row matches that ID.
    ''' </summary>
    Public Function GetItem(ByVal CodiceOperatore As String, ByVal CodicePV As String, ByVal Password As String) As OperatoreRegistratoreCassa
        Dim retVal As OperatoreRegistratoreCassa = GetItem(GetItemID(CodiceOperatore, CodicePV, False))

        ' A wrong password resets the record to its defaults, so the caller sees ID -1 both for an
        ' unknown operator and for a bad password. String.Equals compares ordinally and
        ' case-sensitively, and a Nothing Password never matches.
        If retVal.ID <> -1 AndAlso Not retVal.Password.Equals(Password) Then
            retVal.SetDefault()
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Reads the table rather than the view, and an unmatched ID leaves the defaults with ID -1.
    ''' The stored password is decoded with ENCODE_KEY. The permission and report codes are
    ''' converted implicitly back into the flag enums, so a stored 5 reads as Vendita Or Sconti.
    ''' </summary>
    Public Function GetItem(ByVal IDOperatoreRegCassa As Integer) As OperatoreRegistratoreCassa
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE IDOperatoreRegCassa = {1}", TableName, IDOperatoreRegCassa)
        Dim ms As New MSSqlServer()
        Dim dr As SqlClient.SqlDataReader = ms.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult)

        Dim retVal As New OperatoreRegistratoreCassa
        retVal.SetDefault()

        If dr.Read Then
            retVal.ID = dr(TableField_ID)
            retVal.IDPV = dr(TableField_IDPV)
            retVal.FLAbilitato = dr(TableField_FLAbilitato)
            retVal.Codice = dr(TableField_Codice).ToString
            retVal.Password = Stringhe.Decode(dr(TableField_Password).ToString, ENCODE_KEY)
            retVal.Descrizione = dr(TableField_Descrizione).ToString
            retVal.CodAbilitazioni = dr(TableField_CodAbilitazioni)
            retVal.CodRapporti = dr(TableField_CodRapporti)
            retVal.PrelievoMax = dr(TableField_PrelievoMax)
            retVal.PrelievoMin = dr(TableField_PrelievoMin)
            retVal.VersamentoMax = dr(TableField_VersamentoMax)
            retVal.VersamentoMin = dr(TableField_VersamentoMin)
            retVal.ResoMax = dr(TableField_ResoMax)
            retVal.ResoMin = dr(TableField_ResoMin)
            retVal.Nota = dr(TableField_Nota).ToString

            retVal.TimeStamp = dr(TableField_TimeStampCol)
        End If

        ' Closing the reader frees the shared connection for the next command, such as the
        ' uniqueness query in CheckItem.
        dr.Close()

        Return retVal
    End Function

    ''' <summary>
    ''' Example: Fields {"Codice","DescrPV"} and Sort "Codice" give "SELECT Codice,DescrPV FROM
    ''' viewRegistratoreCassa_Operatore ORDER BY Codice". A blank Filter or Sort is left out, and
    ''' the others are appended as raw SQL.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim strSQL As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            strSQL = String.Format(strSQL, "*", ViewName)
        Else
            strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then strSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then strSQL &= " ORDER BY " & Sort

        Dim ms As New MSSqlServer
        Return ms.GetDataTable(strSQL, DBConn, TableField_ID)
    End Function

    ''' <summary>
    ''' OK is 0, followed by CodiceObbligatorio 1, CodiceNonUnivoco 2 and DescrizioneObbligatoria 3.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' The rules run in order and the first failure is returned. A blank Codice stops at
    ''' CodiceObbligatorio without touching the database; only a non-blank code runs the uniqueness
    ''' query for its IDPV. For example, code "01" already used by another operator in the same
    ''' store, with an empty Descrizione, reports CodiceNonUnivoco.
    ''' </summary>
    Public Function CheckItem(ByRef Item As OperatoreRegistratoreCassa) As OperatoriRegistratoreCassa.CheckItemResult
        ' Verifico non ce ne sia già uno con lo stesso nome
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID, Item.IDPV) Then
            Return CheckItemResult.CodiceNonUnivoco
        End If

        ' Descrizione obbligatoria
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK
    End Function

#End Region

    ''' <summary>
    ''' Opens the connection here; all later calls depend on it until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim ms As New MSSqlServer()
        _DBConn = ms.OpenDBConn(DBParams, , )
    End Sub

#Region " Finalizzazione disposizione "
    ' IDisposable
    Private disposedValue As Boolean

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in 'Dispose(disposing As Boolean)'.
        Dispose(disposing:=True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ' Pattern Dispose secondo la definizione Microsoft 
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Subsequent calls find disposedValue True and do nothing. The connection is released and
        ' set to Nothing only on the disposing path.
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
#End Region

End Class

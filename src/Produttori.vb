' Manages producer records in the Produttore table. GetItem and GetItemID read rows with SQL text
' built in this class, while AddItem, UpdItem and DelItem write through stored procedures. Each
' call opens its own TPSqlServer.MSSqlServer helper over the inherited _DBConn. The TimeStamp that
' GetItem reads, or that AddItem and UpdItem get back, is the value UpdItem and DelItem send
' later, so a caller should keep passing the most recently returned structure rather than an older
' copy. CheckItem is separate from the write methods, and AddItem, UpdItem and DelItem do not call
' it.
Imports System.Data.SqlClient
Imports TPSqlServer.MSSqlServer

Public Class Produttori
    Inherits ZenraVia.AnagBase

    ''' <summary>
    ''' Table name used in every SQL string built here and passed twice to the base constructor, so
    ''' renaming the table means changing only this value.
    ''' </summary>
    Public Const TableName As String = "Produttore"

    ''' <summary>
    ''' Column names are used as keys into the data reader in GetItem and in the SELECT statements,
    ''' so they must match the table's column names exactly. TableField_FLImgToEComm is also passed,
    ''' as it stands, as the flag's parameter name in AddItem and UpdItem.
    ''' </summary>
    Public Const TableField_ID As String = "IDProduttore"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Indirizzo As String = "Indirizzo"
    Public Const TableField_Citta As String = "Citta"
    Public Const TableField_CAP As String = "CAP"
    Public Const TableField_PartitaIVA As String = "PartitaIVA"
    Public Const TableField_Referente1_Nominativo As String = "Referente1_Nominativo"
    Public Const TableField_Referente1_Titolo As String = "Referente1_Titolo"
    Public Const TableField_Referente1_NumTelUff As String = "Referente1_NumTelUff"
    Public Const TableField_Referente1_NumTelCell As String = "Referente1_NumTelCell"
    Public Const TableField_Referente1_NumTelFax As String = "Referente1_NumTelFax"
    Public Const TableField_Referente1_IndEMail As String = "Referente1_IndEMail"
    Public Const TableField_Referente2_Nominativo As String = "Referente2_Nominativo"
    Public Const TableField_Referente2_Titolo As String = "Referente2_Titolo"
    Public Const TableField_Referente2_NumTelUff As String = "Referente2_NumTelUff"
    Public Const TableField_Referente2_NumTelCell As String = "Referente2_NumTelCell"
    Public Const TableField_Referente2_NumTelFax As String = "Referente2_NumTelFax"
    Public Const TableField_Referente2_IndEMail As String = "Referente2_IndEMail"
    Public Const TableField_Referente3_Nominativo As String = "Referente3_Nominativo"
    Public Const TableField_Referente3_Titolo As String = "Referente3_Titolo"
    Public Const TableField_Referente3_NumTelUff As String = "Referente3_NumTelUff"
    Public Const TableField_Referente3_NumTelCell As String = "Referente3_NumTelCell"
    Public Const TableField_Referente3_NumTelFax As String = "Referente3_NumTelFax"
    Public Const TableField_Referente3_IndEMail As String = "Referente3_IndEMail"
    Public Const TableField_Referente4_Nominativo As String = "Referente4_Nominativo"
    Public Const TableField_Referente4_Titolo As String = "Referente4_Titolo"
    Public Const TableField_Referente4_NumTelUff As String = "Referente4_NumTelUff"
    Public Const TableField_Referente4_NumTelCell As String = "Referente4_NumTelCell"
    Public Const TableField_Referente4_NumTelFax As String = "Referente4_NumTelFax"
    Public Const TableField_Referente4_IndEMail As String = "Referente4_IndEMail"
    Public Const TableField_Referente5_Nominativo As String = "Referente5_Nominativo"
    Public Const TableField_Referente5_Titolo As String = "Referente5_Titolo"
    Public Const TableField_Referente5_NumTelUff As String = "Referente5_NumTelUff"
    Public Const TableField_Referente5_NumTelCell As String = "Referente5_NumTelCell"
    Public Const TableField_Referente5_NumTelFax As String = "Referente5_NumTelFax"
    Public Const TableField_Referente5_IndEMail As String = "Referente5_IndEMail"
    Public Const TableField_PathImmagine As String = "PathImmagine"
    Public Const TableField_FLImgToEComm As String = "FLImgToEComm"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' Display captions for grid or form headers. The referent captions join the referent number
    ''' and the field label with vbNewLine, so each shows on two lines, for example "Referente 3"
    ''' above "Num. Tel. Fax".
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Referente1_Nominativo As String = "Referente 1" & vbNewLine & "Nominativo"
    Public Const CaptionField_Referente1_Titolo As String = "Referente 1" & vbNewLine & "Titolo"
    Public Const CaptionField_Referente1_NumTelUff As String = "Referente 1" & vbNewLine & "Num. Tel. Uff."
    Public Const CaptionField_Referente1_NumTelCell As String = "Referente 1" & vbNewLine & "Num. Tel. Cell."
    Public Const CaptionField_Referente1_NumTelFax As String = "Referente 1" & vbNewLine & "Num. Tel. Fax"
    Public Const CaptionField_Referente1_IndEMail As String = "Referente 1" & vbNewLine & "Ind. E-Mail"
    Public Const CaptionField_Referente2_Nominativo As String = "Referente 2" & vbNewLine & "Nominativo"
    Public Const CaptionField_Referente2_Titolo As String = "Referente 2" & vbNewLine & "Titolo"
    Public Const CaptionField_Referente2_NumTelUff As String = "Referente 2" & vbNewLine & "Num. Tel. Uff."
    Public Const CaptionField_Referente2_NumTelCell As String = "Referente 2" & vbNewLine & "Num. Tel. Cell."
    Public Const CaptionField_Referente2_NumTelFax As String = "Referente 2" & vbNewLine & "Num. Tel. Fax"
    Public Const CaptionField_Referente2_IndEMail As String = "Referente 2" & vbNewLine & "Ind. E-Mail"
    Public Const CaptionField_Referente3_Nominativo As String = "Referente 3" & vbNewLine & "Nominativo"
    Public Const CaptionField_Referente3_Titolo As String = "Referente 3" & vbNewLine & "Titolo"
    Public Const CaptionField_Referente3_NumTelUff As String = "Referente 3" & vbNewLine & "Num. Tel. Uff."
    Public Const CaptionField_Referente3_NumTelCell As String = "Referente 3" & vbNewLine & "Num. Tel. Cell."
    Public Const CaptionField_Referente3_NumTelFax As String = "Referente 3" & vbNewLine & "Num. Tel. Fax"
    Public Const CaptionField_Referente3_IndEMail As String = "Referente 3" & vbNewLine & "Ind. E-Mail"
    Public Const CaptionField_Referente4_Nominativo As String = "Referente 4" & vbNewLine & "Nominativo"
    Public Const CaptionField_Referente4_Titolo As String = "Referente 4" & vbNewLine & "Titolo"
    Public Const CaptionField_Referente4_NumTelUff As String = "Referente 4" & vbNewLine & "Num. Tel. Uff."
    Public Const CaptionField_Referente4_NumTelCell As String = "Referente 4" & vbNewLine & "Num. Tel. Cell."
    Public Const CaptionField_Referente4_NumTelFax As String = "Referente 4" & vbNewLine & "Num. Tel. Fax"
    Public Const CaptionField_Referente4_IndEMail As String = "Referente 4" & vbNewLine & "Ind. E-Mail"
    Public Const CaptionField_Referente5_Nominativo As String = "Referente 5" & vbNewLine & "Nominativo"
    Public Const CaptionField_Referente5_Titolo As String = "Referente 5" & vbNewLine & "Titolo"
    Public Const CaptionField_Referente5_NumTelUff As String = "Referente 5" & vbNewLine & "Num. Tel. Uff."
    Public Const CaptionField_Referente5_NumTelCell As String = "Referente 5" & vbNewLine & "Num. Tel. Cell."
    Public Const CaptionField_Referente5_NumTelFax As String = "Referente 5" & vbNewLine & "Num. Tel. Fax"
    Public Const CaptionField_Referente5_IndEMail As String = "Referente 5" & vbNewLine & "Ind. E-Mail"
    Public Const CaptionField_Nota As String = "Nota"

    ''' <summary>
    ''' Result codes with fixed integer values. CheckItem stops at the first rule that fails and
    ''' returns its code, checking code uniqueness before the description.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum

    ''' <summary>
    ''' In-memory copy of one table row, with five referent groups of six fields each. Because it is
    ''' a Structure, AddItem and UpdItem take it ByRef; with ByVal, the ID and TimeStamp they write
    ''' back would be lost on a copy.
    ''' </summary>
    Public Structure Produttore
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Indirizzo As String
        Public Citta As String
        Public CAP As String
        Public PartitaIVA As String
        Public Referente1_Nominativo As String
        Public Referente1_Titolo As String
        Public Referente1_NumTelUff As String
        Public Referente1_NumTelCell As String
        Public Referente1_NumTelFax As String
        Public Referente1_IndEMail As String
        Public Referente2_Nominativo As String
        Public Referente2_Titolo As String
        Public Referente2_NumTelUff As String
        Public Referente2_NumTelCell As String
        Public Referente2_NumTelFax As String
        Public Referente2_IndEMail As String
        Public Referente3_Nominativo As String
        Public Referente3_Titolo As String
        Public Referente3_NumTelUff As String
        Public Referente3_NumTelCell As String
        Public Referente3_NumTelFax As String
        Public Referente3_IndEMail As String
        Public Referente4_Nominativo As String
        Public Referente4_Titolo As String
        Public Referente4_NumTelUff As String
        Public Referente4_NumTelCell As String
        Public Referente4_NumTelFax As String
        Public Referente4_IndEMail As String
        Public Referente5_Nominativo As String
        Public Referente5_Titolo As String
        Public Referente5_NumTelUff As String
        Public Referente5_NumTelCell As String
        Public Referente5_NumTelFax As String
        Public Referente5_IndEMail As String
        Public PathImmagine As String
        Public FLImgToEComm As Boolean
        Public Nota As String
        ''' <summary>
        ''' Holds whatever the reader or the stored procedure returns for TimeStampCol, and Nothing
        ''' for a record not yet saved; it is passed back unchanged to UpdItem and DelItem.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' Puts the structure into its "new record" state. A plain New Produttore has ID 0 and
        ''' Nothing strings, so GetItem and GetItemID call this first so that string fields are
        ''' empty and ID is -1.
        ''' </summary>
        Public Sub SetDefault()

            ' -1 marks an unsaved record; CheckUniqueItemCod tests for exactly this value to
            ' decide whether to exclude the item's own row.
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Indirizzo = String.Empty
            Citta = String.Empty
            CAP = String.Empty
            PartitaIVA = String.Empty
            Referente1_Nominativo = String.Empty
            Referente1_Titolo = String.Empty
            Referente1_NumTelUff = String.Empty
            Referente1_NumTelCell = String.Empty
            Referente1_NumTelFax = String.Empty
            Referente1_IndEMail = String.Empty
            Referente2_Nominativo = String.Empty
            Referente2_Titolo = String.Empty
            Referente2_NumTelUff = String.Empty
            Referente2_NumTelCell = String.Empty
            Referente2_NumTelFax = String.Empty
            Referente2_IndEMail = String.Empty
            Referente3_Nominativo = String.Empty
            Referente3_Titolo = String.Empty
            Referente3_NumTelUff = String.Empty
            Referente3_NumTelCell = String.Empty
            Referente3_NumTelFax = String.Empty
            Referente3_IndEMail = String.Empty
            Referente4_Nominativo = String.Empty
            Referente4_Titolo = String.Empty
            Referente4_NumTelUff = String.Empty
            Referente4_NumTelCell = String.Empty
            Referente4_NumTelFax = String.Empty
            Referente4_IndEMail = String.Empty
            Referente5_Nominativo = String.Empty
            Referente5_Titolo = String.Empty
            Referente5_NumTelUff = String.Empty
            Referente5_NumTelCell = String.Empty
            Referente5_NumTelFax = String.Empty
            Referente5_IndEMail = String.Empty
            PathImmagine = String.Empty
            FLImgToEComm = False
            Nota = String.Empty
            TimeStamp = Nothing

        End Sub

    End Structure

    ''' <summary>
    ''' Returns True when no other row uses the same trimmed code. A null, empty or blank code
    ''' returns True at once, so blank codes are never reported as duplicates. Example: record 7
    ''' with code "A1", where only record 7 has "A1", counts rows other than 7 and finds 0, so it
    ''' returns True; a new item (ID -1) with "A1" counts 1 and returns False.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Integer) As Boolean

        If String.IsNullOrWhiteSpace(Codice) Then
            Return True
        End If
        '-----------------------------------------------------
        Dim sSQL As String
        ' A new item has no row of its own yet, so every matching row counts; an existing item
        ' must skip its own row, or saving it unchanged would always find a duplicate of itself.
        If ItemID = -1 Then
            ' Single quotes are doubled so the code fits inside the SQL string literal, so O'Neil
            ' becomes 'O''Neil'.
            sSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'",
                                 TableName,
                                 Codice.Trim.Replace("'", "''"))
        Else
            ' The ID is an Integer, so it is formatted into the SQL without quotes.
            sSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDProduttore <> {1} AND Codice = '{2}'",
                                 TableName,
                                 ItemID,
                                 Codice.Trim.Replace("'", "''"))
        End If
        '----------------------------------
        Dim MSDB As New TPSqlServer.MSSqlServer
        ' The count comes back as an object and CInt converts it; the code is unique only when the
        ' count is exactly zero.
        CheckUniqueItemCod = CInt(MSDB.ExecuteScalar(sSQL, Me._DBConn)) = 0

    End Function

    ''' <summary>
    ''' Inserts a new row through uspInsProduttore. The second and third constructor arguments match
    ''' the last two parameter names, and after the call their results are read from SP.IDFieldValue
    ''' and SP.TimeStampFieldValue into the caller's structure. Item.ID is not sent, so it may be -1
    ''' on entry.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Produttore)

        Dim SP As New StoredProcedureProperty("uspInsProduttore",
                                              "@TimeStampCol",
                                              "@IDProduttore")
        '-----------------------------------------
        SP.ParametersName = {"@Codice",
                             "@Descrizione",
                             "@PartitaIVA",
                             "@Indirizzo",
                             "@Citta",
                             "@CAP",
                             "@Referente1_Nominativo",
                             "@Referente1_Titolo",
                             "@Referente1_NumTelUff",
                             "@Referente1_NumTelCell",
                             "@Referente1_NumTelFax",
                             "@Referente1_IndEMail",
                             "@Referente2_Nominativo",
                             "@Referente2_Titolo",
                             "@Referente2_NumTelUff",
                             "@Referente2_NumTelCell",
                             "@Referente2_NumTelFax",
                             "@Referente2_IndEMail",
                             "@Referente3_Nominativo",
                             "@Referente3_Titolo",
                             "@Referente3_NumTelUff",
                             "@Referente3_NumTelCell",
                             "@Referente3_NumTelFax",
                             "@Referente3_IndEMail",
                             "@Referente4_Nominativo",
                             "@Referente4_Titolo",
                             "@Referente4_NumTelUff",
                             "@Referente4_NumTelCell",
                             "@Referente4_NumTelFax",
                             "@Referente4_IndEMail",
                             "@Referente5_Nominativo",
                             "@Referente5_Titolo",
                             "@Referente5_NumTelUff",
                             "@Referente5_NumTelCell",
                             "@Referente5_NumTelFax",
                             "@Referente5_IndEMail",
                             "@PathImmagine",
                             TableField_FLImgToEComm,
                             "@Nota",
                             "@TimeStampCol",
                             "@IDProduttore"}
        ' The last two entries, Nothing for the timestamp and -1 for the ID, are placeholders for
        ' the two parameters named in the constructor; their real values are read from SP after
        ' execution.
        SP.ParametersValue = {Item.Codice,
                              Item.Descrizione,
                              Item.PartitaIVA,
                              Item.Indirizzo,
                              Item.Citta,
                              Item.CAP,
                              Item.Referente1_Nominativo,
                              Item.Referente1_Titolo,
                              Item.Referente1_NumTelUff,
                              Item.Referente1_NumTelCell,
                              Item.Referente1_NumTelFax,
                              Item.Referente1_IndEMail,
                              Item.Referente2_Nominativo,
                              Item.Referente2_Titolo,
                              Item.Referente2_NumTelUff,
                              Item.Referente2_NumTelCell,
                              Item.Referente2_NumTelFax,
                              Item.Referente2_IndEMail,
                              Item.Referente3_Nominativo,
                              Item.Referente3_Titolo,
                              Item.Referente3_NumTelUff,
                              Item.Referente3_NumTelCell,
                              Item.Referente3_NumTelFax,
                              Item.Referente3_IndEMail,
                              Item.Referente4_Nominativo,
                              Item.Referente4_Titolo,
                              Item.Referente4_NumTelUff,
                              Item.Referente4_NumTelCell,
                              Item.Referente4_NumTelFax,
                              Item.Referente4_IndEMail,
                              Item.Referente5_Nominativo,
                              Item.Referente5_Titolo,
                              Item.Referente5_NumTelUff,
                              Item.Referente5_NumTelCell,
                              Item.Referente5_NumTelFax,
                              Item.Referente5_IndEMail,
                              Item.PathImmagine,
                              Item.FLImgToEComm,
                              Item.Nota,
                              Nothing,
                              -1}
        '-----------------------------------------
        Dim MSDB As New TPSqlServer.MSSqlServer
        ' ReturnValueType.None is passed because the results of this call are read from SP
        ' afterwards, not from a return value.
        MSDB.ExecStoredProcedure(SP, Me._DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)
        ' Writes the new ID and timestamp into the caller's structure through ByRef, so the same
        ' Item can go straight to UpdItem or DelItem.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As Produttore)

        Dim SP As New StoredProcedureProperty("uspUpdProduttore",
                                              "@TimeStampCol",
                                              Nothing)
        '-----------------------------------------
        SP.ParametersName = {"@IDProduttore",
                             "@Codice",
                             "@Descrizione",
                             "@PartitaIVA",
                             "@Indirizzo",
                             "@Citta",
                             "@CAP",
                             "@Referente1_Nominativo",
                             "@Referente1_Titolo",
                             "@Referente1_NumTelUff",
                             "@Referente1_NumTelCell",
                             "@Referente1_NumTelFax",
                             "@Referente1_IndEMail",
                             "@Referente2_Nominativo",
                             "@Referente2_Titolo",
                             "@Referente2_NumTelUff",
                             "@Referente2_NumTelCell",
                             "@Referente2_NumTelFax",
                             "@Referente2_IndEMail",
                             "@Referente3_Nominativo",
                             "@Referente3_Titolo",
                             "@Referente3_NumTelUff",
                             "@Referente3_NumTelCell",
                             "@Referente3_NumTelFax",
                             "@Referente3_IndEMail",
                             "@Referente4_Nominativo",
                             "@Referente4_Titolo",
                             "@Referente4_NumTelUff",
                             "@Referente4_NumTelCell",
                             "@Referente4_NumTelFax",
                             "@Referente4_IndEMail",
                             "@Referente5_Nominativo",
                             "@Referente5_Titolo",
                             "@Referente5_NumTelUff",
                             "@Referente5_NumTelCell",
                             "@Referente5_NumTelFax",
                             "@Referente5_IndEMail",
                             "@PathImmagine",
                             TableField_FLImgToEComm,
                             "@Nota",
                             "@OriginalTimeStampCol",
                             "@TimeStampCol"}
        ' Item.TimeStamp is paired with @OriginalTimeStampCol; Nothing is the placeholder for
        ' @TimeStampCol, whose result is read from SP after the call.
        SP.ParametersValue = {Item.ID,
                              Item.Codice,
                              Item.Descrizione,
                              Item.PartitaIVA,
                              Item.Indirizzo,
                              Item.Citta,
                              Item.CAP,
                              Item.Referente1_Nominativo,
                              Item.Referente1_Titolo,
                              Item.Referente1_NumTelUff,
                              Item.Referente1_NumTelCell,
                              Item.Referente1_NumTelFax,
                              Item.Referente1_IndEMail,
                              Item.Referente2_Nominativo,
                              Item.Referente2_Titolo,
                              Item.Referente2_NumTelUff,
                              Item.Referente2_NumTelCell,
                              Item.Referente2_NumTelFax,
                              Item.Referente2_IndEMail,
                              Item.Referente3_Nominativo,
                              Item.Referente3_Titolo,
                              Item.Referente3_NumTelUff,
                              Item.Referente3_NumTelCell,
                              Item.Referente3_NumTelFax,
                              Item.Referente3_IndEMail,
                              Item.Referente4_Nominativo,
                              Item.Referente4_Titolo,
                              Item.Referente4_NumTelUff,
                              Item.Referente4_NumTelCell,
                              Item.Referente4_NumTelFax,
                              Item.Referente4_IndEMail,
                              Item.Referente5_Nominativo,
                              Item.Referente5_Titolo,
                              Item.Referente5_NumTelUff,
                              Item.Referente5_NumTelCell,
                              Item.Referente5_NumTelFax,
                              Item.Referente5_IndEMail,
                              Item.PathImmagine,
                              Item.FLImgToEComm,
                              Item.Nota,
                              Item.TimeStamp,
                              Nothing}
        '-----------------------------------------
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(SP, Me._DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)
        ' Refreshes the timestamp so that the next UpdItem or DelItem with this Item sends the
        ' value just returned.
        Item.TimeStamp = SP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes a row through uspDelProduttore, sending the ID and the timestamp the item holds. The
    ''' constructor names no ID or timestamp parameter and nothing is read back, so Item is left
    ''' unchanged even though it is passed ByRef.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Produttore)

        Dim SP As New StoredProcedureProperty("uspDelProduttore", Nothing, Nothing)
        SP.ParametersName = {"@IDProduttore",
                             "@TimeStampCol"}
        SP.ParametersValue = {Item.ID,
                              Item.TimeStamp}
        '-----------------------------------------
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(SP, Me._DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

    End Sub

    ''' <summary>
    ''' Loads one row by ID into a new structure. If no row matches, the result is the SetDefault
    ''' state with ID -1 and empty strings, which callers can test for.
    ''' </summary>
    Public Function GetItem(IDProduttore As Integer) As Produttore

        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDProduttore = {1}",
                                           TableName,
                                           IDProduttore)
        '--------------------------------------------------------
        Dim MSDB As New TPSqlServer.MSSqlServer
        Dim DR As SqlDataReader
        ' SingleResult is passed because the statement returns one result set.
        DR = MSDB.ExecuteReader(sSQL, Me._DBConn, CommandBehavior.SingleResult, 360)
        '----------------------------------
        Dim nItem As New Produttore
        ' Sets the defaults before Read, so a missing row still yields a fully set "new" structure
        ' instead of Nothing strings and ID 0.
        nItem.SetDefault()
        ' Only the first row returned is read.
        If DR.Read Then
            nItem.ID = CInt(DR(TableField_ID))
            ' ToString turns a DBNull column into an empty string, so nullable text columns come
            ' back as "" rather than failing.
            nItem.Codice = DR(TableField_Codice).ToString
            nItem.Descrizione = DR(TableField_Descrizione).ToString
            ' PartitaIVA is the only field that is trimmed on read; the other columns are kept
            ' exactly as stored.
            nItem.PartitaIVA = DR(TableField_PartitaIVA).ToString.Trim
            nItem.Indirizzo = DR(TableField_Indirizzo).ToString
            nItem.Citta = DR(TableField_Citta).ToString
            nItem.CAP = DR(TableField_CAP).ToString
            nItem.Referente1_Nominativo = DR(TableField_Referente1_Nominativo).ToString
            nItem.Referente1_Titolo = DR(TableField_Referente1_Titolo).ToString
            nItem.Referente1_NumTelUff = DR(TableField_Referente1_NumTelUff).ToString
            nItem.Referente1_NumTelCell = DR(TableField_Referente1_NumTelCell).ToString
            nItem.Referente1_NumTelFax = DR(TableField_Referente1_NumTelFax).ToString
            nItem.Referente1_IndEMail = DR(TableField_Referente1_IndEMail).ToString
            nItem.Referente2_Nominativo = DR(TableField_Referente2_Nominativo).ToString
            nItem.Referente2_Titolo = DR(TableField_Referente2_Titolo).ToString
            nItem.Referente2_NumTelUff = DR(TableField_Referente2_NumTelUff).ToString
            nItem.Referente2_NumTelCell = DR(TableField_Referente2_NumTelCell).ToString
            nItem.Referente2_NumTelFax = DR(TableField_Referente2_NumTelFax).ToString
            nItem.Referente2_IndEMail = DR(TableField_Referente2_IndEMail).ToString
            nItem.Referente3_Nominativo = DR(TableField_Referente3_Nominativo).ToString
            nItem.Referente3_Titolo = DR(TableField_Referente3_Titolo).ToString
            nItem.Referente3_NumTelUff = DR(TableField_Referente3_NumTelUff).ToString
            nItem.Referente3_NumTelCell = DR(TableField_Referente3_NumTelCell).ToString
            nItem.Referente3_NumTelFax = DR(TableField_Referente3_NumTelFax).ToString
            nItem.Referente3_IndEMail = DR(TableField_Referente3_IndEMail).ToString
            nItem.Referente4_Nominativo = DR(TableField_Referente4_Nominativo).ToString
            nItem.Referente4_Titolo = DR(TableField_Referente4_Titolo).ToString
            nItem.Referente4_NumTelUff = DR(TableField_Referente4_NumTelUff).ToString
            nItem.Referente4_NumTelCell = DR(TableField_Referente4_NumTelCell).ToString
            nItem.Referente4_NumTelFax = DR(TableField_Referente4_NumTelFax).ToString
            nItem.Referente4_IndEMail = DR(TableField_Referente4_IndEMail).ToString
            nItem.Referente5_Nominativo = DR(TableField_Referente5_Nominativo).ToString
            nItem.Referente5_Titolo = DR(TableField_Referente5_Titolo).ToString
            nItem.Referente5_NumTelUff = DR(TableField_Referente5_NumTelUff).ToString
            nItem.Referente5_NumTelCell = DR(TableField_Referente5_NumTelCell).ToString
            nItem.Referente5_NumTelFax = DR(TableField_Referente5_NumTelFax).ToString
            nItem.Referente5_IndEMail = DR(TableField_Referente5_IndEMail).ToString
            nItem.PathImmagine = DR(TableField_PathImmagine).ToString
            ' CBool cannot convert DBNull and raises InvalidCastException, so this column is
            ' expected to hold a value in every row.
            nItem.FLImgToEComm = CBool(DR(TableField_FLImgToEComm))
            nItem.Nota = DR(TableField_Nota).ToString
            ' Kept as the raw reader value so it can be passed back unchanged to UpdItem and
            ' DelItem.
            nItem.TimeStamp = DR(TableField_TimeStampCol)
        End If
        ' The reader is closed before returning so that it releases its hold on the connection.
        DR.Close()
        '------------------------------------------------
        GetItem = nItem

    End Function

    ''' <summary>
    ''' Finds the ID of the row with the given code and returns -1 when no row matches. When
    ''' MakeItem is True and nothing matches, it inserts a minimal record through AddItem and
    ''' returns the new ID. Example: " X9 " not found with MakeItem True stores code "X9" with
    ''' description "Produttore  X9 ".
    ''' </summary>
    Public Function GetItemID(Codice As String, MakeItem As Boolean) As Integer

        ' The code is escaped and trimmed for the lookup, and the inserted record below stores
        ' it trimmed too.
        Dim sSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'",
                                           TableField_ID, TableName, TableField_Codice,
                                           Codice.Replace("'", "''").Trim)
        '--------------------------------------------------------
        Dim MSDB As New TPSqlServer.MSSqlServer
        ' A Nothing result means no row matched; otherwise the first value returned is taken as
        ' the ID.
        Dim objID As Object = MSDB.ExecuteScalar(sSQL, Me._DBConn)
        Dim nID As Integer = -1
        If objID IsNot Nothing Then nID = CInt(objID)
        '--------------------------------------------------------
        If nID = -1 AndAlso MakeItem Then
            Dim nItem As New Produttore
            nItem.SetDefault()
            nItem.Codice = Codice.Trim
            ' The description joins "Produttore " with the code as given, untrimmed, so it
            ' satisfies the non-blank description rule in CheckItem. CheckItem is not called on
            ' this path.
            nItem.Descrizione = "Produttore " & Codice
            Me.AddItem(nItem)
            ' AddItem takes nItem ByRef, so the ID it reads back is already in nItem here.
            nID = nItem.ID
        End If
        '------------------------------------------------
        GetItemID = nID

    End Function

    ''' <summary>
    ''' Validates an item before it is saved, in order: a code used by another row gives
    ''' CodiceNonUnivoco, then a blank description gives DescrizioneObbligatoria. A blank code
    ''' passes the uniqueness check. Example: a new item with code "P01", which already exists, and
    ''' an empty description returns CodiceNonUnivoco without checking the description. Item is not
    ''' modified.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Produttore) As CheckItemResult

        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function

    ''' <summary>
    ''' Passes the connection parameters, the table name twice, the ID and code column names, and a
    ''' one-element array holding the ID column to AnagBase. The _DBConn used by every query in this
    ''' class is inherited from that base and is not set here.
    ''' </summary>
    Public Sub New(DBParams As DBParameters)
        MyBase.New(DBParams, TableName, TableName,
                   TableField_ID, TableField_Codice,
                   New String() {TableField_ID})

    End Sub

End Class

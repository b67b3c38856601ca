' Stand-in for the maker's outside library TPCommon, which can't be had here: only the
' members that ZenraVia calls (Log, Stringhe, DateFunction.WeekDays).
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace TPCommon

    Public Class Log
        Public Enum LevelType
            Message
            Info
            _Info
            Debug
            L0_DEBUG
        End Enum

        Public Enum LoggerType
            File
            APPLOG
            TPSincro
            [Default]
            _Program
            Application
            DB
            TEXT_FILE
        End Enum

        ''' <summary>The text file the lines are appended to.</summary>
        Public Shared FileName As String = Path.Combine(AppContext.BaseDirectory, "TPCommon.log")
        Private Shared ReadOnly FileLock As New Object

        Public Shared Sub WriteLog(Level As LevelType, Logger As LoggerType, Message As String, Optional Source As Object = Nothing, Optional Details As Object = Nothing)
            Dim Line = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}", Date.Now, Level, Logger, Message)
            If Source IsNot Nothing Then Line &= " | " & Source.ToString
            If Details IsNot Nothing Then Line &= " | " & Details.ToString
            SyncLock FileLock
                System.IO.File.AppendAllText(FileName, Line & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    Public Class DateFunction
        Public Enum WeekDays
            Nessuno = 0
            Lunedi
            Martedi
            Mercoledi
            Giovedi
            Venerdi
            Sabato
            Domenica
        End Enum
    End Class

    Public Class Stringhe

        ''' <summary>Italian VAT number: 11 digits, the last one the check digit of the first ten.</summary>
        Public Shared Function IsVatNumberOK(PartitaIVA As String) As Boolean
            If PartitaIVA Is Nothing OrElse Not Regex.IsMatch(PartitaIVA, "^[0-9]{11}$") Then Return False
            Dim Sum = 0
            For I = 0 To 9
                Dim Digit = AscW(PartitaIVA(I)) - AscW("0"c)
                If I Mod 2 = 1 Then
                    Digit *= 2
                    If Digit > 9 Then Digit -= 9
                End If
                Sum += Digit
            Next
            Return (10 - Sum Mod 10) Mod 10 = AscW(PartitaIVA(10)) - AscW("0"c)
        End Function

        ' Values of the characters in odd positions (1st, 3rd, ...) of a personal fiscal code,
        ' for 0-9 / A-Z alike by their rank.
        Private Shared ReadOnly OddValues As Integer() = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}

        ''' <summary>Italian fiscal code: 16 characters whose last letter checks the first 15,
        ''' or a company's 11-digit code checked as a VAT number.</summary>
        Public Shared Function IsFiscalCodeOK(CodiceFiscale As String) As Boolean
            If CodiceFiscale Is Nothing Then Return False
            Dim Code = CodiceFiscale.ToUpperInvariant()
            If Code.Length = 11 Then Return IsVatNumberOK(Code)
            If Not Regex.IsMatch(Code, "^[A-Z0-9]{15}[A-Z]$") Then Return False
            Dim Sum = 0
            For I = 0 To 14
                Dim Rank = If(Char.IsDigit(Code(I)), AscW(Code(I)) - AscW("0"c), AscW(Code(I)) - AscW("A"c))
                Sum += If(I Mod 2 = 0, OddValues(Rank), Rank)
            Next
            Return ChrW(AscW("A"c) + Sum Mod 26) = Code(15)
        End Function

        ''' <summary>An empty address counts as valid: the field is optional.</summary>
        Public Shared Function ISIndirizzoEMailOK(Indirizzo As String) As Boolean
            If String.IsNullOrEmpty(Indirizzo) Then Return True
            Return Regex.IsMatch(Indirizzo, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
        End Function

        ''' <summary>Reversible encoding of a stored password with a key.</summary>
        Public Shared Function Encode(Plain As String, Key As String) As String
            Return Convert.ToBase64String(Mix(Encoding.UTF8.GetBytes(If(Plain, "")), Key))
        End Function

        Public Shared Function Decode(Cipher As String, Key As String) As String
            Return Encoding.UTF8.GetString(Mix(Convert.FromBase64String(If(Cipher, "")), Key))
        End Function

        Private Shared Function Mix(Data As Byte(), Key As String) As Byte()
            Dim KeyBytes = Encoding.UTF8.GetBytes(If(Key, ""))
            If KeyBytes.Length = 0 Then Return Data
            Return Data.Select(Function(B, I) B Xor KeyBytes(I Mod KeyBytes.Length)).ToArray()
        End Function
    End Class

End Namespace

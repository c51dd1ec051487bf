' Gathers shared helpers: a dated debug log and conversions between text, byte arrays, hex
' strings, decimal strings and strings of binary digits. Most conversion functions catch their own
' exceptions, write them to the log through WriteExceptiontoLog with port 0, and return a fallback
' value instead of throwing. XXor and CRC have no handler, so their errors reach the caller. CRC
' chains Binaire, XXor and Hexa to fold a hex command string into two hex digits. zero pads the
' output of Hex for several of the converters.
Option Explicit On
Imports System.IO

Module modGlobal
    Public Const CMDFile = "Command.txt"

    ' Variables de contrôle des erreurs.
    Public Annuler As Boolean

    ''' <summary>
    ''' Declared without a type, so under Option Explicit alone it is an Object.
    ''' </summary>
    Public TempsAttente
    Public Const Attente As Double = 0.5
    Public Const AttenteMin As Double = 0.1

    ' The text goes in only: a plain ByVal String here would also be copied back, and that copy
    ' loses characters beyond ASCII where the ANSI strings are UTF-8 (Mono).
    Declare Sub OutputDebugString Lib "kernel32" Alias "OutputDebugStringA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpBuffer As String)

    Public Encrypt As Boolean = False : Public EncryptionPassword As String = ""
    ''' <summary>
    ''' Set once when the module is first used: the folder of the running assembly, which is where
    ''' the Log folder is created.
    ''' </summary>
    Private appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    ''' <summary>
    ''' Module-level field that every WriteDebugLog call recomputes from the current date, so
    ''' writing switches to a new file when the day changes.
    ''' </summary>
    Private logfileName As String = ""
    ''' <summary>
    ''' Lock object that WriteDebugLog uses so that appends from different threads do not interleave
    ''' within the file.
    ''' </summary>
    Private DebugLogLocked As New Object()


    ''' <summary>
    ''' ex.ToString() brings the exception type, message and stack trace into the line; the
    ''' conversion helpers pass 0 as the port.
    ''' </summary>
    Public Sub WriteExceptiontoLog(ByVal ex As Exception, ByVal Context As String, ByVal listenPort As Long)
        WriteDebugLog("Exception: Net" & listenPort & ": " & ex.ToString() & " *** " & Context)
    End Sub

    ''' <summary>
    ''' CreateDirectory leaves an existing folder unchanged, so the call does no harm when the Log
    ''' folder is already there.
    ''' </summary>
    Public Sub WriteDebugLog(ByVal st As String)
        ' write to the daily log file

        If Dir(appPath & "\Log") = "" Then System.IO.Directory.CreateDirectory(appPath & "\Log")
        ' Month and day are not zero-padded, so the third day of a month gives "_3" and not "_03"
        ' in the name.
        logfileName = appPath & "\Log\Galaxy_" & Now.Year.ToString & "_" & Now.Month.ToString & "_" & Now.Day.ToString & ".txt"

        SyncLock DebugLogLocked
            Using w As StreamWriter = File.AppendText(logfileName)
                ' Each entry is prefixed with the local time in the current culture's default
                ' format.
                w.WriteLine([DateTime].Now & " " & st)
                ' Update the underlying file.
                w.Flush()
                w.Close()
            End Using
        End SyncLock
    End Sub


    ''' <summary>
    ''' Asc gives the code of each character in the ANSI code page, and zero pads it to two digits;
    ''' for example "AB" gives "41 42 " with a trailing space.
    ''' </summary>
    Public Function Ascii2Hex(ByVal st As String) As String
        ' retourne l'équivalent hexadecimal de la chaine alphanumerique passée en argument.

        Dim retour As String
        Dim position As Integer

        Try
            retour = ""
            For position = 1 To Len(st)
                retour = retour & zero(Hex(Asc(Mid(st, position, 1))), 0) & " "
            Next
            Ascii2Hex = retour
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Ascii2Hex", 0)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A positive Length converts only the first Length bytes. A Length larger than the array, or a
    ''' Nothing array, throws inside the Try and gives "". For example {&amp;H0A, &amp;HFF} gives
    ''' "0A FF ".
    ''' </summary>
    Public Function Bytes2Hex(ByVal bytes() As Byte, Optional ByVal Length As Integer = 0) As String
        ' retourne l'équivalent hexadecimal du tableau d'octets passé en argument.

        Dim retour As String
        Dim Len As Integer
        Dim position As Integer
        Try
            retour = ""
            If Length > 0 Then
                Len = Length - 1
            Else
                Len = bytes.GetLength(0) - 1
            End If
            For position = 0 To Len
                retour = retour & zero(Hex(bytes(position)), 0) & " "
            Next
            Bytes2Hex = retour
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Bytes2Hex", 0)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' "0AFF" gives "0A FF ". With an odd length the last group is one character, so "ABC" gives
    ''' "AB C ".
    ''' </summary>
    Public Function EasyReadHex(ByVal st As String) As String
        ' Chaine hexa => chaine hexa avec un espace tous les deux caractères.

        Dim retour As String
        Dim position As Integer

        Try
            retour = ""
            For position = 1 To Len(st) Step 2
                retour = retour & Mid(st, position, 2) & " "
            Next
            EasyReadHex = retour
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:EasyReadHex", 0)
            Return ""
        End Try
    End Function

    Public Function FillBytes(ByVal st As String) As Byte()
        ' retourne un tableau d'octets à partir du chaine hexa passée en argument.

        Dim i As Integer
        Dim retour() As Byte
        Try
            ' Len(st) / 2 is a Double, rounded to even when the bound becomes an Integer. Length 3
            ' gives bound 0, and the second pair then indexes past the end, which lands in the
            ' catch. Length 5 gives bound 2 and works.
            ReDim retour((Len(st) / 2) - 1)
            For i = 0 To Len(st) - 1 Step 2
                ' A pair that is not hex gives 0 through Hex2Dec, so bad input becomes zero bytes
                ' without an error. For example "0AFF" gives {10, 255}.
                retour(i / 2) = CByte(Hex2Dec(Mid(st, i + 1, 2)))
            Next
            FillBytes = retour
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:FillBytes", 0)
            ' The fallback is a two-element array with both bytes zero.
            ReDim retour(1)
            retour(0) = 0
            FillBytes = retour
        End Try
    End Function

    ''' <summary>
    ''' The Double return type lets long strings avoid Integer overflow, but results above 2^53 are
    ''' no longer exact.
    ''' </summary>
    Public Function Hex2Dec(ByVal H As String) As Double
        ' retour de la valeur decimale d'une chaine hexadecimale.

        Try
            Select Case H
                Case "0" : Hex2Dec = 0
                Case "1" : Hex2Dec = 1
                Case "2" : Hex2Dec = 2
                Case "3" : Hex2Dec = 3
                Case "4" : Hex2Dec = 4
                Case "5" : Hex2Dec = 5
                Case "6" : Hex2Dec = 6
                Case "7" : Hex2Dec = 7
                Case "8" : Hex2Dec = 8
                Case "9" : Hex2Dec = 9
                Case "A" : Hex2Dec = 10
                Case "B" : Hex2Dec = 11
                Case "C" : Hex2Dec = 12
                Case "D" : Hex2Dec = 13
                Case "E" : Hex2Dec = 14
                Case "F" : Hex2Dec = 15
                Case "a" : Hex2Dec = 10
                Case "b" : Hex2Dec = 11
                Case "c" : Hex2Dec = 12
                Case "d" : Hex2Dec = 13
                Case "e" : Hex2Dec = 14
                Case "f" : Hex2Dec = 15
                ' Longer strings are split as 16 times the value of all but the last digit, plus
                ' the last digit. Example "1F" = 16*1 + 15 = 31. An empty string makes Mid throw,
                ' so it is logged and gives 0. A single character that is not a hex digit gives 0.
                Case Else
                    If Len(H) = 1 Then Return 0
                    Hex2Dec = 16 * Hex2Dec(Mid(H, 1, Len(H) - 1)) + Hex2Dec(Mid(H, Len(H), 1))
            End Select
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Hex2Dec", 0)
            Return 0
        End Try

    End Function

    Public Function Dec2Hex(ByVal H As String) As String
        ' retour de la valeur hexadecimale d'une valeur décimale.
        Dim H1 As String, N As Double, D As Double
        Try
            ' zero pads a single digit, so "5" becomes "05" and matches the table. An input such
            ' as "032" does not match and falls through to Hex.
            H1 = zero(H, 0)
            Select Case H1
                Case "00" : Dec2Hex = "00"
                Case "01" : Dec2Hex = "01"
                Case "02" : Dec2Hex = "02"
                Case "03" : Dec2Hex = "03"
                Case "04" : Dec2Hex = "04"
                Case "05" : Dec2Hex = "05"
                Case "06" : Dec2Hex = "06"
                Case "07" : Dec2Hex = "07"
                Case "08" : Dec2Hex = "08"
                Case "09" : Dec2Hex = "09"
                Case "10" : Dec2Hex = "0A"
                Case "11" : Dec2Hex = "0B"
                Case "12" : Dec2Hex = "0C"
                Case "13" : Dec2Hex = "0D"
                Case "14" : Dec2Hex = "0E"
                Case "15" : Dec2Hex = "0F"
                Case "16" : Dec2Hex = "10"
                Case "17" : Dec2Hex = "11"
                Case "18" : Dec2Hex = "12"
                Case "19" : Dec2Hex = "13"
                Case "20" : Dec2Hex = "14"
                Case "21" : Dec2Hex = "15"
                Case "22" : Dec2Hex = "16"
                Case "23" : Dec2Hex = "17"
                Case "24" : Dec2Hex = "18"
                Case "25" : Dec2Hex = "19"
                Case "26" : Dec2Hex = "1A"
                Case "27" : Dec2Hex = "1B"
                Case "28" : Dec2Hex = "1C"
                Case "29" : Dec2Hex = "1D"
                Case "30" : Dec2Hex = "1E"
                Case "31" : Dec2Hex = "1F"
                Case Else
                    If Len(H) < 10 Then
                        ' A non-numeric H makes CDbl throw, and the catch then returns "".
                        Dec2Hex = Hex(CDbl(H))
                    Else
                        ' Ten or more digits are split: the whole part of H/16 is converted, then
                        ' the remainder fraction times 16 gives the last digit. For example
                        ' "4294967296" gives N = 268435456 and D = 0, which produces "10000000" &
                        ' "0".
                        N = Int(CDbl(H) / 16)
                        D = (CDbl(H) / 16) - N
                        Dec2Hex = Hex(N) & Hex(D * 16)
                    End If
            End Select
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Dec2Hex", 0)
            Return ""
        End Try
    End Function

    Public Function Ascii(ByVal H As String) As String
        ' retour de la valeur alphanumerique d'une chaine hexadecimale.
        Dim NewH As String, I
        Try

            NewH = ""
            For I = 1 To Len(H) Step 2
                ' Each pair goes through Hex2Dec to a character code, so "4142" gives "AB". A
                ' non-hex pair gives Chr(0).
                NewH = NewH & Chr(Hex2Dec(Mid(H, I, 2)))
            Next
            Ascii = NewH
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Ascii", 0)
            Return ""
        End Try
    End Function

    Public Function Binaire(ByVal s As String) As String
        ' retour de la combinaison binaire hexadecimale.

        Try
            Select Case s
                Case "0" : Binaire = "0000"
                Case "1" : Binaire = "0001"
                Case "2" : Binaire = "0010"
                Case "3" : Binaire = "0011"
                Case "4" : Binaire = "0100"
                Case "5" : Binaire = "0101"
                Case "6" : Binaire = "0110"
                Case "7" : Binaire = "0111"
                Case "8" : Binaire = "1000"
                Case "9" : Binaire = "1001"
                Case "A" : Binaire = "1010"
                Case "B" : Binaire = "1011"
                Case "C" : Binaire = "1100"
                Case "D" : Binaire = "1101"
                Case "E" : Binaire = "1110"
                Case "F" : Binaire = "1111"
                ' Only uppercase digits are matched, so lowercase input such as "0a" yields just
                ' the 4 bits of "0".
                Case " " : Binaire = ""
                ' Splits off the last digit and recurses, so "1F" gives "00011111". Spaces map to
                ' "", so a spaced string such as "0A 1B" gives 16 bits. Any other single character
                ' gives "" too.
                Case Else
                    If Len(s) = 1 Then Return ""
                    Binaire = Binaire(Mid(s, 1, Len(s) - 1)) & Binaire(Mid(s, Len(s), 1))
            End Select
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Binaire", 0)
            Return ""
        End Try
    End Function

    Public Function Hexa(ByVal s As String) As String
        ' retour de la combinaison hexadecimale d'une suite binaire.

        Try

            ' Converts exactly one 4-bit group. Any other string, including 8 bits, gives "", so
            ' CRC splits its 8 bits into two halves first.
            Select Case s
                Case "0000" : Hexa = "0"
                Case "0001" : Hexa = "1"
                Case "0010" : Hexa = "2"
                Case "0011" : Hexa = "3"
                Case "0100" : Hexa = "4"
                Case "0101" : Hexa = "5"
                Case "0110" : Hexa = "6"
                Case "0111" : Hexa = "7"
                Case "1000" : Hexa = "8"
                Case "1001" : Hexa = "9"
                Case "1010" : Hexa = "A"
                Case "1011" : Hexa = "B"
                Case "1100" : Hexa = "C"
                Case "1101" : Hexa = "D"
                Case "1110" : Hexa = "E"
                Case "1111" : Hexa = "F"
                Case Else : Hexa = ""
            End Select
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:Hexa", 0)
            ' The 0 is converted to the String "0".
            Return 0
        End Try
    End Function

    Public Function zero(ByVal s As String, Optional ByVal length As Integer = 0) As String
        ' retourne une chaine hexadecimale de longueur length avec les zeros de position necessaires.

        Dim zstring As String
        Try

            ' A length of 0 means 2. Longer strings are never cut, and a Nothing argument comes
            ' back as "00".
            If length = 0 Then length = 2
            zstring = s
            While Len(zstring) < length
                zstring = "0" & zstring
            End While
            zero = zstring
        Catch ex As Exception
            WriteExceptiontoLog(ex, "modglobal:zero", 0)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each position is read as a number with CLng and XORed, so "1100" with "1010" gives "0110". A
    ''' non-numeric character throws to the caller, since there is no Try here.
    ''' </summary>
    Public Function XXor(ByVal A As String, ByVal B As String) As String
        ' Retour du XOR binaire de deux chaines.

        Dim I As Integer, T As String, K As String
        If Len(A) <> Len(B) Then
            XXor = ""
            Exit Function
        End If

        T = ""
        For I = 1 To Len(A)
            K = CStr(CLng(Mid(A, I, 1)) Xor CLng(Mid(B, I, 1)))
            T = T & K
        Next
        XXor = T
    End Function

    ''' <summary>
    ''' Starts from 11111111 and XORs in each byte of the unspaced hex string, so the result is FF
    ''' XOR every byte. For example "0102" gives 11111110, then 11111100, which is "FC".
    ''' </summary>
    Public Function CRC(ByVal Cmmd As String) As String
        ' Retour du CRC.

        Dim CMD As String, Temp As String, T As String, I As Integer
        CMD = Cmmd

        Temp = "11111111"
        ' If any pair does not give exactly 8 bits (a lowercase digit, a space, or a lone last
        ' character), XXor returns "". The running value then stays "" for every later pair, so
        ' the result is "".
        For I = 1 To Len(CMD) / 2
            T = Binaire(Mid(CMD, 2 * I - 1, 2))
            Temp = XXor(Temp, T)
        Next
        ' The 8 bits are split into two 4-bit groups, because Hexa converts only one group at a
        ' time.
        Temp = Hexa(Mid(Temp, 1, 4)) & Hexa(Mid(Temp, 5, 4))
        CRC = Temp
    End Function

End Module

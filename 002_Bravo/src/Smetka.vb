' Reads a delimited item file into Stavka objects and turns them into fixed-width command strings
' for a fiscal printer, using code page 1251. ReadFile fills Stavki and the running total
' VkupenIznos, and GenerateSmetka then builds one item command per Stavka through PrintLine.
' Header, CancelReceipt and FinishReceipt build the other commands, which the caller sends around
' the item lines. BT writes numbers as ten-character fields with implied decimals, so item, cancel
' and finish bodies all come to 64 characters. GetCRC appends a four-hex-digit checksum to each
' body before STX is put in front, and Conf must hold the right delimiter before ReadFile runs.
Imports System.Text

Public Class Smetka

    Public Enum ENUM_TipSmetka As Integer
        NORMAL = 1
        STORNO = 2
    End Enum

    Private _TipSmetka As ENUM_TipSmetka = ENUM_TipSmetka.NORMAL
    ''' <summary>
    ''' Integer mirror of TipSmetka, set only by the TipSmetka setter, so it stays 0 until that
    ''' setter runs; GenerateSmetka passes it to PrintLine as Akcija.
    ''' </summary>
    Private _intTipSmetka As Integer

    Private _Stavki As List(Of Stavka) = New List(Of Stavka)

    ''' <summary>
    ''' Supplies the field delimiter for ReadFile. The initializer runs before either constructor
    ''' body, so New(file) reads with a default Config; to use another delimiter, set Conf first and
    ''' then call ReadFile.
    ''' </summary>
    Private _Conf As Config = New Config

    ''' <summary>
    ''' Sum of Kol * Cena over every line ReadFile has read. It is never reset, so reading a second
    ''' file adds to the same total.
    ''' </summary>
    Private _VkupenIznos As Single = 0

    Public Property Conf() As Config
        Get
            Return _Conf
        End Get
        Set(ByVal value As Config)
            _Conf = value
        End Set
    End Property

    Public Property TipSmetka() As ENUM_TipSmetka
        Get
            Return _TipSmetka
        End Get
        Set(ByVal value As ENUM_TipSmetka)
            _TipSmetka = value
            ' Any value other than NORMAL, including a number outside the enum, maps to 2.
            If (_TipSmetka = ENUM_TipSmetka.NORMAL) Then
                _intTipSmetka = 1
            Else
                _intTipSmetka = 2
            End If
        End Set
    End Property

    Public ReadOnly Property Stavki() As List(Of Stavka)
        Get
            Return _Stavki
        End Get
    End Property

    Public Property VkupenIznos() As Single
        Get
            Return _VkupenIznos
        End Get
        Set(ByVal value As Single)
            _VkupenIznos = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The Boolean result of ReadFile is discarded here, so a missing or unreadable file leaves
    ''' Stavki empty or partly filled with no sign to the caller.
    ''' </summary>
    Public Sub New(ByVal SmetkaFajl As String)
        ReadFile(SmetkaFajl)
    End Sub

#Region "Methods"
    'Se cita datoteka
    Public Function ReadFile(ByVal SmetkaFile As String) As Boolean
        ' One-based position of each item, in file order.
        Dim Broj = 1
        Try
            If (My.Computer.FileSystem.FileExists(SmetkaFile)) Then
                Using parser As FileIO.TextFieldParser = New FileIO.TextFieldParser(SmetkaFile, Encoding.GetEncoding(1251))
                    parser.SetDelimiters(New String() {_Conf.Delimiter})
                    While Not parser.EndOfData
                        ' Expected columns are name, quantity, tax group and price. A row with
                        ' fewer than four fields throws, and the Catch below logs it; rows added
                        ' before that stay in Stavki and in the total.
                        Dim Fields() As String = parser.ReadFields()
                        Dim S As Stavka = New Stavka()
                        S.Broj = Broj
                        S.Naziv = ConvertToKirilica(Fields(0))
                        ' ConvertDecimal returns text, and assigning it to a Single parses it with
                        ' the current culture; for example, "2,5" becomes "2.5" on a dot-separator
                        ' machine and reads as 2.5.
                        S.Kol = ConvertDecimal(Fields(1))
                        S.DDV = ConvertDDV(Fields(2))
                        S.Cena = ConvertDecimal(Fields(3))
                        ' Example: Kol 2 and Cena 12.5 add 25 to the total.
                        _VkupenIznos += S.Kol * S.Cena

                        Broj += 1

                        _Stavki.Add(S)
                    End While
                End Using
                Return True
            Else
                ' A missing file gives False without writing to the log.
                Return False
            End If
        Catch ex As Exception
            ReadFile = False
            LOG.WriteLog("ERROR Smetka.ReadFile: " & ex.Message)
        End Try
    End Function

    Public Function GenerateSmetka() As List(Of String)
        Dim Lines As List(Of String) = New List(Of String)
        For Each S As Stavka In _Stavki
            ' Lines come out in Stavki order, and Header and FinishReceipt are not part of this
            ' list. PrintLine may also shorten each item's Naziv.
            Lines.Add(PrintLine(_intTipSmetka, S))
        Next
        Return Lines
    End Function

    'Od neobviniet mapiram na kirlica
    Private Function ConvertToKirilica(ByVal tekst As String) As String
        ' The replacements run one after another on the same string. Every target is a Cyrillic
        ' character that no later Replace looks for, so no letter is converted twice. All 26 Latin
        ' letters have a mapping in both cases; digits, spaces and other characters pass through.
        ' Nothing compares equal to "" in VB, so it is returned as is.
        Dim Izlez As String = tekst
        Try
            ' An empty name is returned unchanged. Punctuation keys stand for letters here, as on
            ' the Macedonian keyboard, so a name cannot keep a literal ; [ ] \ ' { } | " or ^.
            If Not tekst = "" Then
                Izlez = Izlez.Replace("a", "а")
                Izlez = Izlez.Replace("b", "б")
                Izlez = Izlez.Replace("v", "в")
                Izlez = Izlez.Replace("g", "г")
                Izlez = Izlez.Replace("d", "д")
                Izlez = Izlez.Replace("]", "ѓ")
                Izlez = Izlez.Replace("e", "е")
                Izlez = Izlez.Replace("\", "ж")
                Izlez = Izlez.Replace("z", "з")
                Izlez = Izlez.Replace("y", "ѕ")
                Izlez = Izlez.Replace("i", "и")
                Izlez = Izlez.Replace("j", "ј")
                Izlez = Izlez.Replace("k", "к")
                Izlez = Izlez.Replace("l", "л")
                Izlez = Izlez.Replace("q", "љ")
                Izlez = Izlez.Replace("m", "м")
                Izlez = Izlez.Replace("n", "н")
                Izlez = Izlez.Replace("w", "њ")
                Izlez = Izlez.Replace("o", "о")
                Izlez = Izlez.Replace("p", "п")
                Izlez = Izlez.Replace("r", "р")
                Izlez = Izlez.Replace("s", "с")
                Izlez = Izlez.Replace("t", "т")
                Izlez = Izlez.Replace("'", "ќ")
                Izlez = Izlez.Replace("u", "у")
                Izlez = Izlez.Replace("f", "ф")
                Izlez = Izlez.Replace("h", "х")
                Izlez = Izlez.Replace("c", "ц")
                Izlez = Izlez.Replace(";", "ч")
                Izlez = Izlez.Replace("x", "џ")
                Izlez = Izlez.Replace("[", "ш")

                ' Upper-case pass; as in the lower-case block, the shifted punctuation keys stand
                ' for capital letters.
                Izlez = Izlez.Replace("A", "А")
                Izlez = Izlez.Replace("B", "Б")
                Izlez = Izlez.Replace("V", "В")
                Izlez = Izlez.Replace("G", "Г")
                Izlez = Izlez.Replace("D", "Д")
                Izlez = Izlez.Replace("}", "Ѓ")
                Izlez = Izlez.Replace("E", "Е")
                Izlez = Izlez.Replace("|", "Ж")
                Izlez = Izlez.Replace("Z", "З")
                Izlez = Izlez.Replace("Y", "Ѕ")
                Izlez = Izlez.Replace("I", "И")
                Izlez = Izlez.Replace("J", "Ј")
                Izlez = Izlez.Replace("K", "К")
                Izlez = Izlez.Replace("L", "Л")
                Izlez = Izlez.Replace("Q", "Љ")
                Izlez = Izlez.Replace("M", "М")
                Izlez = Izlez.Replace("N", "Н")
                Izlez = Izlez.Replace("W", "Њ")
                Izlez = Izlez.Replace("O", "О")
                Izlez = Izlez.Replace("P", "П")
                Izlez = Izlez.Replace("R", "Р")
                Izlez = Izlez.Replace("S", "С")
                Izlez = Izlez.Replace("T", "Т")
                Izlez = Izlez.Replace("""", "Ќ")
                Izlez = Izlez.Replace("U", "У")
                Izlez = Izlez.Replace("F", "Ф")
                Izlez = Izlez.Replace("H", "Х")
                Izlez = Izlez.Replace("C", "Ц")
                Izlez = Izlez.Replace("^", "Ч")
                Izlez = Izlez.Replace("X", "Џ")
                Izlez = Izlez.Replace("{", "Ш")
            End If
        Catch
        End Try
        Return Izlez
    End Function

    Private Function ConvertDDV(ByVal tekst As String) As String
        Dim Izlez = tekst
        ' Tax groups are accepted as Latin or Cyrillic letters in either case and normalised to
        ' upper-case Latin A to F. ц and ф count as C and F, matching the key mapping in
        ' ConvertToKirilica. Anything else, e.g. "G" or "", is returned unchanged.
        Select Case tekst
            Case "a", "A", "а", "А"
                Izlez = "A"
            Case "b", "B", "б", "Б"
                Izlez = "B"
            Case "c", "C", "ц", "Ц"
                Izlez = "C"
            Case "d", "D", "д", "Д"
                Izlez = "D"
            Case "e", "E", "е", "Е"
                Izlez = "E"
            Case "f", "F", "Ф", "ф"
                Izlez = "F"
        End Select
        Return Izlez
    End Function


    ''' <summary>
    ''' Checksum of the text exactly as passed in. Callers add the leading STX only afterwards,
    ''' so it is not included.
    ''' </summary>
    Public Function GetCRC(ByVal paket As String) As String
        ' Each character code is shifted left by its zero-based position mod 9 (0 to 8 places) and
        ' XORed into CRC. Example: "AB" gives 65 Xor 132 = 197 = C5, padded to "00C5". A result
        ' longer than four hex digits gets no padding.
        Dim CRC As Long = 0
        Dim hex As String
        Dim i As Long

        For i = 1 To Len(paket)
            CRC = CRC Xor vbShiftLeft(Asc(Mid(paket, i, 1)), (i - 1) Mod 9)
        Next i

        hex = Conversion.Hex(CRC)
        Dim Padding As String = ""
        For j As Integer = 1 To 4 - Len(hex)
            Padding = Padding & "0"
        Next

        Return Padding & hex
    End Function

    Public Function vbShiftLeft(ByVal Value As Long, ByVal Count As Long) As Long
        Dim i As Long

        vbShiftLeft = Value

        For i = 1 To Count
            ' Shifts by repeated doubling; a Count of 0 returns Value unchanged.
            vbShiftLeft = vbShiftLeft * 2
        Next
    End Function

    ''' <summary>
    ''' Writes a value as a fixed-width field with no decimal point. The integer part is
    ''' right-aligned in 10 - decimali characters and followed by exactly decimali fraction digits.
    ''' Digits come from the value's text, so extra digits are cut off, not rounded. Example:
    ''' BT(12.5, 2) gives "      1250" and BT(2, 3) gives "      2000".
    ''' </summary>
    Public Function BT(ByVal Vrednost As Single, ByVal decimali As Long) As String
        Dim celo As Long = Math.Truncate(Vrednost)
        Dim decim As Integer = Vrednost - celo

        Dim NumberDecimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        Dim LocalVrednost As String = Vrednost
        ' Splits on the first character of the culture's decimal separator, which matches how the
        ' Single was just turned into text.
        Dim sDec() As String = LocalVrednost.Split(CChar(NumberDecimalSeparator))
        celo = sDec(0)

        If decimali > 0 Then
            If sDec.Length > 1 Then
                ' Scales the fraction digits to decimali places: too few are multiplied by 10 or
                ' 100, and too many are truncated. A decimali outside 1 to 3 is scaled as for 2.
                ' Example: fraction "1239" with decimali 2 gives 12.
                Select Case (sDec(1).Length)
                    Case 0
                        decim = 0
                    Case 1
                        Select Case decimali
                            Case 3
                                decim = CInt(sDec(1)) * 100
                            Case 2
                                decim = CInt(sDec(1)) * 10
                            Case 1
                                decim = sDec(1)
                            Case Else
                                decim = CInt(sDec(1)) * 10
                        End Select
                    Case 2
                        Select Case decimali
                            Case 3
                                decim = CInt(sDec(1)) * 10
                            Case 2
                                decim = sDec(1)
                            Case 1
                                decim = sDec(1).Substring(0, 1)
                            Case Else
                                decim = sDec(1)
                        End Select
                    Case 3
                        Select Case decimali
                            Case 3
                                decim = sDec(1)
                            Case 2
                                decim = sDec(1).Substring(0, 2)
                            Case 1
                                decim = sDec(1).Substring(0, 1)
                            Case Else
                                decim = sDec(1).Substring(0, 2)
                        End Select
                    Case Else
                        Select Case decimali
                            Case 3
                                decim = sDec(1).Substring(0, 3)
                            Case 2
                                decim = sDec(1).Substring(0, 2)
                            Case 1
                                decim = sDec(1).Substring(0, 1)
                            Case Else
                                decim = sDec(1).Substring(0, 2)
                        End Select
                End Select

            Else
                decim = 0
            End If
        Else
            decim = 0
        End If

        Dim vstr As String = celo
        vstr = Microsoft.VisualBasic.Space(10 - decimali - Len(vstr)) & vstr
        ' Converting to Integer drops the fraction's leading zeros, and this loop puts them back:
        ' 3.05 gives decim 5, which is padded to "05".
        Dim deci As String = decim
        If Len(deci) < decimali Then
            For i As Integer = 1 To decimali - Len(deci)
                deci = "0" & deci
            Next
        End If
        Dim flng As Integer
        Dim l As Integer
        flng = decimali - Len(deci)
        For l = 1 To flng
            deci = deci & "0"
        Next

        BT = vstr & deci

    End Function


    Public Function To1251(ByVal Tekst As String) As String
        ' Round-trips the text through code page 1251, so it keeps only characters that page can
        ' hold; the encoding's fallback replaces the others.
        Dim cp1251Bytes() As Byte = Encoding.GetEncoding(1251).GetBytes(Tekst)
        Return Encoding.GetEncoding(1251).GetString(cp1251Bytes)
    End Function

#End Region
#Region "Printer commands"
    Public Function Header() As String
        ' Fixed command with no variable data; its last four characters are a literal and are not
        ' computed by GetCRC.
        Dim PF As String = Chr(ENUM_comm_codes.STX)
        PF &= "Sq1"
        PF &= Space(17)
        PF &= "0"
        PF &= Space(17)
        PF &= "0"
        PF &= Chr(ENUM_comm_codes.ETX)
        PF &= "006D"

        Return PF
    End Function

    ''' <summary>
    ''' Layout: Dq, type, 18-character name, one tax-group character, price, quantity, amount, 11
    ''' spaces, ETX. DDV must be exactly one character, or every later field shifts.
    ''' </summary>
    Public Function PrintLine(ByVal Akcija As Integer, ByVal S As Stavka) As String
        Dim PL As String = "Dq"

        ' The type character comes from the TipSmetka property: "1" for NORMAL, "F" for anything
        ' else.
        If _TipSmetka = ENUM_TipSmetka.NORMAL Then
            PL &= "1"
        Else
            PL &= "F"
        End If

        ' The truncation writes back to the Stavka itself, so the caller's item keeps the
        ' shortened name.
        If S.Naziv.Length > 18 Then
            S.Naziv = S.Naziv.Substring(0, 18)
        End If

        ' Pads to exactly 18 characters so the tax group always starts at the same offset.
        PL &= Microsoft.VisualBasic.Left(To1251(S.Naziv), 18) & Microsoft.VisualBasic.Space(18 - Len(S.Naziv))
        PL &= S.DDV
        ' Price has 2 implied decimals, quantity 3 and amount 2; for example, Cena 12.5 and Kol 2
        ' give "      1250", "      2000" and "      2500".
        PL &= BT(S.Cena, 2)
        PL &= BT(S.Kol, 3)
        PL &= BT(S.Cena * S.Kol, 2)
        PL &= Microsoft.VisualBasic.Space(11)
        PL &= Chr(ENUM_comm_codes.ETX)

        ' Order matters: the checksum is taken over the body ending with the terminator, and
        ' STX is prepended after that.
        PL = Chr(ENUM_comm_codes.STX) & PL & GetCRC(PL)

        Return PL
    End Function

    ''' <summary>Text string for removing fiscal receipt.</summary>
    ''' <returns>Text string</returns>
    Public Function CancelReceipt() As String
        Dim CR As String = "Dq3"
        ' Sixty spaces keep the body at the same 64 characters as an item command.
        CR &= Microsoft.VisualBasic.Space(60)
        CR &= Chr(ENUM_comm_codes.ETB)

        ' The checksum covers the body including ETB, but not the STX added in front.
        CR = Chr(ENUM_comm_codes.STX) & CR & GetCRC(CR)
        Return CR
    End Function

    ''' <summary>Text string for finishing fiscal receipt.</summary>
    ''' <returns>Text string</returns>
    Public Function FinishReceipt(ByVal Value As Single) As String
        Dim CR As String = "Dq4"
        ' Value fills both amount fields. The four fields after them are constant zeros, each ten
        ' characters wide like a BT field.
        CR &= BT(Value, 2)
        CR &= BT(Value, 2)
        CR &= "         0"
        CR &= "         0"
        CR &= "         0"
        CR &= "         0"
        CR &= Chr(ENUM_comm_codes.ETX)

        CR = Chr(ENUM_comm_codes.STX) & CR & GetCRC(CR)
        Return CR
    End Function

    ''' <summary>
    ''' Turns both comma and dot into the current culture's decimal separator, so "12,50" and
    ''' "12.50" read the same. A number that also has a thousands separator ends up with two
    ''' separators.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Broj As String) As String
        Dim NumberDecimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Broj = Broj.Replace(",", NumberDecimalSeparator)
        Broj = Broj.Replace(".", NumberDecimalSeparator)

        Return Broj
    End Function

#End Region


End Class

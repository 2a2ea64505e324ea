''' <summary>
''' Drives a fiscal cash register through clsRazvigorec from a console run with no user interaction.
''' Main reads the port number, starts the log text in strReplyFromECR and opens R. It then checks
''' the executable's folder for several command files in a fixed order and hands the first one found
''' to its parser, then deletes that file. Each parser reads Windows-1251 text and dispatches
''' report, cash, status and receipt lines to thin wrappers over R, then calls WriteLogFile. R's
''' event handlers append to the same strReplyFromECR, so the log keeps device messages and parser
''' output in the order they occurred.
''' </summary>
Module modMain

    ''' <summary>
    ''' Фискален апарат Razvigorec
    ''' </summary>
    Private WithEvents R As RenlaRia.Fiscal.Razvigorec.clsRazvigorec
    ''' <summary>
    ''' Бројот на порта на која е поврзан фискалниот апарат
    ''' </summary>
    Private ComPort As Integer = 1
    ''' <summary>
    ''' Статус од фискалниот апарат
    ''' </summary>
    Private strReplyFromECR As String = ""

    ''' <summary>
    ''' Processes at most one command file per run, and a file found earlier in the order below
    ''' hides any later ones until a following run. If none of the files exists, no parser runs and
    ''' WriteLogFile is never called, so the previous .log file is left as it was.
    ''' </summary>
    Public Sub Main(ByVal Args() As String)
        ' Any argument ends the run before the port is read or the device is opened; only "?" also
        ' prints the usage text.
        If Args.Length > 0 Then
            If Args(0) = "?" Then
                Console.WriteLine(Help_Usage())
            End If
            Exit Sub
        End If

        ' This must come before the constructor below, because R is built with whatever value
        ' ComPort holds at that moment.
        GetComPortNumber()

        ' The header is written before R exists so that events R raises while connecting are
        ' appended after it. Every later status block and error is appended to this same string.
        strReplyFromECR = "____________________________________________________________" & vbCrLf
        strReplyFromECR &= "Фискален апарат на порта: " & ComPort.ToString & vbCrLf
        strReplyFromECR &= "____________________________________________________________" & vbCrLf
        ' Assigning a WithEvents field attaches the Handles methods at the end of the module, so
        ' from here on device events feed strReplyFromECR.
        R = New RenlaRia.Fiscal.Razvigorec.clsRazvigorec(ComPort)

        ' PF500.in has first priority. The file is deleted after parsing even when parsing failed,
        ' because each parser catches its own exceptions and records them in the log instead.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\PF500.in") Then
            ParseFileIn()
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\PF500.in")
            Exit Sub
        End If

        ' GetTextFileName gives the folder plus the assembly name, so for an assembly named
        ' Razvigorec this looks for Razvigorec.txt, the name the usage text describes.
        If My.Computer.FileSystem.FileExists(GetTextFileName() & ".txt") Then
            ParseFileTxt()
            My.Computer.FileSystem.DeleteFile(GetTextFileName() & ".txt")
            Exit Sub
        End If


        ' Both spellings lead to ParseFileBravo, which always opens the name Smetka.txt, whichever
        ' of the two checks matched. Whether names that differ only in letter case are distinct
        ' files depends on the file system.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\smetka.txt") Then
            ParseFileBravo()
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\smetka.txt")
            Exit Sub
        End If

        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\Smetka.txt") Then
            ParseFileBravo()
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Smetka.txt")
            Exit Sub
        End If

        ' Storno.txt and storno.txt go to two separate parsers, each opening its own spelling.
        ' Both treat every line as a refund item.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\Storno.txt") Then
            ParseFileBravoStorno()
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Storno.txt")
            Exit Sub
        End If

        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\storno.txt") Then
            ParseFileBravoStornoS()
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\storno.txt")
            Exit Sub
        End If

        ' Same commands as the assembly-named .txt file.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\Razvig.txt") Then
            ' Handled by ParseFileTxtSkrateno, which reads this fixed file name rather than one
            ' built from the assembly name.
            ParseFileTxtSkrateno()
            My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\Razvig.txt")
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Reads &lt;assembly&gt;.ini from the executable's folder. The text must begin exactly with
    ''' "COM:", and the part after the first colon becomes the port, so "COM:3" gives 3. Any
    ''' failure, such as a missing or non-numeric part, is swallowed and ComPort keeps its default
    ''' of 1.
    ''' </summary>
    Public Sub GetComPortNumber()

        Try
            If My.Computer.FileSystem.FileExists(GetTextFileName() & ".ini") Then
                Dim ComAndNumber As String = My.Computer.FileSystem.ReadAllText(GetTextFileName() & ".ini")
                If ComAndNumber.StartsWith("COM:") Then
                    ' Split(":")(1) takes only the second piece, so in "COM:3:x" the trailing ":x"
                    ' is ignored and the port is 3.
                    ComPort = CInt(ComAndNumber.Split(":")(1))
                End If
            End If
        Catch ex As Exception
            'Тивко пробав…
        End Try

    End Sub


    ''' <summary>
    ''' Го враќа делот за поддршка
    ''' </summary>
    Private Function Help_Usage() As String

        ' The text is in Latin transliteration and describes the assembly-named .txt command
        ' format. ParseFileTxt also accepts #C, which cancels the receipt, and #N, which prints
        ' non-fiscal text; neither is listed here.
        Dim strHelp_Usage As String

        strHelp_Usage = "======================================================================" & vbCrLf
        strHelp_Usage &= "Nacin na Koristenje na Razvigorec.exe" & vbCrLf
        strHelp_Usage &= "Razvigorec.exe" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "Vo folderot na Razvigorec.exe treba da ima fajl Razvigorec.txt:" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "Statusite se citaat od datotekata Razvigorec.log" & vbCrLf
        strHelp_Usage &= "Sodrzinata na fajlot za status e:" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "#Y - Datum i vreme na fiskalniot aparat" & vbCrLf
        strHelp_Usage &= "#R - Totali na smetkata" & vbCrLf
        strHelp_Usage &= "#T - Dnevni totali" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "Sodrzinata na fajlot za izvestai e:" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "#Z - Dneven finansiski izvestaj" & vbCrLf
        strHelp_Usage &= "#X - Kontrolen izvestaj" & vbCrLf
        strHelp_Usage &= "#PddMMyy;ddMMyy - Periodicen izvestaj od datum do datum" & vbCrLf
        strHelp_Usage &= "#DddMMyy;ddMMyy - Detalen periodicen izvestaj od datum do datum" & vbCrLf
        strHelp_Usage &= "#Ixxxx.00 - Vnesuvanje na pari vo kasata" & vbCrLf
        strHelp_Usage &= "#Oxxxx.00 - Iznesuvanje na pari od kasata" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "Sodrzinata na fajlot za smetka e:" & vbCrLf
        strHelp_Usage &= "----------------------------------------------------------------------" & vbCrLf
        strHelp_Usage &= "#F - Fiskalna smetka ili " & vbCrLf
        strHelp_Usage &= "#S - Storna smetka" & vbCrLf
        strHelp_Usage &= "@ImeNaArtikal;DDV;Cena;Kolicina;<MakedonskiProizvod>;<OboenaNafta>" & vbCrLf
        strHelp_Usage &= "      ImeNaArtikal - do 32 karakteri, latinica ili kirilica Windows 1251" & vbCrLf
        strHelp_Usage &= "      DDV - A, B, V ili G" & vbCrLf
        strHelp_Usage &= "      Cena - " & vbCrLf
        strHelp_Usage &= "      Kolicina - " & vbCrLf
        strHelp_Usage &= "      <MakedonskiProizvod> - 1 za makedonski proizvod ili 0 za ostanati" & vbCrLf
        strHelp_Usage &= "      <OboenaNafta> - 1 za nafta za domakinstvo ili 0 za ostanati" & vbCrLf
        strHelp_Usage &= "#G - Plakanje vo gotovo ili " & vbCrLf
        strHelp_Usage &= "#K - Plakanje so karticka" & vbCrLf

        strHelp_Usage &= "======================================================================" & vbCrLf

        Return strHelp_Usage
    End Function

    ''' <summary>
    ''' Returns the folder path and assembly name with no extension, so that callers can append
    ''' ".txt", ".ini" or ".log" to build the three companion file names.
    ''' </summary>
    Private Function GetTextFileName() As String
        Dim strTextFileName As String

        strTextFileName = My.Application.Info.DirectoryPath
        strTextFileName &= "\"
        strTextFileName &= My.Application.Info.AssemblyName

        Return strTextFileName

    End Function

    ''' <summary>
    ''' Each run replaces the log completely, so whoever reads the .log file sees only this run's
    ''' header, statuses and errors. It is called once, at the end of each parser, so text appended
    ''' after that call is not saved.
    ''' </summary>
    Private Sub WriteLogFile()
        If My.Computer.FileSystem.FileExists(GetTextFileName() & ".log") Then
            My.Computer.FileSystem.DeleteFile(GetTextFileName() & ".log")
        End If
        My.Computer.FileSystem.WriteAllText(GetTextFileName() & ".log", strReplyFromECR, False)
    End Sub

    ''' <summary>
    ''' Parses a number that uses "." as the decimal point, whatever the current culture. For
    ''' example, "12.50" joins to "1250", which is divided by 10^2 to give 12.5. Text without a dot
    ''' goes to CDec, which follows the current culture. Text that is not a number throws.
    ''' </summary>
    Private Function FormatNumber(ByVal Broj As String) As Decimal

        ' Only the first two dot-separated pieces are used. For example, ".5" joins to "5" and is
        ' divided by 10 to give 0.5, "5." joins to "5" and is divided by 10^0 to give 5, and
        ' "-12.50" becomes -1250 / 100 = -12.5.
        Dim strTempNumber() As String = Broj.Split(".")
        Dim result As Decimal

        If strTempNumber.Length = 1 Then
            result = CDec(Broj)
        Else
            ' The divisor 10 ^ n is a Double, so the quotient passes through Double before it is
            ' stored in the Decimal result.
            result = CDec(strTempNumber(0) & strTempNumber(1)) / (10 ^ strTempNumber(1).Length)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Formats a Decimal with a comma as the decimal separator. For example, 12.5 with 2 digits
    ''' scales to 1250, and "12" &amp; "," &amp; "50" gives "12,50". Zero is a separate case that
    ''' yields "0." followed by DecimalDigits zeros.
    ''' </summary>
    Private Function FormatNumber(ByVal Number As Decimal, ByVal DecimalDigits As Integer) As String

        Dim strresult As String
        Dim decSourceNumber As Long

        If Number = 0 Then
            strresult = "0."
            For i As Integer = 1 To DecimalDigits
                strresult &= "0"
            Next
        Else

            ' CLng rounds the scaled value to a whole number, with halves going to the even
            ' neighbour, so any digits beyond DecimalDigits are lost here.
            decSourceNumber = CLng(Number * (10 ^ DecimalDigits))

            If decSourceNumber < 10 ^ DecimalDigits Then
                strresult = "0," & Format(decSourceNumber, "000")
            Else
                strresult = Left(CStr(decSourceNumber), Len(CStr(decSourceNumber)) - DecimalDigits) & "," & Right(CStr(decSourceNumber), DecimalDigits)
            End If
        End If

        Return strresult
    End Function

#Region " ParseFile"

    ''' <summary>
    ''' Параметри од .in датотека
    ''' </summary>
    Private Sub ParseFileIn()

        ' Reads the tab-separated PF500.in layout. Unlike the .txt parsers, this one collects the
        ' items in lstStavki and sends the whole receipt in a single FiskalnaSmetka call when the
        ' payment line arrives. isFiskalna and isStorna stay set for the rest of the file once
        ' their header line is seen.
        Dim isFiskalna As Boolean = False
        Dim isStorna As Boolean = False
        Dim lstStavki As New List(Of RenlaRia.Fiscal.Razvigorec.Stavka)
        ' Marks the receipt header line so that, on that same pass, it is not also read as an item
        ' or payment line below.
        Dim PecatenaStavka As Boolean = False

        Dim filestream As IO.StreamReader = Nothing

        Try
            ' Code page 1251 lets Cyrillic article names and VAT letters come through as the
            ' matching Unicode characters.
            filestream = New IO.StreamReader(My.Application.Info.DirectoryPath & "\PF500.in", System.Text.Encoding.GetEncoding(1251))
            Dim ln As String = ""

            While filestream.Peek <> -1
                PecatenaStavka = False

                ln = filestream.ReadLine()
                ' Command prefixes are tested on the trimmed line, while the Substring calls below
                ' count positions in the untrimmed line, so leading spaces shift the fields they
                ' read.
                If ln.Trim.StartsWith("{E") Then
                    Z_Report()
                ElseIf ln.Trim.StartsWith("!O") Then
                    ' The first date is read from characters 2–7 and the second from characters
                    ' 9–14, with one separator character of any kind between them. ParseExact with
                    ' "ddMMyy" throws on anything else, and the catch block then ends the whole
                    ' file.
                    Periodicen_Report(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.Trim.StartsWith("!^") Then
                    Periodicen_ReportDetalen(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.Trim.StartsWith("#E2") Then
                    X_Report()
                ElseIf ln.Trim.StartsWith("$F") Then
                    ' A "$F-" prefix means cash out and any other "$F" means cash in. The amount
                    ' is whatever follows once the prefix is removed, read with "." as the decimal
                    ' point.
                    If ln.Substring(2, 1) = "-" Then
                        CasheOut(FormatNumber(ln.Replace("$F-", "").Trim))
                    Else
                        CasheIn(FormatNumber(ln.Replace("$F", "").Trim))
                    End If
                ElseIf ln.Contains("01,0000,1") Then
                    ' This header is matched anywhere in the line, while the refund header below
                    ' must start the trimmed line. Either header switches on item collection.
                    isFiskalna = True
                    PecatenaStavka = True
                ElseIf ln.Trim.StartsWith("U1,0000,1") Then
                    isStorna = True
                    PecatenaStavka = True
                End If
                ' Lines before a receipt header are never read as items, so stray lines do not
                ' throw here.
                If (isFiskalna Or isStorna) = True Then
                    If PecatenaStavka = False Then
                        ' A line starting with one of these four prefixes closes the receipt; the
                        ' test uses the untrimmed line. Every other line after the header is read
                        ' as an item.
                        If ln.StartsWith("$5") Or ln.StartsWith("&5") Or ln.StartsWith("#5") Or ln.StartsWith(" 5") Then
                            Dim decPayment As Decimal = 0
                            If ln.Contains("P") Then
                                ' The amount is taken after the first "P" in the second tab field.
                                ' For example, a payment line whose second field is "P100.00"
                                ' gives 100. A missing tab makes Split(vbTab)(1) throw, and the
                                ' receipt is then not printed.
                                decPayment = FormatNumber((ln.Split(vbTab)(1)).Split("P")(1))
                            Else
                                decPayment = 0
                            End If
                            ' "P" is searched for anywhere in the line, so a line containing both
                            ' "P" and "C" is paid in cash. Lines with neither letter are also sent
                            ' as cash.
                            If ln.Contains("P") Then
                                PecatiSmetkaFiskalna(lstStavki.ToArray, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, isStorna, decPayment)
                            ElseIf ln.Contains("C") Then
                                PecatiSmetkaFiskalna(lstStavki.ToArray, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.SoKarticka, isStorna, decPayment)
                            Else
                                'Го стравив на Цени во Валута
                                PecatiSmetkaFiskalna(lstStavki.ToArray, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, isStorna, decPayment)
                            End If
                            ' Reading stops at the payment line and later lines are ignored. If
                            ' the file ends without a payment line, the collected items are never
                            ' sent.
                            Exit While
                        Else
                            Dim tmStavka As New RenlaRia.Fiscal.Razvigorec.Stavka
                            ' The first tab field, without its first two characters, becomes the
                            ' article name, with "/", "-" and ":" turned into spaces.
                            tmStavka.Artikal = ln.Split(vbTab)(0).Remove(0, 2).Replace("/", " ").Replace("-", " ").Replace(":", " ")

                            ' Only the first character of the second field picks the VAT group, in
                            ' Latin or Cyrillic. An unmatched letter leaves DDV at the Stavka
                            ' default.
                            Select Case Left(ln.Split(vbTab)(1), 1).ToUpper
                                Case "A", "А"
                                    tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.A
                                Case "B", "Б"
                                    tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.B
                                Case "V", "C", "В", "Ц"
                                    tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.C
                                Case "G", "D", "Г", "Д"
                                    tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.D
                            End Select

                            ' The second field looks like <VAT letter><price>*<quantity>. For
                            ' example, "A120.50*2" drops the "A" to give a price of 120.5, and the
                            ' part after "*" gives a quantity of 2.
                            tmStavka.Cena = FormatNumber((ln.Split(vbTab)(1)).Split("*")(0).Remove(0, 1))
                            tmStavka.Kolicina = FormatNumber((ln.Split(vbTab)(1)).Split("*")(1))

                            lstStavki.Add(tmStavka)
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            ' Parse errors are appended with no line breaks around them, and the log is still
            ' written below. Because this format prints only at the payment line, an error sends
            ' nothing to the device.
            strReplyFromECR &= "!!!!!! Error Parse File !!!!!!"
            strReplyFromECR &= ex.Message
            strReplyFromECR &= "****** Error Parse File ******"
        Finally
            ' Closing in Finally releases the file before Main deletes it, even after an error.
            If filestream IsNot Nothing Then filestream.Close()
            filestream = Nothing
        End Try


        WriteLogFile()
    End Sub

    ''' <summary>
    ''' Параметри од .txt датотека
    ''' </summary>
    Private Sub ParseFileTxt()

        ' Parses the assembly-named .txt file. Commands run as soon as their line is read, and
        ' items are sent to the device one line at a time, so items sent before a failure stay on
        ' the open receipt. PaymentAmount keeps its default of 0 unless a #G line gives a readable
        ' amount.
        Dim PaymentAmount As Decimal
        Dim filestream As IO.StreamReader
        Dim isFiskalna As Boolean = False
        Dim isStorna As Boolean = False

        filestream = Nothing

        Try
            ' The file is read as Windows-1251, as the usage text says for article names.
            filestream = New IO.StreamReader(GetTextFileName() & ".txt", System.Text.Encoding.GetEncoding(1251))
            Dim ln As String = ""

            While filestream.Peek <> -1
                ln = filestream.ReadLine
                ' Prefixes are matched case-sensitively at the very start of the untrimmed line,
                ' so a leading space makes the line match nothing.
                If ln.StartsWith("#Z") Then
                    Z_Report()
                ElseIf ln.StartsWith("#P") Then
                    ' The same fixed positions as in ParseFileIn apply: characters 2–7 and 9–14 in
                    ' ddMMyy, for example "#P" then six digits, any separator, then six digits.
                    Periodicen_Report(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.StartsWith("#D") Then
                    Periodicen_ReportDetalen(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.StartsWith("#X") Then
                    X_Report()
                ElseIf ln.StartsWith("#I") Then
                    ' Amounts use "." as the decimal point, as the usage text says.
                    CasheIn(FormatNumber(ln.Replace("#I", "")))
                ElseIf ln.StartsWith("#O") Then
                    CasheOut(FormatNumber(ln.Replace("#O", "")))
                ElseIf ln.StartsWith("#Y") Then
                    DeviceDateTime()
                ElseIf ln.StartsWith("#R") Then
                    ReceiptTotals()
                ElseIf ln.StartsWith("#T") Then
                    DailyTotals()
                ElseIf ln.StartsWith("#C") Then
                    ' Cancelling ends the file: lines after #C are not read, and any receipt lines
                    ' still to come are dropped.
                    CancelReceipt()
                    Exit While
                ElseIf ln.StartsWith("#N") Then
                    ' Everything after "#N" is sent unchanged as non-fiscal text. Replace removes
                    ' every "#N" in the line, not only the prefix.
                    PrintNonFiscal(ln.Replace("#N", ""))
                ElseIf ln.StartsWith("#F") Then
                    ' #F and #S only set the mode and send nothing themselves. The first item line
                    ' after them is the first call that reaches the device.
                    isFiskalna = True
                ElseIf ln.StartsWith("#S") Then
                    isStorna = True
                End If

                ' Both flags can end up set if both headers appear. The item branch below then
                ' prints as a sale, because isFiskalna is tested first.
                If (isFiskalna Or isStorna) = True Then
                    If ln.StartsWith("#G") Then
                        ' "#G500.00" pays 500 in cash, while a bare "#G" or an unreadable amount
                        ' such as "#Gabc" pays with 0.
                        If ln.Replace("#G", "").Length > 0 Then
                            Try
                                PaymentAmount = FormatNumber(ln.Replace("#G", ""))
                            Catch ex As Exception
                                PaymentAmount = 0
                            End Try
                        End If
                        ' Payment ends the file, so the receipt must be the last thing in it.
                        PlatiSmetka(RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, PaymentAmount)
                        Exit While
                    ElseIf ln.StartsWith("#K") Then
                        ' Card payments always pass 0 as the amount handed over.
                        PlatiSmetka(RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.SoKarticka, 0)
                        Exit While
                    ElseIf ln.StartsWith("@") Then
                        ' The layout is @name;VAT;price;quantity[;Macedonian[;oil]]. For example,
                        ' "@Bread;A;12.50;2;1" gives name "Bread", group A, price 12.5, quantity 2
                        ' and Macedonian product Yes, with oil No. Fewer than four fields makes
                        ' the indexing throw and ends the file.
                        Dim strStavkaParts As String() = ln.Split(";")

                        Dim tmStavka As New RenlaRia.Fiscal.Razvigorec.Stavka
                        tmStavka.Artikal = strStavkaParts(0).Remove(0, 1).Replace("/", " ").Replace("-", " ").Replace(":", " ")

                        ' Here the whole field must equal one letter, unlike ParseFileIn, which
                        ' reads only the first character. "AA" or an empty field leaves the Stavka
                        ' default.
                        Select Case strStavkaParts(1).ToUpper
                            Case "A", "А"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.A
                            Case "B", "Б"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.B
                            Case "V", "C", "В", "Ц"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.C
                            Case "G", "D", "Г", "Д"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.D
                        End Select

                        ' Price comes before quantity here, while the Bravo files use
                        ' name;quantity;VAT;price.
                        tmStavka.Cena = FormatNumber(strStavkaParts(2))
                        tmStavka.Kolicina = FormatNumber(strStavkaParts(3))

                        ' The mineral oil flag may be left out after the Macedonian one, and then
                        ' means No. Accepted "yes" values are "1", "T",
                        ' "YES", "DA", "ДА", Cyrillic "Т" or "-1", in any case; anything else
                        ' means No. Without flags the item keeps the Stavka defaults.
                        If strStavkaParts.Length > 4 Then
                            Select Case strStavkaParts(4).ToUpper
                                Case "1", "T", "YES", "DA", "ДА", "Т", "-1"
                                    tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.Yes
                                Case Else
                                    tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.No
                            End Select

                            Select Case If(strStavkaParts.Length > 5, strStavkaParts(5), "").ToUpper
                                Case "1", "T", "YES", "DA", "ДА", "Т", "-1"
                                    tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.Yes
                                Case Else
                                    tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.No
                            End Select

                        End If

                        ' Each item is printed immediately, so the receipt grows on the device
                        ' line by line until #G or #K pays it.
                        If isFiskalna Then
                            PecatiStavka(tmStavka, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.Prodazba.FiskalnaSmetka)
                        ElseIf isStorna Then
                            ' Refunds pass -1 in place of a Prodazba value; PecatiStavka turns
                            ' exactly -1 into a refund item.
                            PecatiStavka(tmStavka, -1)
                        End If

                    End If
                End If
            End While
        Catch ex As Exception
            ' Items already printed before the failing line remain on the device, and the error
            ' text goes to the log.
            strReplyFromECR &= "!!!!!! Error Parse File !!!!!!"
            strReplyFromECR &= ex.Message
            strReplyFromECR &= "****** Error Parse File ******"
        Finally
            If filestream IsNot Nothing Then filestream.Close()
        End Try

        WriteLogFile()
    End Sub

    ''' <summary>
    ''' Параметри од Bravo
    ''' </summary>
    Private Sub ParseFileBravo()

        ' Reads Smetka.txt. Commands run as in the .txt format, and every other line is read as
        ' an item in the layout name;quantity;VAT;price. Items are never marked as Macedonian
        ' products or mineral oil.
        Dim filestream As IO.StreamReader = Nothing
        Dim isFiskalna As Boolean = False
        Dim lstStavki As New List(Of RenlaRia.Fiscal.Razvigorec.Stavka)
        Dim isStorna As Boolean = False

        Try
            ' The file name is fixed as Smetka.txt here, whichever spelling Main found.
            filestream = New IO.StreamReader(My.Application.Info.DirectoryPath & "\Smetka.txt", System.Text.Encoding.GetEncoding(1251))
            Dim ln As String = ""

            While filestream.Peek <> -1
                ln = filestream.ReadLine
                If ln.StartsWith("#Z") Then
                    Z_Report()
                ElseIf ln.StartsWith("#P") Then
                    Periodicen_Report(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.StartsWith("#D") Then
                    Periodicen_ReportDetalen(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.StartsWith("#X") Then
                    X_Report()
                ElseIf ln.StartsWith("#I") Then
                    CasheIn(FormatNumber(ln.Replace("#I", "")))
                ElseIf ln.StartsWith("#O") Then
                    CasheOut(FormatNumber(ln.Replace("#O", "")))
                ElseIf ln.StartsWith("#Y") Then
                    DeviceDateTime()
                ElseIf ln.StartsWith("#R") Then
                    ReceiptTotals()
                ElseIf ln.StartsWith("#T") Then
                    DailyTotals()
                ElseIf ln.StartsWith("#C") Then
                    CancelReceipt()
                    ' Exit Try skips the final print but still runs Finally and WriteLogFile, so
                    ' #C leaves a log and prints no receipt.
                    Exit Try
                ElseIf ln.StartsWith("#N") Then
                    PrintNonFiscal(ln.Replace("#N", ""))
                ElseIf ln.StartsWith("#F") Then
                    isFiskalna = True
                ElseIf ln.StartsWith("#S") Then
                    isStorna = True
                End If
                ' Every "#" line, known or not, is kept out of item parsing; this includes #F and
                ' #S, which only set flags.
                If ln.StartsWith("#") Then Continue While

                ' Any other line must have at least four ";" fields. A blank line splits into one
                ' field, so parts(1) throws and the whole receipt is dropped.
                Dim strStavkaParts As String() = ln.Split(";")
                Dim tmStavka As New RenlaRia.Fiscal.Razvigorec.Stavka
                tmStavka.Artikal = strStavkaParts(0).Replace("/", " ").Replace("-", " ").Replace(":", " ")
                ' Quantity is the second field, read with "." as the decimal point.
                tmStavka.Kolicina = FormatNumber(strStavkaParts(1))
                Select Case strStavkaParts(2).ToUpper
                    Case "A", "А"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.A
                    Case "B", "Б"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.B
                    Case "V", "C", "В", "Ц"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.C
                    Case "G", "D", "Г", "Д"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.D
                End Select
                tmStavka.Cena = FormatNumber(strStavkaParts(3))
                tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.No
                tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.No
                lstStavki.Add(tmStavka)
            End While
            ' Reached only when the whole file was read, so a parse error or #C prints nothing. It
            ' is always paid in cash with no tendered amount, and it is a refund only if a #S line
            ' was seen.
            PecatiSmetkaFiskalna(lstStavki.ToArray, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, isStorna, 0)
        Catch ex As Exception
            strReplyFromECR &= "!!!!!! Error Parse File !!!!!!"
            strReplyFromECR &= ex.Message
            strReplyFromECR &= "****** Error Parse File ******"
        Finally
            If filestream IsNot Nothing Then filestream.Close()
        End Try

        ' The log is written whether the receipt printed, was cancelled or failed.
        WriteLogFile()
    End Sub

    ''' <summary>
    ''' Reads Storno.txt with no commands: every line is an item in the layout
    ''' name;quantity;VAT;price, and the whole file is sent as one refund paid in cash with 0 handed
    ''' over.
    ''' </summary>
    Private Sub ParseFileBravoStorno()

        Dim filestream As IO.StreamReader = Nothing
        Dim lstStavki As New List(Of RenlaRia.Fiscal.Razvigorec.Stavka)

        Try
            filestream = New IO.StreamReader(My.Application.Info.DirectoryPath & "\Storno.txt", System.Text.Encoding.GetEncoding(1251))

            Dim ln As String = ""

            While filestream.Peek <> -1
                ln = filestream.ReadLine
                ' A blank line, or one with fewer than four fields, throws and cancels the whole
                ' refund.
                Dim strStavkaParts As String() = ln.Split(";")
                Dim tmStavka As New RenlaRia.Fiscal.Razvigorec.Stavka
                tmStavka.Artikal = strStavkaParts(0).Replace("/", " ").Replace("-", " ").Replace(":", " ")
                tmStavka.Kolicina = FormatNumber(strStavkaParts(1))
                Select Case strStavkaParts(2).ToUpper
                    Case "A", "А"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.A
                    Case "B", "Б"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.B
                    Case "V", "C", "В", "Ц"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.C
                    Case "G", "D", "Г", "Д"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.D
                End Select
                tmStavka.Cena = FormatNumber(strStavkaParts(3))
                ' Every refund item from this file is marked as a Macedonian product, unlike
                ' Smetka.txt items, which are marked No.
                tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.Yes
                tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.No
                lstStavki.Add(tmStavka)
            End While
            ' Reached only when the whole file was read, so a parse error prints nothing.
            PecatiSmetkaFiskalna(lstStavki.ToArray, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, True, 0)
        Catch ex As Exception
            strReplyFromECR &= "!!!!!! Error Parse File !!!!!!"
            strReplyFromECR &= ex.Message
            strReplyFromECR &= "****** Error Parse File ******"
        Finally
            If filestream IsNot Nothing Then filestream.Close()
        End Try

        WriteLogFile()
    End Sub

    ''' <summary>
    ''' Does the same as ParseFileBravoStorno, field for field, including the Macedonian product
    ''' flag, but opens the lower-case storno.txt name.
    ''' </summary>
    Private Sub ParseFileBravoStornoS()

        Dim filestream As IO.StreamReader = Nothing
        Dim lstStavki As New List(Of RenlaRia.Fiscal.Razvigorec.Stavka)

        Try
            filestream = New IO.StreamReader(My.Application.Info.DirectoryPath & "\storno.txt", System.Text.Encoding.GetEncoding(1251))

            Dim ln As String = ""

            While filestream.Peek <> -1
                ln = filestream.ReadLine
                Dim strStavkaParts As String() = ln.Split(";")
                Dim tmStavka As New RenlaRia.Fiscal.Razvigorec.Stavka
                tmStavka.Artikal = strStavkaParts(0).Replace("/", " ").Replace("-", " ").Replace(":", " ")
                tmStavka.Kolicina = FormatNumber(strStavkaParts(1))
                Select Case strStavkaParts(2).ToUpper
                    Case "A", "А"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.A
                    Case "B", "Б"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.B
                    Case "V", "C", "В", "Ц"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.C
                    Case "G", "D", "Г", "Д"
                        tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.D
                End Select
                tmStavka.Cena = FormatNumber(strStavkaParts(3))
                tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.Yes
                tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.No
                lstStavki.Add(tmStavka)
            End While
            ' Reached only when every line parsed, so a bad line sends nothing to the device.
            PecatiSmetkaFiskalna(lstStavki.ToArray, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, True, 0)
        Catch ex As Exception
            strReplyFromECR &= "!!!!!! Error Parse File !!!!!!"
            strReplyFromECR &= ex.Message
            strReplyFromECR &= "****** Error Parse File ******"
        Finally
            If filestream IsNot Nothing Then filestream.Close()
        End Try

        WriteLogFile()
    End Sub

    ''' <summary>
    ''' Параметри од .txt датотека
    ''' </summary>
    Private Sub ParseFileTxtSkrateno()

        ' Reads Razvig.txt in the executable's folder and mirrors ParseFileTxt line for line. A
        ' change to the command set or the item layout in one parser has to be copied into the
        ' other for both files to keep behaving alike.
        Dim PaymentAmount As Decimal
        Dim filestream As IO.StreamReader
        Dim isFiskalna As Boolean = False
        Dim isStorna As Boolean = False

        filestream = Nothing

        Try
            filestream = New IO.StreamReader(My.Application.Info.DirectoryPath & "\Razvig.txt", System.Text.Encoding.GetEncoding(1251))
            Dim ln As String = ""

            While filestream.Peek <> -1
                ln = filestream.ReadLine
                If ln.StartsWith("#Z") Then
                    Z_Report()
                ElseIf ln.StartsWith("#P") Then
                    Periodicen_Report(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.StartsWith("#D") Then
                    Periodicen_ReportDetalen(Date.ParseExact(ln.Substring(2, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None), Date.ParseExact(ln.Substring(9, 6), "ddMMyy", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None))
                ElseIf ln.StartsWith("#X") Then
                    X_Report()
                ElseIf ln.StartsWith("#I") Then
                    CasheIn(FormatNumber(ln.Replace("#I", "")))
                ElseIf ln.StartsWith("#O") Then
                    CasheOut(FormatNumber(ln.Replace("#O", "")))
                ElseIf ln.StartsWith("#Y") Then
                    DeviceDateTime()
                ElseIf ln.StartsWith("#R") Then
                    ReceiptTotals()
                ElseIf ln.StartsWith("#T") Then
                    DailyTotals()
                ElseIf ln.StartsWith("#C") Then
                    CancelReceipt()
                    ' As in ParseFileTxt, #C stops reading, so nothing after it runs.
                    Exit While
                ElseIf ln.StartsWith("#N") Then
                    PrintNonFiscal(ln.Replace("#N", ""))
                ElseIf ln.StartsWith("#F") Then
                    isFiskalna = True
                ElseIf ln.StartsWith("#S") Then
                    isStorna = True
                End If

                If (isFiskalna Or isStorna) = True Then
                    If ln.StartsWith("#G") Then
                        ' A bare "#G" leaves PaymentAmount at 0; an unreadable amount is also
                        ' caught and becomes 0.
                        If ln.Replace("#G", "").Length > 0 Then
                            Try
                                ' As in ParseFileTxt, the amount is read with "." as the decimal
                                ' point regardless of culture.
                                PaymentAmount = FormatNumber(ln.Replace("#G", ""))
                            Catch ex As Exception
                                PaymentAmount = 0
                            End Try
                        End If
                        ' Payment ends reading, so lines after it are ignored.
                        PlatiSmetka(RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo, PaymentAmount)
                        Exit While
                    ElseIf ln.StartsWith("#K") Then
                        PlatiSmetka(RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.SoKarticka, 0)
                        Exit While
                    ElseIf ln.StartsWith("@") Then
                        ' The layout is @name;VAT;price;quantity with optional Macedonian and oil
                        ' flags, as in ParseFileTxt. Fewer than four fields throws and ends the
                        ' file.
                        Dim strStavkaParts As String() = ln.Split(";")

                        Dim tmStavka As New RenlaRia.Fiscal.Razvigorec.Stavka
                        tmStavka.Artikal = strStavkaParts(0).Remove(0, 1).Replace("/", " ").Replace("-", " ").Replace(":", " ")

                        Select Case strStavkaParts(1).ToUpper
                            Case "A", "А"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.A
                            Case "B", "Б"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.B
                            Case "V", "C", "В", "Ц"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.C
                            Case "G", "D", "Г", "Д"
                                tmStavka.DDV = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.VATgroup.D
                        End Select

                        ' Price is the third field and quantity the fourth.
                        tmStavka.Cena = FormatNumber(strStavkaParts(2))
                        tmStavka.Kolicina = FormatNumber(strStavkaParts(3))

                        If strStavkaParts.Length > 4 Then
                            Select Case strStavkaParts(4).ToUpper
                                Case "1", "T", "YES", "DA", "ДА", "Т", "-1"
                                    tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.Yes
                                Case Else
                                    tmStavka.MakedonskiProizvod = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MacedonianProduct.No
                            End Select

                            Select Case If(strStavkaParts.Length > 5, strStavkaParts(5), "").ToUpper
                                Case "1", "T", "YES", "DA", "ДА", "Т", "-1"
                                    tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.Yes
                                Case Else
                                    tmStavka.MineralnoMaslo = RenlaRia.Fiscal.Razvigorec.clsRazvigorec.MineralOil.No
                            End Select

                        End If

                        ' A sale takes precedence when both #F and #S were seen; -1 below marks a
                        ' refund item.
                        If isFiskalna Then
                            PecatiStavka(tmStavka, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.Prodazba.FiskalnaSmetka)
                        ElseIf isStorna Then
                            PecatiStavka(tmStavka, -1)
                        End If

                    End If
                End If
            End While
        Catch ex As Exception
            strReplyFromECR &= "!!!!!! Error Parse File !!!!!!"
            strReplyFromECR &= ex.Message
            strReplyFromECR &= "****** Error Parse File ******"
        Finally
            If filestream IsNot Nothing Then filestream.Close()
        End Try

        WriteLogFile()
    End Sub
#End Region

#Region " Izvestai"

    'Izvestai
    Private Sub Z_Report()
        ' Sent straight to the device with no arguments; any result comes back through R's events.
        R.ZatvoriDen()
    End Sub

    Private Sub X_Report()
        ' Both dates are DateTime.MinValue, because the X-report commands carry no period.
        R.Izvestaj_X(DateTime.MinValue, DateTime.MinValue)
    End Sub

    Private Sub Periodicen_Report(ByVal OdDatum As DateTime, ByVal DoDatum As DateTime)
        R.Izvestaj_Periodicen(OdDatum, DoDatum)
    End Sub

    Private Sub Periodicen_ReportDetalen(ByVal OdDatum As DateTime, ByVal DoDatum As DateTime)
        R.Izvestaj_PeriodicenDetalen(OdDatum, DoDatum)
    End Sub

    Private Sub CasheIn(ByVal Iznos As Decimal)
        ' Cash in and cash out both pass VoGotovo. The amount arrives already parsed and without
        ' its sign prefix, so ParseFileIn's "$F-" case reaches CasheOut with a positive value.
        R.CacheIn(Iznos, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo)
    End Sub

    Private Sub CasheOut(ByVal Iznos As Decimal)
        R.CacheOut(Iznos, RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType.VoGotovo)
    End Sub

#End Region

#Region " Smetka"

    Private Sub PecatiSmetkaFiskalna(ByVal stavki As RenlaRia.Fiscal.Razvigorec.Stavka(), ByVal NacinNaPlacanje As RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType, ByVal Storna As Boolean, Optional ByVal DadeniPari As Decimal = 0)
        ' Receives the whole item list at once; DadeniPari defaults to 0 when no amount handed
        ' over is known.
        R.FiskalnaSmetka(stavki, NacinNaPlacanje, Storna, DadeniPari)
    End Sub

    Private Sub DeviceDateTime()
        ' Reads the device clock and appends it between "###### DeviceDateTime" and "------
        ' DeviceDateTime" marker lines, so a reader of the log can find the block.
        Dim tmTemp As RenlaRia.Fiscal.Razvigorec.DeviceDateTime = R.GetDeviceDateTime

        strReplyFromECR &= "###### DeviceDateTime ######" & vbCrLf
        strReplyFromECR &= "Датум на фискалниот апарат: " & tmTemp.Date & vbCrLf
        strReplyFromECR &= "Време на фискалниот апарат: " & tmTemp.Time & vbCrLf
        strReplyFromECR &= "------ DeviceDateTime ------" & vbCrLf

        tmTemp = Nothing

    End Sub

    Public Sub ReceiptTotals()

        ' Appends the day's receipt number and the unpaid amount of the current receipt between
        ' marker lines.
        Dim tmTemp As RenlaRia.Fiscal.Razvigorec.ReceiptTotals = R.GetReceiptTotals

        strReplyFromECR &= "###### ReceiptTotals ######" & vbCrLf
        strReplyFromECR &= "Реден број на сметка во денот: " & tmTemp.DailyNumber & vbCrLf
        strReplyFromECR &= "Неплатен износ: " & tmTemp.UnpaidAmount & vbCrLf
        strReplyFromECR &= "------ ReceiptTotals ------" & vbCrLf

        tmTemp = Nothing

    End Sub

    Public Sub DailyTotals()

        ' Appends every daily counter and total as one labelled line each, between marker lines,
        ' in the order fiscal turnover, Macedonian turnover, refund turnover, Macedonian refund
        ' turnover, then the same four for VAT, groups A to Г within each.
        Dim tmTemp As RenlaRia.Fiscal.Razvigorec.DailyTotals = R.GetDailyTotals

        strReplyFromECR &= "###### DailyTotals ######" & vbCrLf
        strReplyFromECR &= "Број на фискални сметки: " & tmTemp.Daily_counter_of_fiscal_receipts.ToString & vbCrLf
        strReplyFromECR &= "Број на сторно сметки: " & tmTemp.Daily_counter_of_refund_receipts.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група A: " & tmTemp.Turnover_total_fiscal_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група Б: " & tmTemp.Turnover_total_fiscal_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група В: " & tmTemp.Turnover_total_fiscal_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група Г: " & tmTemp.Turnover_total_fiscal_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група A од македонски производи: " & tmTemp.Turnover_Macedonian_goods_fiscal_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група Б од македонски производи: " & tmTemp.Turnover_Macedonian_goods_fiscal_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група В од македонски производи: " & tmTemp.Turnover_Macedonian_goods_fiscal_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Промет во даночна група Г од македонски производи: " & tmTemp.Turnover_Macedonian_goods_fiscal_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група A: " & tmTemp.Turnover_total_refund_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група Б: " & tmTemp.Turnover_total_refund_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група В: " & tmTemp.Turnover_total_refund_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група Г: " & tmTemp.Turnover_total_refund_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група A од македонски производи: " & tmTemp.Turnover_Macedonian_goods_refund_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група Б од македонски производи: " & tmTemp.Turnover_Macedonian_goods_refund_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група В од македонски производи: " & tmTemp.Turnover_Macedonian_goods_refund_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Сторно промет во даночна група Г од македонски производи: " & tmTemp.Turnover_Macedonian_goods_refund_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група A: " & tmTemp.VAT_total_fiscal_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група Б: " & tmTemp.VAT_total_fiscal_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група В: " & tmTemp.VAT_total_fiscal_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група Г: " & tmTemp.VAT_total_fiscal_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група A од македонски производи: " & tmTemp.VAT_Macedonian_goods_fiscal_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група Б од македонски производи: " & tmTemp.VAT_Macedonian_goods_fiscal_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група В од македонски производи: " & tmTemp.VAT_Macedonian_goods_fiscal_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Данок во даночна група Г од македонски производи: " & tmTemp.VAT_Macedonian_goods_fiscal_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група A: " & tmTemp.VAT_total_refund_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група Б: " & tmTemp.VAT_total_refund_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група В: " & tmTemp.VAT_total_refund_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група Г: " & tmTemp.VAT_total_refund_receipts_VAT_group_D.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група A од македонски производи: " & tmTemp.VAT_Macedonian_goods_refund_receipts_VAT_group_A.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група Б од македонски производи: " & tmTemp.VAT_Macedonian_goods_refund_receipts_VAT_group_B.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група В од македонски производи: " & tmTemp.VAT_Macedonian_goods_refund_receipts_VAT_group_C.ToString & vbCrLf
        strReplyFromECR &= "Сторниран данок во даночна група Г од македонски производи: " & tmTemp.VAT_Macedonian_goods_refund_receipts_VAT_group_D.ToString & vbCrLf
        ' The oil quantity is the last value in the block, written after all the VAT lines.
        strReplyFromECR &= "Вкупна количина на продадени минерални масла кои соджат материи за обележување: " & tmTemp.Quantity_of_mineral_oils_with_marked_elements.ToString & vbCrLf
        strReplyFromECR &= "------ DailyTotals ------" & vbCrLf

        tmTemp = Nothing

    End Sub

    Public Sub CancelReceipt()
        ' Called by #C; every .txt parser stops reading right after it.
        R.PonistenaSmetka()
    End Sub

    Public Sub PrintNonFiscal(ByVal Tekst As String)
        ' The text is passed exactly as taken from the line after "#N".
        R.PrintNonFiscalText(Tekst)
    End Sub

    Public Sub PecatiStavka(ByVal s As RenlaRia.Fiscal.Razvigorec.Stavka, ByVal Storna As RenlaRia.Fiscal.Razvigorec.clsRazvigorec.Prodazba)
        ' Only the exact value -1 means refund, and any other value, including FiskalnaSmetka,
        ' prints a sale item. The parsers pass -1 through the enum parameter directly.
        If Storna = -1 Then
            R.FiskalnaStavka(s, True)
        Else
            R.FiskalnaStavka(s, False)
        End If
    End Sub

    Public Sub PlatiSmetka(ByVal NacinNaPlacanje As RenlaRia.Fiscal.Razvigorec.clsRazvigorec.PaymentType, ByVal DadeniPari As Decimal)
        ' Pays and closes the receipt that the preceding PecatiStavka calls built up.
        R.PlatiSmetka(NacinNaPlacanje, DadeniPari)
    End Sub

#End Region


#Region " RAZVIGOREC Events"

    ''' <summary>
    ''' Event handlers only append text to strReplyFromECR. They reach the log file only if a parser
    ''' later calls WriteLogFile in the same run.
    ''' </summary>
    Private Sub R_DayIsOpen() Handles R.DayIsOpen
        strReplyFromECR &= "Отворен ден" & vbCrLf
    End Sub

    Private Sub R_OpenReceipt() Handles R.OpenReceipt
        strReplyFromECR &= "Има отворена сметка" & vbCrLf
    End Sub

    ''' <summary>
    ''' Device errors are logged as "code-description", one per line.
    ''' </summary>
    Private Sub R_ErrorCOM(ByVal ErrorCode As String, ByVal ErrorDescription As String) Handles R.ErrorCOM
        strReplyFromECR &= ErrorCode & "-" & ErrorDescription & vbCrLf
    End Sub

    ''' <summary>
    ''' Like the other handlers, this only records the event; the parser that issued the call keeps
    ''' running.
    ''' </summary>
    Private Sub R_FatalError() Handles R.FatalError
        strReplyFromECR &= "Фатална грешка" & vbCrLf
    End Sub

    Private Sub R_FiscalMemoryDetached() Handles R.FiscalMemoryDetached
        strReplyFromECR &= "Фискалната меморија не е приклучена" & vbCrLf
    End Sub

    Private Sub R_PrinterDetached() Handles R.PrinterDetached
        strReplyFromECR &= "Принтерот не е приклучен" & vbCrLf
    End Sub

    Private Sub R_FiscalMemoryFull() Handles R.FiscalMemoryFull
        strReplyFromECR &= "Полна фискалната меморија" & vbCrLf
    End Sub

    Private Sub R_PrinterPaperEnd() Handles R.PrinterPaperEnd
        strReplyFromECR &= "Нема хартија во принтерот" & vbCrLf
    End Sub

#End Region

End Module

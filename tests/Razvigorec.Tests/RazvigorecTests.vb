Imports System.IO
Imports Xunit

''' <summary>Razvigorec.exe run from a folder of its own, with the device stand-in ("ecr") on ./COM1.</summary>
Public Class RazvigorecTests

    Private Shared Function NewRig(Optional ByVal Port As String = "COM1", Optional ByVal Condition As String = "") As Rig
        Dim r As New Rig(Path.Combine("003_Razvigorec", "src", "bin", "Debug", "net48"))
        If Port IsNot Nothing Then r.StartDevice(Port, "ecr", Condition)
        Return r
    End Function

    ''' <summary>Writes the input file and runs Razvigorec without arguments, as a user does.</summary>
    Private Shared Sub Run(ByVal r As Rig, ByVal Name As String, ByVal Content As String)
        ' A | in the test text stands for a tab, the field separator of PF500 lines; after each
        ' run the input file must be gone, also when it held a bad line, which the error tests
        ' below rely on.
        r.Write(Name, Content.Replace("|", vbTab))
        r.Mono("Razvigorec.exe")
        Assert.Null(r.Read(Name))
    End Sub

    ''' <summary>
    ''' The ddMMyy form the periodic report commands take; it is read once, when the class is first
    ''' used.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("ddMMyy")

    <Fact>
    Public Sub ArgumentShowsUsageAndLeavesFilesAlone()
        Using r = NewRig()
            r.Write("Razvigorec.txt", "#X" & vbCrLf)
            ' With any argument Razvigorec only prints ("?" the usage, "x" nothing) and touches no
            ' input file, tape or log.
            Assert.Contains("Nacin na Koristenje na Razvigorec.exe", r.Mono("Razvigorec.exe", "?"))
            Assert.Equal("", r.Mono("Razvigorec.exe", "x"))
            Assert.NotNull(r.Read("Razvigorec.txt"))
            Assert.Null(r.Read("tape.txt"))
            Assert.Null(r.Read("Razvigorec.log"))
        End Using
    End Sub

    <Fact>
    Public Sub IniFileChoosesPort()
        Using r = NewRig("COM3")
            r.Write("Razvigorec.ini", "COM:3" & vbLf)
            Run(r, "Razvigorec.txt", "#X" & vbCrLf)
            Assert.Contains("Фискален апарат на порта: 3" & vbCrLf, r.Read("Razvigorec.log"))
            Assert.StartsWith("X REPORT", r.Read("tape.txt"))
            ' Without the file, port 1, where no device is.
            File.Delete(Path.Combine(r.Folder, "Razvigorec.ini"))
            Run(r, "Razvigorec.txt", "#X" & vbCrLf)
            Assert.Contains("Фискален апарат на порта: 1" & vbCrLf, r.Read("Razvigorec.log"))
            Assert.Contains("3-No such file or directory", r.Read("Razvigorec.log"))
        End Using
    End Sub

    <Fact>
    Public Sub PF500FileSellsRefundsAndReports()
        Using r = NewRig()
            ' First run: a hyphen in a name prints as a space, group V prints as C, 25.00 + 6.00 =
            ' 31.00, and $5|P100.00 pays 100.00 cash.
            Run(r, "PF500.in", "01,0000,1" & vbCrLf & "S,Mle-ko|A12.50*2" & vbCrLf & "S,Sok|V2*3" & vbCrLf & "$5|P100.00" & vbCrLf)
            ' Second run: $F with a minus sign is a cash out; #E2, {E, !O and !^ give the X, Z,
            ' periodic and detailed reports; U opens a refund, numbered 1 again after the Z
            ' report, and $5|C pays it by card.
            Run(r, "PF500.in", "$F100.00" & vbCrLf & "$F-20.50" & vbCrLf & "#E2" & vbCrLf & "{E" & vbCrLf &
                "!O" & Today & " " & Today & vbCrLf & "!^" & Today & " " & Today & vbCrLf &
                "U1,0000,1" & vbCrLf & "S,Mleko|A12.50*1" & vbCrLf & "$5|C" & vbCrLf)
            Assert.Matches("^FISCAL RECEIPT 1\nMle ko  A  12.50 x 2.000 = 25.00\nSok  C  2.00 x 3.000 = 6.00\nTOTAL 31.00\nCASH 100.00\n" &
                "CASH IN 100.00\nCASH OUT 20.50\nX REPORT\nFISCAL RECEIPTS 1(.|\n)*Z REPORT(.|\n)*PERIODIC REPORT " & Today & "-" & Today &
                "\nPERIOD TOTAL\nFISCAL RECEIPTS 1(.|\n)*DETAILED PERIODIC REPORT(.|\n)*Z REPORT(.|\n)*PERIOD TOTAL(.|\n)*" &
                "REFUND RECEIPT 1\nMleko  A  12.50 x 1.000 = 12.50\nTOTAL 12.50\nCARD 0.00\n$", r.Read("tape.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub TxtFileCommands()
        Using r = NewRig()
            ' #O20,5 reads a comma as decimal point (20.50); #R logs receipt number 1 and 25,00
            ' unpaid in Macedonian number format; once #K has paid, the @never line is not
            ' printed.
            Run(r, "Razvigorec.txt", "#I100.00" & vbCrLf & "#O20,5" & vbCrLf & "#Nhello" & vbCrLf & "#X" & vbCrLf &
                "#F" & vbCrLf & "@Mleko;A;12.50;2" & vbCrLf & "#R" & vbCrLf & "#K" & vbCrLf & "@never;A;1;1" & vbCrLf)
            Assert.Contains("Реден број на сметка во денот: 1" & vbCrLf & "Неплатен износ: 25,00" & vbCrLf, r.Read("Razvigorec.log"))
            ' The refund is numbered 2, since no Z report came between; #C cancels it, and the #G
            ' after it prints nothing.
            Run(r, "Razvigorec.txt", "#S" & vbCrLf & "@Mleko;A;12.50;1" & vbCrLf & "#C" & vbCrLf & "#G" & vbCrLf)
            ' #Y and #T go to the log and leave only a heading on the tape; the sale after #Z is
            ' numbered 1 again, and #G5.50 pays 5.50 cash.
            Run(r, "Razvigorec.txt", "#Y" & vbCrLf & "#T" & vbCrLf & "#Z" & vbCrLf & "#P" & Today & ";" & Today & vbCrLf &
                "#D" & Today & ";" & Today & vbCrLf & "#F" & vbCrLf & "@Sok;B;2;1" & vbCrLf & "#G5.50" & vbCrLf)
            Dim log As String = r.Read("Razvigorec.log")
            Assert.Contains("Датум на фискалниот апарат: " & Date.Today.ToString("dd.MM.yy") & vbCrLf, log)
            Assert.Contains("Број на фискални сметки: 1" & vbCrLf, log)
            Assert.Matches("^CASH IN 100.00\nCASH OUT 20.50\nhello\nX REPORT(.|\n)*FISCAL RECEIPT 1\nMleko  A  12.50 x 2.000 = 25.00\n" &
                "RECEIPT TOTALS\nTOTAL 25.00\nCARD 0.00\nREFUND RECEIPT 2\nMleko  A  12.50 x 1.000 = 12.50\nRECEIPT CANCELLED\n" &
                "DATE AND TIME\nDAILY TOTALS\nZ REPORT(.|\n)*PERIODIC REPORT(.|\n)*DETAILED PERIODIC REPORT(.|\n)*" &
                "FISCAL RECEIPT 1\nSok  B  2.00 x 1.000 = 2.00\nTOTAL 2.00\nCASH 5.50\n$", r.Read("tape.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub BravoFilesPrintSaleAndRefund()
        Using r = NewRig()
            ' Bravo's name;quantity;group;price lines are read from lowercase smetka.txt and
            ' storno.txt too, with #N allowed; the sale is paid 0.00 cash, and the refund line,
            ' unlike the sale line, is expected to carry MK.
            Run(r, "smetka.txt", "#Nhello" & vbCrLf & "mleko;2;A;12,50" & vbCrLf)
            Run(r, "storno.txt", "sok;1;B;10" & vbCrLf)
            Assert.Equal("hello" & vbLf & "FISCAL RECEIPT 1" & vbLf & "mleko  A  12.50 x 2.000 = 25.00" & vbLf & "TOTAL 25.00" & vbLf & "CASH 0.00" & vbLf &
                "REFUND RECEIPT 2" & vbLf & "sok  B  10.00 x 1.000 = 10.00  MK" & vbLf & "TOTAL 10.00" & vbLf & "CASH 0.00" & vbLf, r.Read("tape.txt"))
        End Using
    End Sub

    ''' <summary>A line that can't be read, or #C, leaves the receipt unprinted.</summary>
    <Fact>
    Public Sub BravoFilesPrintNothingAfterErrorOrCancel()
        Using r = NewRig()
            ' leb;1 lacks fields, so the parse error is logged and nothing of this receipt is
            ' printed; the short leb line in the storno file has the same effect.
            Run(r, "Smetka.txt", "mleko;2;A;12,50" & vbCrLf & "leb;1" & vbCrLf)
            Assert.Contains("!!!!!! Error Parse File !!!!!!", r.Read("Razvigorec.log"))
            Run(r, "Storno.txt", "sok;1;B;10" & vbCrLf & "leb" & vbCrLf)
            ' #C after an item leaves only RECEIPT CANCELLED on the tape, so the mleko line is
            ' printed neither here nor in the first run.
            Run(r, "Smetka.txt", "mleko;2;A;12,50" & vbCrLf & "#C" & vbCrLf)
            Assert.Equal("RECEIPT CANCELLED" & vbLf, r.Read("tape.txt"))
        End Using
    End Sub

    ''' <summary>An input file that can't be opened (here a socket) is logged and removed.</summary>
    <Fact>
    Public Sub UnopenableFileIsLogged()
        ' A Unix socket bound at PF500.in is a name that exists but can't be read as a file; the
        ' Using block disposes the socket before the rig.
        Using r = NewRig(), s As New Net.Sockets.Socket(Net.Sockets.AddressFamily.Unix, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Unspecified)
            s.Bind(New Net.Sockets.UnixDomainSocketEndPoint(Path.Combine(r.Folder, "PF500.in")))
            r.Mono("Razvigorec.exe")
            Assert.Contains("!!!!!! Error Parse File !!!!!!", r.Read("Razvigorec.log"))
            Assert.Null(r.Read("PF500.in"))
        End Using
    End Sub

    <Fact>
    Public Sub RazvigFileReadsCashWithDot()
        Using r = NewRig()
            ' The #G cash amount in Razvig.txt is read with a dot as decimal point.
            Run(r, "Razvig.txt", "#F" & vbCrLf & "@Mleko;A;12.50;2" & vbCrLf & "#G100.50" & vbCrLf)
            Assert.EndsWith("TOTAL 25.00" & vbLf & "CASH 100.50" & vbLf, r.Read("tape.txt"))
        End Using
    End Sub

    <Theory>
    <InlineData("paper-end", "Нема хартија во принтерот")>
    <InlineData("printer-detached", "Принтерот не е приклучен")>
    <InlineData("memory-detached", "Фискалната меморија не е приклучена")>
    <InlineData("memory-full", "Полна фискалната меморија")>
    <InlineData("fatal", "Фатална грешка")>
    Public Sub DeviceConditionIsLogged(ByVal Condition As String, ByVal Line As String)
        Using r = NewRig(Condition:=Condition)
            Run(r, "Razvigorec.txt", "#X" & vbCrLf)
            Assert.Contains("____" & vbCrLf & Line & vbCrLf, r.Read("Razvigorec.log"))
        End Using
    End Sub

    <Fact>
    Public Sub DailyTotalsAfterSaleAndRefund()
        Using r = NewRig()
            ' Worked totals: Mleko 100 × 1 in A, Macedonian; Nafta 50 × 2 = 100 in D, marked oil,
            ' hence the oil quantity 2,000; the refund Sok 10.50 × 2 = 21,00 in B, with da taken
            ' as yes.
            Run(r, "Razvigorec.txt", "#F" & vbCrLf & "@Mleko;A;100;1;1;0" & vbCrLf & "@Nafta;D;50;2;0;1" & vbCrLf & "#G300" & vbCrLf)
            Run(r, "Razvigorec.txt", "#S" & vbCrLf & "@Sok;B;10.50;2;da;0" & vbCrLf & "#K" & vbCrLf)
            Run(r, "Razvigorec.txt", "#T" & vbCrLf)
            Dim log As String = r.Read("Razvigorec.log")
            For Each l As String In {"Број на фискални сметки: 1", "Број на сторно сметки: 1",
                    "Промет во даночна група A: 100,00", "Промет во даночна група Б: 0,00", "Промет во даночна група Г: 100,00",
                    "Промет во даночна група A од македонски производи: 100,00", "Промет во даночна група Б од македонски производи: 0,00",
                    "Сторно промет во даночна група A: 0,00", "Сторно промет во даночна група Б: 21,00",
                    "Сторно промет во даночна група Б од македонски производи: 21,00",
                    "Данок во даночна група A: 15,25", "Данок во даночна група Г: 9,09", "Данок во даночна група A од македонски производи: 15,25",
                    "Сторниран данок во даночна група Б: 1,00", "Сторниран данок во даночна група Б од македонски производи: 1,00",
                    "Вкупна количина на продадени минерални масла кои соджат материи за обележување: 2,000"}
                Assert.Contains(l & vbCrLf, log)
            Next
        End Using
    End Sub

    ''' <summary>VAT letters in Latin or Cyrillic, name cleanup, the yes-values of the two flags, the
    ''' Macedonian flag alone, and a parse error that ends the file.</summary>
    <Fact>
    Public Sub ItemLineRules()
        Using r = NewRig()
            ' /, - and : in a name become spaces; Latin V and Cyrillic б and Г give C, B and D; DA
            ' and ДА count as Macedonian and -1 as marked oil, while 0 and no do not; total 1 +
            ' 2.5 + 1 = 4.50.
            Run(r, "Razvigorec.txt", "#F" & vbCrLf & "@a/b-c:d;V;1;1;DA;0" & vbCrLf & "@e;Г;2.5;1;ДА;-1" & vbCrLf & "@f;б;1;1;0;no" & vbCrLf & "#G10" & vbCrLf)
            Assert.Equal("FISCAL RECEIPT 1" & vbLf & "a b c d  C  1.00 x 1.000 = 1.00  MK" & vbLf & "e  D  2.50 x 1.000 = 2.50  MK  MARKED OIL" & vbLf &
                "f  B  1.00 x 1.000 = 1.00" & vbLf & "TOTAL 4.50" & vbLf & "CASH 10.00" & vbLf, r.Read("tape.txt"))
            ' @x;A;1;1;1 sets only the Macedonian flag; @y;A;1 is too short, so the error is
            ' logged and the tape ends with the x line, with neither y nor a payment.
            Run(r, "Razvigorec.txt", "#F" & vbCrLf & "@x;A;1;1;1" & vbCrLf & "@y;A;1" & vbCrLf & "#G10" & vbCrLf)
            Assert.EndsWith("x  A  1.00 x 1.000 = 1.00  MK" & vbLf, r.Read("tape.txt"))
            Assert.Contains("!!!!!! Error Parse File !!!!!!", r.Read("Razvigorec.log"))
        End Using
    End Sub
End Class

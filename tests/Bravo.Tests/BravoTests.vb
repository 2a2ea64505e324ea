Imports System.IO
Imports Xunit

''' <summary>Bravo.exe run through the launcher, with the printer stand-in on ./COM3.</summary>
Public Class BravoTests

    Private Shared Function NewRig(Optional ByVal Condition As String = "", Optional ByVal Protocol As String = "bravo") As Rig
        Dim r As New Rig(Path.Combine("002_Bravo", "src", "bin", "Debug", "net48"))
        r.StartDevice("COM3", Protocol, Condition)
        Return r
    End Function

    ''' <summary>
    ''' Bravo is started through the launcher under Mono, with the rig folder as working directory,
    ''' so Smetka.txt, Config.xml and COM3 are all looked up there.
    ''' </summary>
    Private Shared Sub Run(ByVal r As Rig)
        r.Mono(Path.Combine(Rig.Root, "stubs", "bin", "Launcher.exe"), "Bravo.exe")
    End Sub

    ''' <summary>
    ''' The tape line expected after every ENQ in these tests, ahead of each D record.
    ''' </summary>
    Private Const Header As String = "Sq1                 0                 0 006D"

    <Fact>
    Public Sub PrintsReceiptAndDeletesIt()
        Using r = NewRig()
            ' Fields are name;quantity;group;price: 12,50 × 2 gives 2500 (25.00) and 30 × 1.5
            ' gives 4500, so the closing Dq4 record carries 7000; lowercase b prints as B, and
            ' either decimal sign is read.
            r.Write("Smetka.txt", "mleko;2;A;12,50" & vbCrLf & "leb;1.5;b;30" & vbCrLf)
            Run(r)
            ' The empty last element makes the expected tape end with a line feed.
            Assert.Equal(String.Join(vbLf, {"ENQ", Header,
                "Dq1млеко             A      1250      2000      2500            7E53",
                "Dq1леб               B      3000      1500      4500            2BA3",
                "EOT", "ENQ", Header,
                "Dq4      7000      7000         0         0         0         0 206C",
                "EOT", ""}), r.Read("tape.txt"))
            Assert.Null(r.Read("Smetka.txt"))
            Assert.Null(r.Read("Bravo.log"))
        End Using
    End Sub

    <Fact>
    Public Sub PrintsStornoWithRefundLines()
        Using r = NewRig()
            r.Write("Storno.txt", "sok;1;c;10" & vbCrLf)
            Run(r)
            Dim tape As String() = r.Read("tape.txt").Split(vbLf)
            ' A storno item is DqF where a sale item is Dq1; tape(2) is the item after ENQ and
            ' Header, and tape(6) is the Dq4 record after EOT, ENQ and Header.
            Assert.StartsWith("DqFсок               C      1000      1000      1000", tape(2))
            Assert.StartsWith("Dq4      1000      1000", tape(6))
            Assert.Null(r.Read("Storno.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusalIsLoggedAndFileKept()
        Using r = NewRig("paper-end")
            r.Write("Smetka.txt", "mleko;1;A;10" & vbCrLf)
            Run(r)
            Assert.Contains("ERROR 5: NAK", r.Read("Bravo.log"))
            Assert.Equal("ENQ" & vbLf, r.Read("tape.txt"))
            Assert.NotNull(r.Read("Smetka.txt"))
        End Using
    End Sub

    ''' <summary>A printer that never answers (one that speaks the other protocol): the wait ends and is logged.</summary>
    <Fact>
    Public Sub SilentPrinterTimesOut()
        Using r = NewRig(Protocol:="ecr")
            r.Write("Smetka.txt", "mleko;1;A;10" & vbCrLf)
            Run(r)
            ' Only the logged TIMEOUT and the kept file are checked; the tape is not.
            Assert.Contains("ERROR 5: TIMEOUT", r.Read("Bravo.log"))
            Assert.NotNull(r.Read("Smetka.txt"))
        End Using
    End Sub

    ''' <summary>The status character DC2 read together with the ACK after it.</summary>
    <Fact>
    Public Sub StatusCharacterBeforeReplyIsPassedOver()
        Using r = NewRig("busy")
            r.Write("Smetka.txt", "mleko;1;A;10" & vbCrLf)
            Run(r)
            ' No log and a deleted file mean the status character was not taken for an error and
            ' the receipt ran to EOT.
            Assert.Null(r.Read("Bravo.log"))
            Assert.EndsWith("EOT" & vbLf, r.Read("tape.txt"))
            Assert.Null(r.Read("Smetka.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingConfigNodeIsLogged()
        Using r = NewRig()
            ' Config.xml here is the copy from the build folder; dropping its TimerInterval
            ' element must end in a logged ReadConfig error.
            r.Write("Config.xml", r.Read("Config.xml").Replace("<TimerInterval>1000</TimerInterval>", ""))
            Run(r)
            Assert.Contains("ERROR Config.ReadConfig", r.Read("Bravo.log"))
        End Using
    End Sub

    ''' <summary>Names turned Cyrillic and cut to 18 characters; prices, quantities and amounts as
    ''' 10-character fields with 2 or 3 cut-off decimals; the checksum over Cyrillic bytes.</summary>
    <Fact>
    Public Sub ItemFieldsAreLaidOut()
        Using r = NewRig()
            r.Write("Smetka.txt", "Qubov i 'ofte Makedonska Kafe;0,125;d;1.05" & vbCrLf & "[ex^er;3;c;2" & vbCrLf)
            Run(r)
            Dim tape As String() = r.Read("tape.txt").Split(vbLf)
            ' Q and ' become Љ and ќ, and the name is cut at 18 characters, so the group letter D
            ' follows it directly; 1.05 × 0,125 = 0.13125 prints as 013.
            Assert.Equal("Dq1Љубов и ќофте МакеD       105      0125       013            B7F1", tape(2))
            ' Price 2, quantity 3 and amount 6 print as 200, 3000 and 600: two, three and two
            ' decimals with no point.
            Assert.Equal("Dq1шеџЧер            C       200      3000       600            AB2D", tape(3))
        End Using
    End Sub

    <Fact>
    Public Sub SourceFileRules()
        Using r = NewRig()
            ' No receipt file: nothing is sent.
            Run(r)
            ' Without a receipt file Bravo does not even create the tape.
            Assert.Null(r.Read("tape.txt"))
            ' DeleteAfterPrint false: the printed file stays.
            r.Write("Config.xml", r.Read("Config.xml").Replace("<DeleteAfterPrint>true", "<DeleteAfterPrint>false"))
            r.Write("Smetka.txt", "mleko;1;A;10" & vbCrLf)
            Run(r)
            Assert.EndsWith("EOT" & vbLf, r.Read("tape.txt"))
            Assert.NotNull(r.Read("Smetka.txt"))
        End Using
    End Sub
End Class

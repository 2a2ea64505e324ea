' Runs one print job. It reads the settings, loads Smetka.txt and/or Storno.txt through Smetka,
' and sends the result over a serial port as a fixed series of frames, each followed by a wait for
' a one-character reply. DataSend arms the wait. comm_DataReceived, running on the port's worker
' thread, clears the wait on ACK or EOT, or records an error. Main polls CekajOdgovor, which also
' turns an overdue wait into TIMEOUT. The order is ENQ, header, lines, EOT, then ENQ, header,
' finish, EOT. Any error reply or timeout is logged and ends Main.
Imports System.IO.Ports

Module modMain

#Region "Deklaracii"
    ''' <summary>
    ''' WithEvents lets the Handles clause bind comm_DataReceived. DataSend and the handler share
    ''' this one port.
    ''' </summary>
    Private WithEvents comm As New IO.Ports.SerialPort

    ''' <summary>
    ''' Shared with comm_DataReceived, which runs on a serial port worker thread. CekajMalku is True
    ''' while a reply is awaited. canContinue turns False on any error reply, or when no reply has
    ''' come by Rok, and is never set back, so the first error ends the run.
    ''' </summary>
    Dim CekajMalku As Boolean = True
    Dim canContinue As Boolean = True
    ''' <summary>
    ''' Holds the text of the error that set canContinue to False, for Main's log line.
    ''' </summary>
    Dim _Message As String = ""
    Dim Rok As Date
    ''' <summary>
    ''' Each frame has 10 seconds, counted from DataSend, to get a reply before CekajOdgovor reports
    ''' TIMEOUT.
    ''' </summary>
    Const RokSekundi As Integer = 10

#End Region

#Region "Startup"
    Sub Main()

        Dim oConfig As New Config
        ' ReadConfig swallows its own errors. If it fails before SourcePath is set, SourcePath is
        ' Nothing, and Nothing & "\Smetka.txt" gives "\Smetka.txt".
        oConfig.ReadConfig()

        Dim Lines As List(Of String)

        Try

            Dim oSmetka As New Smetka
            oSmetka.Conf = oConfig

            ' If both files exist, both are read into the same oSmetka, Smetka first, and
            ' TipSmetka is left as STORNO.
            If My.Computer.FileSystem.FileExists(oConfig.SourcePath & "\Smetka.txt") = True Then
                oSmetka.TipSmetka = Smetka.ENUM_TipSmetka.NORMAL
                oSmetka.ReadFile(oConfig.SourcePath & "\Smetka.txt")
            End If

            If My.Computer.FileSystem.FileExists(oConfig.SourcePath & "\Storno.txt") = True Then
                oSmetka.TipSmetka = Smetka.ENUM_TipSmetka.STORNO
                oSmetka.ReadFile(oConfig.SourcePath & "\Storno.txt")
            End If

            Lines = oSmetka.GenerateSmetka

            ' When Stavki is empty, nothing is sent, the port is never opened and no file is
            ' deleted.
            If oSmetka.Stavki.Count > 0 Then
                ' inicijalizacija
                comm.BaudRate = oConfig.BaudRate
                comm.DtrEnable = oConfig.DTREnable
                comm.RtsEnable = oConfig.RTSEnable
                comm.StopBits = oConfig.StopBits
                comm.Parity = oConfig.Parity
                comm.Handshake = oConfig.Handshake
                comm.PortName = "COM" & oConfig.PortNumber.ToString

                If comm.IsOpen = True Then comm.Close()
                comm.Open()
                ' The encoding is code page 1251, and it decides how the Char frames that DataSend
                ' writes become bytes.
                comm.Encoding = System.Text.Encoding.GetEncoding(1251)

                ' pocetok
                DataSend(Chr(ENUM_comm_codes.ENQ))

                ' Busy-polls CekajOdgovor until the handler clears CekajMalku, an error comes in,
                ' or Rok passes. On failure, Main logs the error and returns, skipping the
                ' remaining frames and the deletion. canContinue is never reset, so an error that
                ' arrives together with or after an ACK is caught at the next frame's wait.
                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR 5: " & _Message)
                        Exit Sub
                    End If
                Loop

                ' The header is sent again after the second ENQ, so both ENQ...EOT blocks open
                ' with the same header.
                DataSend(oSmetka.Header.ToCharArray)

                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR Header: " & _Message)
                        Exit Sub
                    End If
                Loop

                ' stavki
                For Each r As String In Lines
                    ' Each line from GenerateSmetka is its own frame and must get a reply before
                    ' the next is sent. The failing line is logged with its text.
                    DataSend(r.ToCharArray)

                    Do While CekajOdgovor()
                        If canContinue = False Then
                            LOG.WriteLog("ERROR Line: " & r & " Message: " & _Message)
                            Exit Sub
                        End If
                    Loop
                Next


                ' sledno pisuvanje
                DataSend(Chr(ENUM_comm_codes.EOT))

                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR 4: " & _Message)
                        Exit Sub
                    End If
                Loop

                ' Kraj
                DataSend(Chr(ENUM_comm_codes.ENQ))

                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR 5: " & _Message)
                        Exit Sub
                    End If
                Loop

                ' Zabelezi broj na smetka
                DataSend(oSmetka.Header.ToCharArray)

                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR Header: " & _Message)
                        Exit Sub
                    End If
                Loop

                ' The closing frame is built from oSmetka.VkupenIznos and follows the repeated
                ' header inside the second block.
                DataSend(oSmetka.FinishReceipt(oSmetka.VkupenIznos).ToCharArray)

                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR Finish Receipt: " & _Message)
                        Exit Sub
                    End If
                Loop


                DataSend(Chr(ENUM_comm_codes.EOT))

                Do While CekajOdgovor()
                    If canContinue = False Then
                        LOG.WriteLog("ERROR Lines: " & _Message)
                        Exit Sub
                    End If
                Loop

                ' The port is closed here only when every wait has succeeded.
                If comm.IsOpen Then comm.Close()

                ' Deletion happens only on this fully acknowledged path, and removes whichever of
                ' the two files still exists.
                If oConfig.DeleteAfterPrint = True Then
                    If My.Computer.FileSystem.FileExists(oConfig.SourcePath & "\Smetka.txt") = True Then
                        My.Computer.FileSystem.DeleteFile(oConfig.SourcePath & "\Smetka.txt")
                    End If

                    If My.Computer.FileSystem.FileExists(oConfig.SourcePath & "\Storno.txt") = True Then
                        My.Computer.FileSystem.DeleteFile(oConfig.SourcePath & "\Storno.txt")
                    End If
                End If

            End If

        Catch ex As Exception
            ' Catches exceptions from file reading, from opening the port (for example a COM port
            ' that does not exist or is in use) and from writing.
            LOG.WriteLog("ERROR Main: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Send Data"
    ''' <summary>
    ''' True while the reply to the last frame is awaited. The fence makes each call read the flags
    ''' anew from comm_DataReceived's thread. Past Rok with no reply, the wait ends as error TIMEOUT.
    ''' </summary>
    Private Function CekajOdgovor() As Boolean
        Threading.Thread.MemoryBarrier()
        ' Checking canContinue keeps an earlier error from being overwritten. If NAK arrives and
        ' then Rok passes, _Message stays "NAK".
        If CekajMalku AndAlso canContinue AndAlso Date.Now > Rok Then
            _Message = "TIMEOUT"
            canContinue = False
        End If
        Return CekajMalku
    End Function

    ' -------------------------------------------------------------------------------------------------------------------------
    Private Sub DataSend(ByVal b() As Char)
        ' The wait is armed before Write. Otherwise a reply that comes back quickly on the worker
        ' thread could clear CekajMalku before it was set, and the wait would then run until
        ' TIMEOUT.
        CekajMalku = True
        Rok = Date.Now.AddSeconds(RokSekundi)
        comm.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' This overload sends single control characters such as ENQ and EOT.
    ''' </summary>
    Private Sub DataSend(ByVal c As Char)
        CekajMalku = True
        Rok = Date.Now.AddSeconds(RokSekundi)
        comm.Write(c)
    End Sub
#End Region

#Region "Receive Data"

    ' -------------------------------------------------------------------------------------------------------------------------
    Private Sub comm_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles comm.DataReceived
        ' ReadExisting can return several characters, or none; each decides the outcome in turn.
        Dim str As String = comm.ReadExisting

        ' Each error sets _Message before canContinue, since Main logs the message as soon as the flag turns.
        For Each c As Char In str
            Select Case Asc(c)
                Case ENUM_comm_codes.ACK
                    ' Only ACK and EOT end a wait successfully.
                    CekajMalku = False
                ' DC2 and DC3 are ignored, so the wait goes on and no error is set.
                Case ENUM_comm_codes.DC2
                Case ENUM_comm_codes.DC3
                Case ENUM_comm_codes.EOT
                    '' Go isprativme End Of Transmission i go ocekuvame istiot karakter za potvrda
                    CekajMalku = False
                Case ENUM_comm_codes.ENQ
                    ' Error replies leave CekajMalku True, so Main's wait loop stays in place and
                    ' sees canContinue turn False.
                    _Message = "ENQ"
                    canContinue = False
                Case ENUM_comm_codes.ETB
                    _Message = "ETB"
                    canContinue = False
                Case ENUM_comm_codes.ETX
                    _Message = "ETX"
                    canContinue = False
                Case ENUM_comm_codes.NAK
                    _Message = "NAK"
                    canContinue = False
                Case ENUM_comm_codes.RVI
                    _Message = "RVI"
                    canContinue = False
                Case ENUM_comm_codes.STX
                    _Message = "STX"
                    canContinue = False
                Case ENUM_comm_codes.WACK
                    _Message = "WACK characters are sending every 1,5 second 9"
                    canContinue = False
                Case ENUM_comm_codes.NAK
                    _Message = "Wrong PLU base structure"
                    canContinue = False
                Case Else
                    ' Any other character is an error that carries its code, so a byte of 65 gives
                    ' "UNKNOWN 65".
                    _Message = "UNKNOWN " & Asc(c)
                    canContinue = False
            End Select
        Next

    End Sub
#End Region

End Module

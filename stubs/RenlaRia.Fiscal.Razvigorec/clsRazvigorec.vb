' Replacement for RenlaRia.Fiscal.Razvigorec, the device driver library that Razvigorec calls, which
' can't be had here: only the members modMain uses, speaking the "ecr" protocol of the device
' stand-in (stubs/README.md) on the port "COM" & ComPort.
Imports System.Globalization
Imports System.IO.Ports
Imports System.Text

Public Class clsRazvigorec

    Public Enum PaymentType
        VoGotovo
        SoKarticka
    End Enum

    Public Enum VATgroup
        A
        B
        C
        D
    End Enum

    Public Enum MacedonianProduct
        No
        Yes
    End Enum

    Public Enum MineralOil
        No
        Yes
    End Enum

    Public Enum Prodazba
        FiskalnaSmetka
    End Enum

    Public Event DayIsOpen()
    Public Event OpenReceipt()
    ''' <summary>Codes: 1 command refused, 2 unknown command (the description is the device's reason),
    ''' 3 the port can't be opened, 4 the device does not answer.</summary>
    Public Event ErrorCOM(ByVal ErrorCode As String, ByVal ErrorDescription As String)
    Public Event FatalError()
    Public Event FiscalMemoryDetached()
    Public Event PrinterDetached()
    Public Event FiscalMemoryFull()
    Public Event PrinterPaperEnd()

    Private Const STX As Byte = 2, ETX As Byte = 3, STATUS_FOLLOWS As Byte = 4
    Private Shared ReadOnly Cp1251 As Encoding = Encoding.GetEncoding(1251)
    Private ReadOnly ComPort As Integer
    Private Port As SerialPort

    Public Sub New(ByVal ComPort As Integer)
        Me.ComPort = ComPort
    End Sub

    Public Sub FiskalnaSmetka(ByVal Stavki() As Stavka, ByVal Placanje As PaymentType, ByVal Storna As Boolean, ByVal DadeniPari As Decimal)
        Dim Requests As New List(Of String)
        For Each s As Stavka In Stavki
            Requests.Add(ItemRequest(s, Storna))
        Next
        Requests.Add(PaymentRequest(Placanje, DadeniPari))
        Send(Requests.ToArray)
    End Sub

    Public Sub FiskalnaStavka(ByVal s As Stavka, ByVal Storna As Boolean)
        Send(ItemRequest(s, Storna))
    End Sub

    Public Sub PlatiSmetka(ByVal Placanje As PaymentType, ByVal DadeniPari As Decimal)
        Send(PaymentRequest(Placanje, DadeniPari))
    End Sub

    Public Sub PonistenaSmetka()
        Send("C")
    End Sub

    Public Sub PrintNonFiscalText(ByVal Tekst As String)
        Send("N" & Tekst)
    End Sub

    Public Sub ZatvoriDen()
        Send("Z")
    End Sub

    Public Sub Izvestaj_X(ByVal OdDatum As DateTime, ByVal DoDatum As DateTime)
        Send("X")
    End Sub

    Public Sub Izvestaj_Periodicen(ByVal OdDatum As DateTime, ByVal DoDatum As DateTime)
        Send("P" & OdDatum.ToString("ddMMyy") & vbTab & DoDatum.ToString("ddMMyy"))
    End Sub

    Public Sub Izvestaj_PeriodicenDetalen(ByVal OdDatum As DateTime, ByVal DoDatum As DateTime)
        Send("D" & OdDatum.ToString("ddMMyy") & vbTab & DoDatum.ToString("ddMMyy"))
    End Sub

    Public Sub CacheIn(ByVal Iznos As Decimal, ByVal Placanje As PaymentType)
        Send("I" & Amount(Iznos))
    End Sub

    Public Sub CacheOut(ByVal Iznos As Decimal, ByVal Placanje As PaymentType)
        Send("O" & Amount(Iznos))
    End Sub

    Public Function GetDeviceDateTime() As DeviceDateTime
        Dim Result As New DeviceDateTime
        Dim Fields() As String = Send("Y")
        If Fields IsNot Nothing Then
            Result.Date = Fields(0)
            Result.Time = Fields(1)
        End If
        Return Result
    End Function

    Public Function GetReceiptTotals() As ReceiptTotals
        Dim Result As New ReceiptTotals
        Dim Fields() As String = Send("R")
        If Fields IsNot Nothing Then
            Result.DailyNumber = Integer.Parse(Fields(0))
            Result.UnpaidAmount = Number(Fields(1))
        End If
        Return Result
    End Function

    ''' <summary>The reply holds the two counters, then eight amounts for each group A to D in the
    ''' order of DailyTotals.PerGroup, then the quantity of marked mineral oil.</summary>
    Public Function GetDailyTotals() As DailyTotals
        Dim Result As New DailyTotals
        Dim Fields() As String = Send("L")
        If Fields IsNot Nothing Then
            Result.Daily_counter_of_fiscal_receipts = Integer.Parse(Fields(0))
            Result.Daily_counter_of_refund_receipts = Integer.Parse(Fields(1))
            For g As Integer = 0 To 3
                For k As Integer = 0 To 7
                    GetType(DailyTotals).GetField(DailyTotals.PerGroup(k) & "ABCD"(g)).SetValue(Result, Number(Fields(2 + g * 8 + k)))
                Next
            Next
            Result.Quantity_of_mineral_oils_with_marked_elements = Number(Fields(34))
        End If
        Return Result
    End Function

    Private Shared Function ItemRequest(ByVal s As Stavka, ByVal Storna As Boolean) As String
        Return "S" & If(Storna, "1", "0") & vbTab & s.Artikal & vbTab & s.DDV.ToString & vbTab & Amount(s.Cena) & vbTab &
            s.Kolicina.ToString("0.000", CultureInfo.InvariantCulture) & vbTab &
            If(s.MakedonskiProizvod = MacedonianProduct.Yes, "1", "0") & vbTab & If(s.MineralnoMaslo = MineralOil.Yes, "1", "0")
    End Function

    Private Shared Function PaymentRequest(ByVal Placanje As PaymentType, ByVal DadeniPari As Decimal) As String
        Return "T" & If(Placanje = PaymentType.VoGotovo, "G", "K") & vbTab & Amount(DadeniPari)
    End Function

    Private Shared Function Amount(ByVal Value As Decimal) As String
        Return Value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Number(ByVal Text As String) As Decimal
        Return Decimal.Parse(Text, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Sends each request (command letter and data) in turn, opening the port at the first call, and
    ''' returns the last reply's fields, or Nothing once a request fails, with ErrorCOM for that
    ''' failure. Each condition any reply's status shows raises its event once.
    ''' </summary>
    Private Function Send(ByVal ParamArray Requests() As String) As String()
        Dim Fields() As String = Nothing
        Dim Status(5) As Byte
        Try
            If Port Is Nothing Then
                Dim Opened As New SerialPort("COM" & ComPort, 9600) With {.ReadTimeout = 3000}
                Opened.Open()
                Port = Opened
            End If
            For Each Request As String In Requests
                Dim Bytes As New List(Of Byte) From {STX}
                Bytes.AddRange(Cp1251.GetBytes(Request))
                Bytes.Add(ETX)
                Port.DiscardInBuffer()
                Port.Write(Bytes.ToArray, 0, Bytes.Count)

                Do Until Port.ReadByte() = STX
                Loop
                Dim Reply As New List(Of Byte)
                Dim b As Integer = Port.ReadByte()
                Do Until b = STATUS_FOLLOWS
                    Reply.Add(CByte(b))
                    b = Port.ReadByte()
                Loop
                Dim Flags0 As Integer = Port.ReadByte()
                For i As Integer = 1 To 5
                    Status(i) = Status(i) Or CByte(Port.ReadByte())
                Next
                Port.ReadByte()
                If (Flags0 And 3) <> 0 Then
                    RaiseEvent ErrorCOM(CStr(Flags0 And 3), Cp1251.GetString(Reply.ToArray))
                    Fields = Nothing
                    Exit For
                End If
                Fields = Cp1251.GetString(Reply.ToArray).Split(CChar(vbTab))
            Next
        Catch ex As TimeoutException
            RaiseEvent ErrorCOM("4", "the device does not answer")
        Catch ex As Exception When Port Is Nothing
            RaiseEvent ErrorCOM("3", ex.Message)
        End Try
        If (Status(1) And 2) <> 0 Then RaiseEvent DayIsOpen()
        If (Status(1) And 1) <> 0 Then RaiseEvent OpenReceipt()
        If (Status(2) And 1) <> 0 Then RaiseEvent PrinterPaperEnd()
        If (Status(2) And 2) <> 0 Then RaiseEvent PrinterDetached()
        If (Status(3) And 1) <> 0 Then RaiseEvent FiscalMemoryDetached()
        If (Status(3) And 2) <> 0 Then RaiseEvent FiscalMemoryFull()
        If (Status(4) And 1) <> 0 Then RaiseEvent FatalError()
        Return Fields
    End Function
End Class

Public Class Stavka
    Public Property Artikal As String = ""
    Public Property DDV As clsRazvigorec.VATgroup
    Public Property Cena As Decimal
    Public Property Kolicina As Decimal
    Public Property MakedonskiProizvod As clsRazvigorec.MacedonianProduct
    Public Property MineralnoMaslo As clsRazvigorec.MineralOil
End Class

Public Class DeviceDateTime
    Public Property [Date] As String = ""
    Public Property Time As String = ""
End Class

Public Class ReceiptTotals
    Public Property DailyNumber As Integer
    Public Property UnpaidAmount As Decimal
End Class

Public Class DailyTotals
    ''' <summary>Field names, less the group letter, of the eight amounts kept for each VAT group.</summary>
    Friend Shared ReadOnly PerGroup() As String = {
        "Turnover_total_fiscal_receipts_VAT_group_", "Turnover_total_refund_receipts_VAT_group_",
        "Turnover_Macedonian_goods_fiscal_receipts_VAT_group_", "Turnover_Macedonian_goods_refund_receipts_VAT_group_",
        "VAT_total_fiscal_receipts_VAT_group_", "VAT_total_refund_receipts_VAT_group_",
        "VAT_Macedonian_goods_fiscal_receipts_VAT_group_", "VAT_Macedonian_goods_refund_receipts_VAT_group_"}

    Public Daily_counter_of_fiscal_receipts, Daily_counter_of_refund_receipts As Integer
    Public Turnover_total_fiscal_receipts_VAT_group_A, Turnover_total_fiscal_receipts_VAT_group_B, Turnover_total_fiscal_receipts_VAT_group_C, Turnover_total_fiscal_receipts_VAT_group_D As Decimal
    Public Turnover_total_refund_receipts_VAT_group_A, Turnover_total_refund_receipts_VAT_group_B, Turnover_total_refund_receipts_VAT_group_C, Turnover_total_refund_receipts_VAT_group_D As Decimal
    Public Turnover_Macedonian_goods_fiscal_receipts_VAT_group_A, Turnover_Macedonian_goods_fiscal_receipts_VAT_group_B, Turnover_Macedonian_goods_fiscal_receipts_VAT_group_C, Turnover_Macedonian_goods_fiscal_receipts_VAT_group_D As Decimal
    Public Turnover_Macedonian_goods_refund_receipts_VAT_group_A, Turnover_Macedonian_goods_refund_receipts_VAT_group_B, Turnover_Macedonian_goods_refund_receipts_VAT_group_C, Turnover_Macedonian_goods_refund_receipts_VAT_group_D As Decimal
    Public VAT_total_fiscal_receipts_VAT_group_A, VAT_total_fiscal_receipts_VAT_group_B, VAT_total_fiscal_receipts_VAT_group_C, VAT_total_fiscal_receipts_VAT_group_D As Decimal
    Public VAT_total_refund_receipts_VAT_group_A, VAT_total_refund_receipts_VAT_group_B, VAT_total_refund_receipts_VAT_group_C, VAT_total_refund_receipts_VAT_group_D As Decimal
    Public VAT_Macedonian_goods_fiscal_receipts_VAT_group_A, VAT_Macedonian_goods_fiscal_receipts_VAT_group_B, VAT_Macedonian_goods_fiscal_receipts_VAT_group_C, VAT_Macedonian_goods_fiscal_receipts_VAT_group_D As Decimal
    Public VAT_Macedonian_goods_refund_receipts_VAT_group_A, VAT_Macedonian_goods_refund_receipts_VAT_group_B, VAT_Macedonian_goods_refund_receipts_VAT_group_C, VAT_Macedonian_goods_refund_receipts_VAT_group_D As Decimal
    Public Quantity_of_mineral_oils_with_marked_elements As Decimal
End Class

''' <summary>
''' Holds the serial port, source-file and run settings that Main reads, filled once by ReadConfig
''' from Config.xml in the application's base directory. The properties are plain get/set wrappers
''' over private fields, and ReadConfig writes the fields directly rather than going through the
''' setters. Until ReadConfig runs, every value is its type default: Nothing, 0, False, Parity.None
''' and Handshake.None. ReadConfig converts the XML text: parity names, handshake names and boolean
''' words are matched case-insensitively, and numbers use Visual Basic's implicit string-to-Integer
''' conversion. Any failure is logged and stops the reading, so the fields not yet reached keep
''' their earlier values.
''' </summary>
Public Class Config

#Region "Declarations"

#Region "SerialPort properties"
    Private _SerialPort_Name As String
    Public Property SerialPort_Name() As String
        Get
            Return _SerialPort_Name
        End Get
        Set(ByVal value As String)
            _SerialPort_Name = value
        End Set
    End Property


    ''' <summary>
    ''' Main builds the port name from this number, so 3 becomes "COM3".
    ''' </summary>
    Private _PortNumber As Integer
    Public Property PortNumber() As Integer
        Get
            Return _PortNumber
        End Get
        Set(ByVal value As Integer)
            _PortNumber = value
        End Set
    End Property

    Private _BaudRate As Integer
    Public Property BaudRate() As Integer
        Get
            Return _BaudRate
        End Get
        Set(ByVal value As Integer)
            _BaudRate = value
        End Set
    End Property


    Private _Parity As IO.Ports.Parity
    Public Property Parity() As IO.Ports.Parity
        Get
            Return _Parity
        End Get
        Set(ByVal value As IO.Ports.Parity)
            _Parity = value
        End Set
    End Property

    Private _Bits As Integer
    Public Property Bits() As Integer
        Get
            Return _Bits
        End Get
        Set(ByVal value As Integer)
            _Bits = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as an Integer and assigned straight to SerialPort.StopBits, so the number is taken as a
    ''' System.IO.Ports.StopBits value: 1 is One and 2 is Two.
    ''' </summary>
    Private _StopBits As Integer
    Public Property StopBits() As Integer
        Get
            Return _StopBits
        End Get
        Set(ByVal value As Integer)
            _StopBits = value
        End Set
    End Property


    Private _RTSEnable As Boolean
    Public Property RTSEnable() As Boolean
        Get
            Return _RTSEnable
        End Get
        Set(ByVal value As Boolean)
            _RTSEnable = value
        End Set
    End Property

    Private _DTREnable As Boolean
    Public Property DTREnable() As Boolean
        Get
            Return _DTREnable
        End Get
        Set(ByVal value As Boolean)
            _DTREnable = value
        End Set
    End Property


    Private _Handshake As IO.Ports.Handshake
    Public Property Handshake() As IO.Ports.Handshake
        Get
            Return _Handshake
        End Get
        Set(ByVal value As IO.Ports.Handshake)
            _Handshake = value
        End Set
    End Property
#End Region

#Region "Source files"
    ''' <summary>
    ''' The folder where Main looks for Smetka.txt and Storno.txt. Main appends "\Smetka.txt" to it,
    ''' so the value should not end with a backslash.
    ''' </summary>
    Private _SourcePath As String
    Public Property SourcePath() As String
        Get
            Return _SourcePath
        End Get
        Set(ByVal value As String)
            _SourcePath = value
        End Set
    End Property


    Private _Delimiter As String
    Public Property Delimiter() As String
        Get
            Return _Delimiter
        End Get
        Set(ByVal value As String)
            _Delimiter = value
        End Set
    End Property

    Private _Prefix As String
    Public Property Prefix() As String
        Get
            Return _Prefix
        End Get
        Set(ByVal value As String)
            _Prefix = value
        End Set
    End Property


    Private _Sufix As String
    Public Property Sufix() As String
        Get
            Return _Sufix
        End Get
        Set(ByVal value As String)
            _Sufix = value
        End Set
    End Property
#End Region

    Private _TimerInterval As Integer
    Public Property TimerInterval() As Integer
        Get
            Return _TimerInterval
        End Get
        Set(ByVal value As Integer)
            _TimerInterval = value
        End Set
    End Property

    Private _Debug As Boolean
    Public Property Debug() As Boolean
        Get
            Return _Debug
        End Get
        Set(ByVal value As Boolean)
            _Debug = value
        End Set
    End Property

    Private _FormatString As String
    Public Property FormatString() As String
        Get
            Return _FormatString
        End Get
        Set(ByVal value As String)
            _FormatString = value
        End Set
    End Property


    ''' <summary>
    ''' When True, Main deletes Smetka.txt and Storno.txt, but only after every frame has been
    ''' acknowledged.
    ''' </summary>
    Private _DeleteAfterPrint As Boolean
    Public Property DeleteAfterPrint() As Boolean
        Get
            Return _DeleteAfterPrint
        End Get
        Set(ByVal value As Boolean)
            _DeleteAfterPrint = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads each setting with an absolute XPath under /Bravo. SelectSingleNode returns Nothing for
    ''' a missing element, and reading InnerText on Nothing throws. The Catch logs that error, so
    ''' one missing or malformed element leaves it and every later setting unread. The caller gets
    ''' no signal that this happened.
    ''' </summary>
    Public Sub ReadConfig()

        Dim xDoc As New Xml.XmlDocument

        Try
            ' With no resolver, Load does not fetch external DTDs or entities that Config.xml
            ' refers to.
            xDoc.XmlResolver = Nothing
            ' If BaseDirectory already ends in a backslash, the path holds two. Windows path
            ' handling accepts this.
            xDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Config.xml")

            Me._SerialPort_Name = xDoc.SelectSingleNode("/Bravo/SerialPort/Name").InnerText

            ' The String is converted to an Integer implicitly. Text such as "abc" throws
            ' InvalidCastException, which ends the whole read through the Catch below.
            Me._PortNumber = xDoc.SelectSingleNode("/Bravo/SerialPort/PortNumber").InnerText

            Me._BaudRate = xDoc.SelectSingleNode("/Bravo/SerialPort/BaudRate").InnerText

            ' UCase makes the match case-insensitive, so "even" and "Even" both give Parity.Even.
            ' Any other text, including an empty element, falls back to Parity.None.
            Dim tParity As String = UCase(xDoc.SelectSingleNode("/Bravo/SerialPort/Parity").InnerText)
            If tParity = "EVEN" Then
                Me._Parity = IO.Ports.Parity.Even
            ElseIf tParity = "MARK" Then
                Me._Parity = IO.Ports.Parity.Mark
            ElseIf tParity = "NONE" Then
                Me._Parity = IO.Ports.Parity.None
            ElseIf tParity = "ODD" Then
                Me._Parity = IO.Ports.Parity.Odd
            ElseIf tParity = "SPACE" Then
                Me._Parity = IO.Ports.Parity.Space
            Else
                Me._Parity = IO.Ports.Parity.None
            End If


            Me._Bits = xDoc.SelectSingleNode("/Bravo/SerialPort/Bits").InnerText

            Me._StopBits = xDoc.SelectSingleNode("/Bravo/SerialPort/StopBits").InnerText

            Dim t As String = UCase(xDoc.SelectSingleNode("/Bravo/SerialPort/RTSEnable").InnerText)
            ' Only TRUE, 1, OK, ON and -1 count as true, after UCase. "yes" or "0" give False.
            ' DTREnable, Debug and DeleteAfterPrint use the same rule.
            If t = "TRUE" OrElse t = "1" OrElse t = "OK" OrElse t = "ON" OrElse t = "-1" Then
                Me._RTSEnable = True
            Else
                Me._RTSEnable = False
            End If

            t = UCase(xDoc.SelectSingleNode("/Bravo/SerialPort/DTREnable").InnerText)
            If t = "TRUE" OrElse t = "1" OrElse t = "OK" OrElse t = "ON" OrElse t = "-1" Then
                Me._DTREnable = True
            Else
                Me._DTREnable = False
            End If

            ' "RTS" maps to RequestToSend and "RTSXONXOFF" to RequestToSendXOnXOff. Unknown text
            ' gives Handshake.None.
            Dim tHandshake As String = UCase(xDoc.SelectSingleNode("/Bravo/SerialPort/Handshake").InnerText)
            If tHandshake = "NONE" Then
                Me._Handshake = IO.Ports.Handshake.None
            ElseIf tHandshake = "RTS" Then
                Me._Handshake = IO.Ports.Handshake.RequestToSend
            ElseIf tHandshake = "RTSXONXOFF" Then
                Me._Handshake = IO.Ports.Handshake.RequestToSendXOnXOff
            ElseIf tHandshake = "XONXOFF" Then
                Me._Handshake = IO.Ports.Handshake.XOnXOff
            Else
                Me._Handshake = IO.Ports.Handshake.None
            End If

            Me._SourcePath = xDoc.SelectSingleNode("/Bravo/SourceFiles/SourcePath").InnerText
            ' An empty SourcePath element falls back to the base directory.
            If Me._SourcePath = "" Then Me._SourcePath = AppDomain.CurrentDomain.BaseDirectory

            Me._Delimiter = xDoc.SelectSingleNode("/Bravo/SourceFiles/Delimiter").InnerText

            Me._Prefix = xDoc.SelectSingleNode("/Bravo/SourceFiles/Prefix").InnerText

            Me._Sufix = xDoc.SelectSingleNode("/Bravo/SourceFiles/Sufix").InnerText

            Me._TimerInterval = xDoc.SelectSingleNode("/Bravo/TimerInterval").InnerText

            Dim tDebug As String = UCase(xDoc.SelectSingleNode("/Bravo/Debug").InnerText)
            If tDebug = "TRUE" OrElse tDebug = "1" OrElse tDebug = "OK" OrElse tDebug = "ON" OrElse tDebug = "-1" Then
                Me._Debug = True
            Else
                Me._Debug = False
            End If

            Me._FormatString = xDoc.SelectSingleNode("/Bravo/FormatString").InnerText

            Dim tDelete As String = UCase(xDoc.SelectSingleNode("/Bravo/DeleteAfterPrint").InnerText)
            If tDelete = "TRUE" OrElse tDelete = "1" OrElse tDelete = "OK" OrElse tDelete = "ON" OrElse tDelete = "-1" Then
                Me._DeleteAfterPrint = True
            Else
                Me._DeleteAfterPrint = False
            End If

        Catch ex As Exception
            ' The error is only logged. Main carries on with whatever was read before it.
            LOG.WriteLog("ERROR Config.ReadConfig: " & ex.Message)
        End Try
        xDoc = Nothing
    End Sub
#End Region

End Class

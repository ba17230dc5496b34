' Wraps a Modbus ASCII serial link: it keeps port, speed, framing and handshake settings in fields
' and turns them into a settings object whenever CommSettings runs. It forwards the base class
' callbacks for characters, lines, breaks, modem status, receive errors and finished transmissions
' as public events. Setting Puerto or Velocidad raises ParameterChange. Velocidad also closes an
' open port when the speed actually changes. The other setters only store the value, which is read
' the next time CommSettings builds settings.
Imports Solnetra.Comm
Imports System.Text
Imports Solnetra.ModbusHelper.AsciiProtocol

Public Class PuertoSerie
    Inherits ModBusAscii
    '------- Eventos
    Public Event Ring()
    Public Event ReadException(ByVal exc As System.Exception)
    Public Event ReadChar(ByVal ch As Object)
    Public Event StatusChange(ByVal mask As ModemStatus, ByVal state As ModemStatus)
    Public Event CommBreak()
    Public Event EndTransmision()
    Public Event ReadLine(ByVal s As String)
    Public Event ParameterChange()

    '--- Seteos
    Private m_SerialPort As String = "COM1:"
    Private m_Puerto As Integer
    Private m_DataBits As Integer = 8
    Private m_Velocidad As Integer = 19200
    Private m_StopBits As StopBits = CommBase.StopBits.one
    Private m_HandShake As Handshake = CommBase.Handshake.none
    Private m_Paridad As Parity = CommBase.Parity.none

    ''' <summary>
    ''' Holds the last object built by CommSettings, so CurrentSettings returns Nothing until
    ''' CommSettings has run once.
    ''' </summary>
    Private m_Settings As ModBusAsciiSettings
    ''' <summary>
    ''' Carriage return plus line feed closes a Modbus ASCII frame and a colon opens one. The byte
    ''' count of 2 must match the length of this terminator string.
    ''' </summary>
    Private _RxTerminator As String = vbCrLf
    Private _cantBytesRxTerm As Integer = 2
    Private _carInicio As String = ":"

    ''' <summary>
    ''' Overwritten by every line OnRxLine receives, so it keeps only the most recent one.
    ''' </summary>
    Private m_Respuesta As String = ""
    ''' <summary>
    ''' Passed to the settings as rxStringBufferSize.
    ''' </summary>
    Private m_BufferRtaSize As Integer = 1024

    '--- Propiedades
    Property Puerto() As Integer
        Get
            Return m_Puerto
        End Get
        Set(ByVal Value As Integer)
            ' Negative values throw. Other values rebuild the port name, e.g. 3 gives "COM3:"
            ' and 12 gives "COM12:", and raise ParameterChange.
            Select Case Value
                Case Is < 0
                    Throw New ApplicationException("El puerto especificado es inválido")
                Case Else
                    m_Puerto = Value
                    m_SerialPort = "COM" & m_Puerto.ToString & ":"
                    OnParameterChange()
            End Select
        End Set
    End Property

    Property DataBits() As Integer
        Get
            Return m_DataBits
        End Get
        Set(ByVal Value As Integer)
            ' Not validated, and unlike Velocidad it neither closes the port nor raises
            ' ParameterChange.
            m_DataBits = Value
        End Set
    End Property

    Property Velocidad() As Integer
        Get
            Return m_Velocidad
        End Get
        Set(ByVal v As Integer)
            ' Zero throws. A different speed closes an open port before it is stored, and the same
            ' speed leaves the port open. For example, an open port at 19200 set to 9600 is
            ' closed, stores 9600 and raises the event. Setting 19200 again keeps it open but
            ' still raises ParameterChange. Negative values fall into the second case and are
            ' accepted.
            Select Case v
                Case 0
                    Throw New ApplicationException("La velocidad especificada es inválida")
                Case Is <> m_Velocidad
                    If IsOpen Then
                        Me.Close()
                    End If
            End Select

            m_Velocidad = v
            OnParameterChange()
        End Set
    End Property

    Property BitStop() As StopBits
        Get
            Return m_StopBits
        End Get
        Set(ByVal Value As StopBits)
            m_StopBits = Value
        End Set
    End Property

    Property HandShaking() As Handshake
        Get
            Return m_HandShake
        End Get
        Set(ByVal Value As Handshake)
            m_HandShake = Value
        End Set
    End Property

    Property Paridad() As Parity
        Get
            Return m_Paridad
        End Get
        Set(ByVal Value As Parity)
            m_Paridad = Value
        End Set
    End Property

    ReadOnly Property CurrentSettings() As CommBaseSettings
        Get
            Return m_Settings
        End Get
    End Property

    ReadOnly Property IsOpen() As Boolean
        Get
            Return MyBase.Online
        End Get
    End Property

    ''' <summary>
    ''' Overridable, so a derived class can act on parameter changes; the default only raises the
    ''' event.
    ''' </summary>
    Public Overridable Sub OnParameterChange()
        RaiseEvent ParameterChange()
    End Sub

    '--- Metodos
    Protected Overrides Sub OnRxChar(ByVal ch As Byte)
        ' The base handler runs first. The byte then becomes a one-character string through ASCII
        ' encoding, which turns bytes above 127 into "?". The event parameter is typed Object but
        ' always carries that String.
        MyBase.OnRxChar(ch)

        Dim b(0) As Byte
        b(0) = ch
        Dim str As String = Encoding.ASCII.GetString(b)
        RaiseEvent ReadChar(str)
    End Sub

    ''' <summary>
    ''' This override and those for receive exceptions, status changes and transmit completion raise
    ''' their event without calling the base implementation.
    ''' </summary>
    Protected Overrides Sub OnBreak()
        RaiseEvent CommBreak()
    End Sub

    Protected Overrides Sub OnRxException(ByVal e As System.Exception)
        RaiseEvent ReadException(e)
    End Sub

    ''' <summary>
    ''' Stores the line before raising ReadLine, so a handler that reads m_Respuesta indirectly sees
    ''' the new value.
    ''' </summary>
    Protected Overrides Sub OnRxLine(ByVal s As String)
        m_Respuesta = s
        RaiseEvent ReadLine(s)
    End Sub

    Protected Overrides Sub OnStatusChange(ByVal mask As ModemStatus, ByVal state As ModemStatus)
        RaiseEvent StatusChange(mask, state)
    End Sub


    Protected Overrides Sub OnTxDone()
        RaiseEvent EndTransmision()
    End Sub

    ''' <summary>
    ''' A new settings object is built on every call. Port name, speed and handshake go through
    ''' SetStandard; data bits, parity and stop bits are set after it.
    ''' </summary>
    Protected Overrides Function CommSettings() As CommBaseSettings
        m_Settings = New ModBusAsciiSettings
        With m_Settings
            .SetStandard(m_SerialPort, Velocidad, HandShaking)
            .dataBits = DataBits
            .parity = Paridad
            .stopBits = BitStop
            ' Every settings object built here has automatic reopening turned on.
            .autoReopen = True
            .rxTerminator = Me._RxTerminator
            .cantBytesrxTerminator = Me._cantBytesRxTerm
            .InicioPaquete = Me._carInicio
            .rxStringBufferSize = m_BufferRtaSize
        End With
        ' The fresh object goes to Setup before it is returned, and m_Settings keeps it for
        ' CurrentSettings.
        Call Setup(m_Settings)
        Return m_Settings
    End Function

    'Constructores
    Friend Sub New()
        ' Friend, so only code in the same assembly can create a port.
        MyBase.New()
    End Sub

End Class

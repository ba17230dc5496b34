' Converts the general configuration block of a device between a Modbus ASCII character packet and
' typed fields. The constructor that takes a packet walks it at fixed positions with the Traer*
' readers. ToModbusString writes the fields back in the same order with the *ToHexStr* writers.
' Positions advance two characters per unit of the size argument, so a size of 1 moves 2 and a
' size of 2 moves 4. Text fields move two characters per character read.
Imports System.Text
Imports Solnetra.ModbusHelper.AsciiProtocol

Public Enum BaudRates As Byte
    BR_1200 = 0
    BR_9600 = 1
    BR_19200 = 2
    BR_38400 = 3
    BR_57600 = 4
    BR_115200 = 5
End Enum

Public Class cfgGral

    ''' <summary>
    ''' These limits are enforced by the property setters and also set how many characters the
    ''' parser reads for each text field.
    ''' </summary>
    Private Const MAX_CHAR_IDENT As Integer = 18
    Private Const MAX_CHAR_APN As Integer = 30

    Private m_Ident As String
    Private m_mail As String
    Private m_comBaud As BaudRates
    Private m_comReint As Byte
    Private m_comRts As Byte
    Private m_timer0 As Integer
    Private m_comTimer As Integer
    ''' <summary>
    ''' The array has five elements, indexes 0 to 4, but parsing and serializing use only 0 to 3.
    ''' </summary>
    Private m_comId() As Integer
    Private m_debug As Boolean
    Private m_difUTC As Integer
    Private m_maxBytesTx As Integer

    ''' <summary>
    ''' Keeps the packet the instance was parsed from. The parameterless constructor leaves it
    ''' empty.
    ''' </summary>
    Private _PaqueteModbus As String


    Private m_gateway As Byte

#Region "Propiedades"
    Property IdentificadorEquipo() As String
        Get
            ' An empty identifier is replaced by "-" and stored, so later reads and ToModbusString
            ' see "-" too.
            If m_Ident.Length = 0 Then
                m_Ident = "-"
            End If
            Return m_Ident
        End Get
        Set(ByVal Value As String)
            ' Longer than 18 characters throws; the getter then keeps the previous value.
            If Value.Length > MAX_CHAR_IDENT Then
                Throw New ArgumentOutOfRangeException("Identificador", Value, _
                                        String.Format("El identificador no puede tener una longitud superior a {0} caracteres", _
                                                       MAX_CHAR_IDENT.ToString))
            End If
            m_Ident = Value
        End Set
    End Property

    Property ComBaud() As BaudRates
        Get
            Return m_comBaud
        End Get
        Set(ByVal Value As BaudRates)
            m_comBaud = Value
        End Set
    End Property

    Property Mail() As String
        Get
            Return m_mail
        End Get
        Set(ByVal Value As String)
            If Value.Length > MAX_CHAR_APN Then
                Throw New ArgumentOutOfRangeException("Mail", Value, _
                                        String.Format("El identificador no puede tener una longitud superior a {0} caracteres", _
                                                       MAX_CHAR_APN.ToString))
            End If
            m_mail = Value
        End Set
    End Property

    Property comID() As Int32()
        Get
            Return m_comId
        End Get
        Set(ByVal Value As Int32())
            m_comId = Value
        End Set
    End Property

    Property CantBytesMaximaXSemana() As Int32
        Get
            Return m_maxBytesTx
        End Get
        Set(ByVal Value As Int32)
            m_maxBytesTx = Value
        End Set
    End Property

    Property ResetWatchDog() As Integer
        Get
            Return m_timer0
        End Get
        Set(ByVal Value As Integer)
            m_timer0 = Value
        End Set
    End Property

    Property ModoDebug() As Boolean
        Get
            Return m_debug
        End Get
        Set(ByVal Value As Boolean)
            m_debug = Value
        End Set
    End Property

    Property DivergenciaReloj() As Integer
        Get
            Return m_difUTC
        End Get
        Set(ByVal Value As Integer)
            m_difUTC = Value
        End Set
    End Property

    Property Gateway() As Byte
        Get
            Return m_gateway
        End Get
        Set(ByVal Value As Byte)
            m_gateway = Value
        End Set
    End Property

#End Region


    Friend Sub New()
        ' m_comReint, m_comRts and m_comTimer have no properties, so outside parsing they stay 0
        ' and are written as 0.
        ReDim m_comId(4)
        m_Ident = String.Empty
        _PaqueteModbus = String.Empty
    End Sub

    Public Sub New(ByVal paqueteModbus As String)
        Me.New()
        _PaqueteModbus = paqueteModbus
        ' Any parse failure comes out of the constructor as an Exception that wraps the original
        ' as InnerException.
        AsignaValoresDePaquete(paqueteModbus)
    End Sub


#Region "Funciones"
    Private Sub AsignaValoresDePaquete(ByVal paqueteModbus As String)
        Try
            ' Parsing starts at character 8. The identifier takes 18 characters (36 positions).
            ' The jump of 38 passes it plus the one-unit field that ToModbusString always writes
            ' as 0, reaching the gateway.
            Dim pos As Integer = 8
            'Asignación de Identificador
            m_Ident = TraerCaracteres(paqueteModbus, pos, MAX_CHAR_IDENT)
            'Saltar caracteres que no vienen para saltar (9 palabras)
            pos += 38

            'Traer Gateway
            m_gateway = Convert.ToByte(TraerValorLH(paqueteModbus, pos, 1))
            pos += 2

            'Mail
            Mail = TraerCaracteres(paqueteModbus, pos, MAX_CHAR_APN)
            'Setup COM1
            pos += 60
            ' Mail goes through its property, so a mail longer than 30 characters throws and is
            ' wrapped below. The byte read here is stored as a BaudRates value without range
            ' checking; for example, 2 gives BR_19200.
            m_comBaud = Convert.ToByte(TraerValorLH(paqueteModbus, pos, 1))
            pos += 2
            m_comReint = Convert.ToByte(TraerValorLH(paqueteModbus, pos, 1))
            pos += 2
            m_comRts = Convert.ToByte(TraerValorLH(paqueteModbus, pos, 1))
            'General
            pos += 2
            ' Any nonzero byte becomes True, and ToModbusString writes True as 255.
            m_debug = CBool(Convert.ToByte(TraerValorLH(paqueteModbus, pos, 1)))
            pos += 2
            ' This is the only field read with TraerValorInt and written with
            ' LongToHexStr_LHNegativos. The 2-unit fields after it use TraerValor and
            ' LongToHexStr_LH.
            m_difUTC = Convert.ToInt32(TraerValorInt(paqueteModbus, pos, 2))
            pos += 4
            '-- Cant Bytes Máxima por semana
            m_maxBytesTx = Convert.ToInt32(TraerValor(paqueteModbus, pos, 2))
            pos += 4
            m_timer0 = Convert.ToInt32(TraerValor(paqueteModbus, pos, 2))
            pos += 4
            m_comTimer = Convert.ToInt32(TraerValor(paqueteModbus, pos, 2))
            'Configuración de IDs
            pos += 4
            ' Four IDs of 2 units each, ending 16 positions further on.
            For i As Int32 = 0 To 3
                m_comId(i) = Convert.ToInt32(TraerValor(paqueteModbus, pos, 2))
                pos += 4
            Next
        Catch ex As Exception
            Throw New Exception("Error leyendo el paquete recibido de Configuración General", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The output starts at the identifier, without the 8 leading characters the parser skips.
    ''' Fields are written in the order the parser reads them.
    ''' </summary>
    Public Function ToModbusString() As String

        '5Ah AAh Identificación de equipo (18 caracteres)
        Dim paqueteModbus As New StringBuilder("")
        'Ident
        Try
            With paqueteModbus
                'Ident
                .Append(StringToHexStr_LH(m_Ident, 9))
                '(Pwr_Reset) (1 palabra) - Siempre en 0.
                .Append(LongToHexStr_LH(0, 1))
                '(Gateway) (1/2 palabra) 255= UnBuffer 0=cadaDato.
                .Append(LongToHexStr_LH(m_gateway, 1))
                'Mail (15 palabras)
                .Append(StringToHexStr_LH(m_mail, 15))
                'Setup COM1
                'Baud Rate
                .Append(LongToHexStr_LH(CType(m_comBaud, Int32), 1))
                'Configuración de Reintentos (1 Palabra)
                .Append(LongToHexStr_LH(m_comReint, 1))
                '(RTS_CTS) (1/2 palabra)
                .Append(LongToHexStr_LH(m_comRts, 1))
                'General
                '(Debug) (1/2 palabra)
                If m_debug Then
                    ' True is written as 255 and False as 0, matching the parser, which treats any
                    ' nonzero value as True.
                    .Append(LongToHexStr_LH(255, 1))
                Else
                    .Append(LongToHexStr_LH(0, 1))
                End If
                '(difUTC) (2 palabras)
                .Append(LongToHexStr_LHNegativos(m_difUTC, 2))
                '  Cant Bytes Máxima por semana
                .Append(LongToHexStr_LH(m_maxBytesTx, 2))
                '(Timer0_Msg_Estado) (2 palabras)
                .Append(LongToHexStr_LH(m_timer0, 2))
                '(ComTimer) (2 palabras)
                .Append(LongToHexStr_LH(m_comTimer, 2))
                'Configuración de IDs
                m_comId(1) = 65535
                ' IDs 1 to 3 are overwritten with 65535 in the object itself before writing, so
                ' only ID 0 keeps its value, and comID reflects the change afterwards.
                m_comId(2) = 65535
                m_comId(3) = 65535
                For i As Int32 = 0 To 3
                    ' IDs are written with LongToHexStr rather than the _LH variant used for the
                    ' other numeric fields.
                    .Append(LongToHexStr(m_comId(i), 2))
                Next
            End With

            Return paqueteModbus.ToString
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

#End Region

End Class

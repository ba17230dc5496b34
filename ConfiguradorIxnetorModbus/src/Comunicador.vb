' Runs a configuration session with a device over a serial port. Each public operation builds a
' request frame through AsciiProtocol, sends it with EnviarPaquete, and turns the reply into a
' cfgGral, an Integer or a success flag. EnviarPaquete writes the frame and then polls
' m_ModbusResponse, which the port's ReadLine handler fills, until the reply is complete or the
' wait runs out, retrying and tallying each outcome in one shared CommStatistics. The mode-change
' methods close the port and reapply speed and port number, so the next send reopens it with those
' settings.
Option Explicit On

Imports System.Text
Imports Solnetra.ModbusHelper
Imports Solnetra.Comm
Imports ConfiguradorIxnetor
''' <summary>
''' Owns the serial port it lazily creates, so it must be disposed to release that port; one
''' instance holds one pending response at a time, because every request shares the m_ModbusResponse
''' field.
''' </summary>
Public Class Comunicador
    Implements IDisposable

    ''' <summary>
    ''' Register addresses and counts used in the read and write frames; the general configuration
    ''' spans 35 registers starting at 1, that is registers 1 through 35, and the byte counter is
    ''' the single register 70.
    ''' </summary>
    Private Enum HoldingRegister
        ''' <summary>
        ''' Tag inicial de la configuración general
        ''' </summary>
        TAGINI_CFGGRAL = 1
        ''' <summary>
        ''' Cantidad de tag de la configuración general
        ''' </summary>
        CANTIDAD_TAG_CFGGRAL = 35
        ''' <summary>
        ''' Tag del contador de bytes transmitidos
        ''' </summary>
        TAG_CANTBYTESCOUNTER = 70
    End Enum

#Region "   Miembros del objeto"
    ''' <summary>
    ''' Declared WithEvents so the handlers below receive its ReadLine and ParameterChange events;
    ''' created on first use through the SerialPort property.
    ''' </summary>
    Private WithEvents oSerie As PuertoSerie
    Private m_SerialCOMM As Boolean = True
    Private m_IdentEquipo As Byte = 0
    ''' <summary>
    ''' Written by oSerie_ReadLine and polled by EnviarPaquete; it is the only channel through which
    ''' a reply reaches the send loop.
    ''' </summary>
    Private m_ModbusResponse As String
    Private m_Estadisticas As New CommStatistics(0)
    ''' <summary>
    ''' Default retries and wait in seconds, used by the one-argument GrabarConfiguracionGeneral and
    ''' reported by CurrentCommSettings.
    ''' </summary>
    Private m_Reintentos As Byte = 5
    Private m_SegEspera As Short = 5
    Private m_ClosePort As Boolean = True 'Indica si se deben cerrar los puertos al finalizar la comunicacion
    Private m_commSettings As New CommSettings
#End Region

#Region "   Propiedades del objeto"
    ''' <summary>
    ''' Refreshes and returns the same m_commSettings instance on every read, so an earlier returned
    ''' object changes too; phone, IP and socket fields are always set to "-" because only the
    ''' serial path is filled in. Reading it also creates the port if none exists yet.
    ''' </summary>
    Public ReadOnly Property CurrentCommSettings() As CommSettings
        Get
            If m_commSettings Is Nothing Then
                m_commSettings = New CommSettings
            End If
            With m_commSettings
                .EsSerial = EsSerial
                .Telefono = "-"
                .DireccionIP = "-"
                .SocketPort = "-"
                .CommPort = String.Format("COM: {0}", SerialPort.Puerto.ToString())
                .BaudRate = String.Format("{0} bps", SerialPort.Velocidad.ToString())
                .Reintentos = Me.Reintentos
                .SegEspera = Me.EsperaSegundos
            End With
            Return m_commSettings
        End Get
    End Property

    'Propiedades
    Public Property EsperaSegundos() As Short
        Get
            Return m_SegEspera
        End Get
        Set(ByVal value As Short)
            m_SegEspera = value
        End Set
    End Property

    Public Property Reintentos() As Byte
        Get
            Return Me.m_Reintentos
        End Get
        Set(ByVal value As Byte)
            m_Reintentos = value
        End Set
    End Property

    Public ReadOnly Property SerialPort() As PuertoSerie
        Get
            If oSerie Is Nothing Then
                oSerie = New PuertoSerie()
            End If
            Return oSerie
        End Get
    End Property

    Public Property EsSerial() As Boolean
        Get
            Return m_SerialCOMM
        End Get
        Set(ByVal value As Boolean)
            m_SerialCOMM = value
            ' Changing the link type also sets ClosePort to the same value, so a serial link
            ' implies closing the port after use and a non-serial one does not.
            Me.ClosePort = m_SerialCOMM
        End Set
    End Property

    Public Property IdentificadorEquipo() As Byte
        Get
            Return m_IdentEquipo
        End Get
        Set(ByVal value As Byte)
            m_IdentEquipo = value
        End Set
    End Property

    Public Property ClosePort() As Boolean
        Get
            Return m_ClosePort
        End Get
        Set(ByVal value As Boolean)
            m_ClosePort = value
        End Set
    End Property

    ''' <summary>
    ''' Lee la configuración general con los parámetros por defecto
    ''' </summary>
    ''' <returns>Una colección con la congirutación general</returns>
    Public Function LeerConfiguracionGeneral(ByVal segundosEspera As Integer, ByVal reintentos As Byte) As cfgGral
        Dim respuesta As String
        ' The frame asks for HoldingRegister.CANTIDAD_TAG_CFGGRAL registers from TAGINI_CFGGRAL,
        ' and a non-empty reply is parsed by the cfgGral constructor; an empty string means no
        ' attempt passed VerificarRespuesta.
        Try
            Dim coPaquete As String = AsciiProtocol.ArmarPaqueteModbus(AsciiProtocol.ModbusCommands.ReadHoldingRegisters, Me.IdentificadorEquipo, HoldingRegister.TAGINI_CFGGRAL, HoldingRegister.CANTIDAD_TAG_CFGGRAL)
            respuesta = Me.EnviarPaquete(coPaquete, segundosEspera, reintentos)
            If respuesta.Length Then
                Return New cfgGral(respuesta)
            End If
            ' Reached only when every retry failed, so the caller gets an exception rather than an
            ' empty configuration.
            Throw New Exception("No se puede leer la configuración general. Reinicie el modem y vuelva a intentarlo")
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function
    Public Function LeerConfiguracionGeneral() As cfgGral
        Try
            ' Uses a short 1 second wait with 7 attempts, so the worst case without a reply is
            ' about 7 seconds.
            Return Me.LeerConfiguracionGeneral(1, 7)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Pasa el motor al modo configuración con la velocidad actual 
    ''' de configuración del puerto seleccionado
    ''' </summary>
    Public Function InicioModoConfiguracion() As Boolean
        Try
            ' Rebuilds the BaudRates member name from the current speed: a speed of 9600 gives
            ' "9600", then "BR_9600", which Enum.Parse resolves case-insensitively. Any thousands
            ' separator from formatting is stripped first; a speed with no matching member makes
            ' Parse throw, and a member value above 255 makes Convert.ToByte throw.
            Dim coVelocidad As String = SerialPort.Velocidad.ToString()
            coVelocidad = coVelocidad.Replace(",", "")
            coVelocidad = coVelocidad.Replace(".", "")
            coVelocidad = "BR_" & coVelocidad.Trim
            Dim velocidad As Byte = Convert.ToByte([Enum].Parse(GetType(BaudRates), coVelocidad, True))
            Return Me.InicioModoConfiguracion(velocidad, Convert.ToByte(SerialPort.Puerto))
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Pasa el motor al modo configuración con la velocidad indicada
    ''' </summary>
    Public Function InicioModoConfiguracion(ByVal velocidad As BaudRates, ByVal numPuerto As Byte) As Boolean
        Dim constring As New StringBuilder("")
        Dim coEstado As String
        Try
            ' Builds a bare command frame with code &H81 for this device address and no data, then
            ' closes it with FinalPaquete.
            constring.Append(AsciiProtocol.InicioPaquete(&H81, Me.IdentificadorEquipo))
            coEstado = AsciiProtocol.FinalPaquete(constring.ToString)
            With SerialPort()
                Try
                    ' Closing before changing Velocidad and Puerto means EnviarPaquete reopens the
                    ' port with the new values; errors while closing are ignored so the
                    ' reconfiguration still proceeds.
                    If .IsOpen Then .Close()
                Catch ex As Exception
                End Try
                ' Reverses the name mapping: BaudRates member BR_19200 becomes "19200" and then
                ' the number 19200.
                .Velocidad = Convert.ToInt32([Enum].GetName(GetType(BaudRates), velocidad).Replace("BR_", ""))
                .Puerto = numPuerto
            End With
            ' Up to 15 attempts of 1 second each; the result is True for any non-empty reply,
            ' since Convert.ToBoolean treats any nonzero length as True.
            Dim respuesta As String = Me.EnviarPaquete(coEstado, 1, 15)
            Return Convert.ToBoolean(respuesta.Length)
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function

    ''' <summary>
    ''' Finaliza el modo configuración con la velocidad actual 
    ''' de configuración del puerto seleccionado
    ''' </summary>
    Public Function FinalizarModoConfiguracion() As Boolean
        Try
            ' Same speed-to-member mapping as InicioModoConfiguracion, followed by the overload
            ' with command &H84.
            Dim coVelocidad As String = SerialPort.Velocidad.ToString()
            coVelocidad = coVelocidad.Replace(",", "")
            coVelocidad = coVelocidad.Replace(".", "")
            coVelocidad = "BR_" & coVelocidad.Trim
            Dim velocidad As Byte = Convert.ToByte([Enum].Parse(GetType(BaudRates), coVelocidad, True))
            Return Me.FinalizarModoConfiguracion(velocidad, Convert.ToByte(SerialPort.Puerto))
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Finaliza el modo configuración con la velocidad indicada
    ''' </summary>
    Public Function FinalizarModoConfiguracion(ByVal velocidad As BaudRates, ByVal numPuerto As Byte) As Boolean
        Dim constring As New StringBuilder("")
        Dim coEstado As String
        Try
            constring.Append(AsciiProtocol.InicioPaquete(&H84, Me.IdentificadorEquipo))
            coEstado = AsciiProtocol.FinalPaquete(constring.ToString)
            With SerialPort()
                Try
                    If .IsOpen Then .Close()
                Catch ex As Exception
                End Try
                .Velocidad = Convert.ToInt32([Enum].GetName(GetType(BaudRates), velocidad).Replace("BR_", ""))
                .Puerto = numPuerto
            End With
            ' Uses 3 attempts of 3 seconds, fewer and longer than the start command.
            Dim respuesta As String = Me.EnviarPaquete(coEstado, 3, 3)
            Return Convert.ToBoolean(respuesta.Length)
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function

    ''' <summary>
    ''' Lee el contador de bytes transmitidos
    ''' </summary>
    ''' <returns>Camtidad de bytes transmitidos</returns>
    Public Function LeerContadorBytes(ByVal segundosEspera As Integer, ByVal reintentos As Byte) As Integer
        Try
            ' Reads the single register at TAG_CANTBYTESCOUNTER.
            Dim coPaquete As String = AsciiProtocol.ArmarPaqueteModbus(AsciiProtocol.ModbusCommands.ReadHoldingRegisters, Me.IdentificadorEquipo, HoldingRegister.TAG_CANTBYTESCOUNTER, 1)
            Dim respuesta As String = Me.EnviarPaquete(coPaquete, segundosEspera, reintentos)
            If respuesta.Length Then
                ' AsciiProtocol.TraerValorHL extracts the value from the reply text at offset 8
                ' with length 2.
                Return AsciiProtocol.TraerValorHL(respuesta, 8, 2)
            Else
                Throw New Exception("No se puede leer el contador de bytes")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function

    ''' <summary>
    ''' Graba la configuración general en el equipo
    ''' </summary>
    ''' <param name="ocfgGral">Objeto con la configuración general</param>
    ''' <returns>True o False de acuerdo al resultado de la operación</returns>
    Public Function GrabarConfiguracionGeneral(ByVal ocfgGral As cfgGral, ByVal segundosEspera As Integer, ByVal reintentos As Byte) As Boolean
        Try
            ' Writes CANTIDAD_TAG_CFGGRAL registers from TAGINI_CFGGRAL with the data text from
            ' ocfgGral.ToModbusString, so that text must cover exactly that register range.
            Dim coPaquete As String = AsciiProtocol.ArmarPaquetePresetMultipleRegister(Me.IdentificadorEquipo, HoldingRegister.TAGINI_CFGGRAL, HoldingRegister.CANTIDAD_TAG_CFGGRAL, ocfgGral.ToModbusString())
            Dim respuesta As String = Me.EnviarPaquete(coPaquete, segundosEspera, reintentos)
            Return respuesta.Length > 0
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function
    ''' <summary>
    ''' Graba la configuración general en el equipo
    ''' </summary>
    ''' <param name="ocfgGral">Objeto con la configuración general</param>
    ''' <returns>True o False de acuerdo al resultado de la operación</returns>
    Public Function GrabarConfiguracionGeneral(ByVal ocfgGral As cfgGral, ByVal segundosEspera As Integer, ByVal reintentos As Byte, _
                                               ByVal ResetEquipo As Boolean, ByVal BorrarRegistros As Boolean) As Boolean
        Try
            ' Forwards to the three-argument overload; ResetEquipo and BorrarRegistros do not
            ' change the frame sent here, and ManagePortStatus runs in both Finally blocks.
            Return Me.GrabarConfiguracionGeneral(ocfgGral, segundosEspera, reintentos)
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function
    ''' <summary>
    ''' Graba la configuración general en el equipo
    ''' </summary>
    ''' <param name="ocfgGral">Objeto con la configuración general</param>
    ''' <returns>True o False de acuerdo al resultado de la operación</returns>
    Public Function GrabarConfiguracionGeneral(ByVal ocfgGral As cfgGral) As Boolean
        ' Uses the instance defaults, which start at 5 seconds and 5 retries; the Short wait
        ' widens to Integer.
        Return Me.GrabarConfiguracionGeneral(ocfgGral, Me.m_SegEspera, Me.m_Reintentos)
    End Function
    ''' <summary>
    ''' Graba el contador de bytes
    ''' </summary>
    ''' <returns>True o False de acuerdo al resultado de la operación</returns>
    Public Function GrabarContadorBytes(ByVal valor As Integer) As Boolean
        Try
            ' Writes one register at TAG_CANTBYTESCOUNTER with valor, using 3 attempts of 3
            ' seconds.
            Dim coPaquete As String = AsciiProtocol.ArmarPaquetePresetSingleRegister(Me.IdentificadorEquipo, HoldingRegister.TAG_CANTBYTESCOUNTER, valor)
            Dim respuesta As String = Me.EnviarPaquete(coPaquete, 3, 3)
            Return respuesta.Length > 0
        Catch ex As Exception
            Throw ex
        Finally
            Me.ManagePortStatus()
        End Try
    End Function

#Region "   Control de la comunicación"
    ''' <summary>
    ''' Returns the live counters object rather than a copy, so callers see later updates and can
    ''' subscribe to its ValueChange event.
    ''' </summary>
    Public ReadOnly Property GetCurrentStatistics() As CommStatistics
        Get
            Return Me.m_Estadisticas
        End Get
    End Property

    ''' <summary>
    ''' Each setter raises ValueChange, so a reset raises the event four times.
    ''' </summary>
    Public Sub ResetCommCounter()
        With m_Estadisticas
            .Enviados = 0
            .RtaInvalidas = 0
            .RtasValidas = 0
            .SinRta = 0
        End With
    End Sub

    ''' <summary>
    ''' Runs from the Finally block of each device operation, after success or failure; its body
    ''' leaves the port and all fields unchanged.
    ''' </summary>
    Private Sub ManagePortStatus()
        Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Envia el paquete por el puerto serie 
    ''' </summary>
    ''' <param name="paquete">Paquete a enviar</param>
    Public Function EnviarPaquete(ByVal paquete As String, Optional ByVal segEspera As Integer = 5, Optional ByVal reintentos As Byte = 5) As String
        ' Each attempt clears the shared response, sends the frame when the link is serial, waits,
        ' and then counts exactly one outcome: valid, invalid or no reply. With reintentos 0 the
        ' loop body never runs and whatever response was stored last is returned.
        Try 'Contador de caracteres que se recibieron
            Dim longAnterior As Integer
            ' Takes the two characters at offsets 3 and 4 of the outgoing frame;
            ' VerificarRespuesta uses them to check the reply against this request, so the frame
            ' must be at least 5 characters long or Substring throws.
            Dim funcion As String = paquete.Substring(3, 2)
            For i As Integer = 1 To reintentos
                m_ModbusResponse = ""
                If Me.EsSerial Then
                    If Not SerialPort.IsOpen Then
                        ' The port opens lazily on the first attempt that finds it closed; a
                        ' failed open aborts all retries with an exception.
                        If Not SerialPort.Open Then Throw New Exception("No se puede abrir el puerto de comunicaciones")
                    End If
                    SerialPort.Send(paquete)
                    'Se envió la petición
                    m_Estadisticas.Enviados += 1
                End If
                ' The timeout measures silence, not total time: it restarts whenever the response
                ' grows.
                Dim fechaUltimaRecepcion As Date = Date.Now
                Do
                    If m_ModbusResponse.Length Then
                        ' While the text keeps growing, the timer is pushed forward; the loop
                        ' exits on CRLF only on a later pass where the length has stopped
                        ' changing. For example, with segEspera 5 and a reply arriving at 2
                        ' seconds, the wait can last until about 7 seconds.
                        If m_ModbusResponse.Length > longAnterior Then
                            longAnterior = m_ModbusResponse.Length
                            fechaUltimaRecepcion = Date.Now
                            'Si está creciendo la longitud del mensaje
                            'Reseteo la fecha de la ultima recepción
                            'En vez de tratar de leer, paferimos permanecer en el ciclo
                        ElseIf m_ModbusResponse.EndsWith(vbCrLf) Then
                            Exit Do
                        End If
                    End If
                    ' DiferenciaFechas subtracts its third argument from its second, so this is
                    ' the elapsed time since the last growth in seconds, positive while time moves
                    ' forward.
                    If DiferenciaFechas(IntervalosFechas.Segundos, Date.Now, fechaUltimaRecepcion) >= segEspera Then
                        'No se ha recibido nada y el tiempo de espera ya se terminó
                        Exit Do
                    End If
                Loop
                If m_ModbusResponse.Length > 0 Then
                    ' Only a reply that passes the check ends the retries; an invalid one is
                    ' cleared so it is never returned, and the next attempt resends.
                    If AsciiProtocol.VerificarRespuesta(m_ModbusResponse, funcion) Then
                        'Anotamos la recepción
                        m_Estadisticas.RtasValidas += 1
                        Exit For
                    Else
                        m_Estadisticas.RtaInvalidas += 1
                        m_ModbusResponse = ""
                    End If
                Else
                    'No se obtuvo repuesta
                    'Reintentamos la comunicación
                    m_Estadisticas.SinRta += 1
                End If
            Next
            ' An empty string means every attempt got no reply or an invalid one, and callers rely
            ' on that to detect failure.
            Return Me.m_ModbusResponse
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
#End Region

#Region "   Control de eventos del puerto"
    ''' <summary>
    ''' Replaces rather than appends, so each ReadLine event holds the whole current response that
    ''' the send loop measures and checks.
    ''' </summary>
    Private Sub oSerie_ReadLine(ByVal s As String) Handles oSerie.ReadLine
        Me.m_ModbusResponse = s
    End Sub

    Private Sub oSerie_EndTransmision() Handles oSerie.EndTransmision
    End Sub

    Private Sub oSerie_ReadChar(ByVal ch As Object) Handles oSerie.ReadChar
    End Sub

    Private Sub oSerie_ReadException(ByVal exc As System.Exception) Handles oSerie.ReadException
    End Sub

    Private Sub oSerie_Ring() Handles oSerie.Ring
    End Sub

    Private Sub oSerie_StatusChange(ByVal mask As Solnetra.Comm.CommBase.ModemStatus, ByVal state As Solnetra.Comm.CommBase.ModemStatus) Handles oSerie.StatusChange
    End Sub

    ''' <summary>
    ''' Any change of port parameters restarts the counters; exceptions from the reset, such as
    ''' those from ValueChange subscribers, are swallowed so the port event is not disturbed.
    ''' </summary>
    Private Sub oSerie_ParameterChange() Handles oSerie.ParameterChange
        Try
            Me.ResetCommCounter()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "   Administración de la memoria"
    'Variable para detectar las llamadas redundantes
    Private disposed As Boolean = False

    'Implementar IDisposable
    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposed flag makes repeated calls harmless, and the port is released only on the
    ''' explicit path where disposing is True, not from a finalizer.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If oSerie Is Nothing = False Then oSerie.Dispose() 'Liberamos el puerto de comunicaciones
            End If
            Me.disposed = True
        End If
    End Sub
#End Region
#End Region
End Class

''' <summary>
''' Four counters of send outcomes; EnviarPaquete adds one to Enviados per serial attempt and
''' exactly one of the other three per attempt.
''' </summary>
Public Class CommStatistics
    ''' <summary>
    ''' Produces one line per counter, each ending with Environment.NewLine.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Dim constring As New StringBuilder("")
        With constring
            .AppendFormat("Enviados: {0}{1}", Me.Enviados.ToString(), Environment.NewLine)
            .AppendFormat("Respuestas válidas: {0}{1}", Me.RtasValidas.ToString(), Environment.NewLine)
            .AppendFormat("Respuestas inválidas: {0}{1}", Me.RtaInvalidas.ToString(), Environment.NewLine)
            .AppendFormat("Sin respuesta: {0}{1}", Me.SinRta.ToString(), Environment.NewLine)
        End With
        Return constring.ToString()
    End Function
    'Propiedades
    Public Event ValueChange()

    Private m_Enviados As Int64
    Public Property Enviados() As Int64
        Get
            Return m_Enviados
        End Get
        Set(ByVal Value As Int64)
            m_Enviados = Value
            RaiseEvent ValueChange()
        End Set
    End Property
    Private m_RtasValidas As Int64
    Public Property RtasValidas() As Int64
        Get
            Return Me.m_RtasValidas
        End Get
        Set(ByVal Value As Int64)
            m_RtasValidas = Value
            RaiseEvent ValueChange()
        End Set
    End Property
    Private m_RtaInvalidas As Int64
    Public Property RtaInvalidas() As Int64
        Get
            Return Me.m_RtaInvalidas
        End Get
        Set(ByVal Value As Int64)
            m_RtaInvalidas = Value
            RaiseEvent ValueChange()
        End Set
    End Property
    Private m_SinRta As Int64
    Public Property SinRta() As Int64
        Get
            Return Me.m_SinRta
        End Get
        Set(ByVal Value As Int64)
            Me.m_SinRta = Value
            RaiseEvent ValueChange()
        End Set
    End Property
    ''' <summary>
    ''' Friend, so only code in this assembly creates instances; all counters start at zero.
    ''' </summary>
    Friend Sub New(ByVal cantidadEnviados As Int64)
    End Sub
End Class

''' <summary>
''' Plain snapshot of connection values as display text, filled by Comunicador.CurrentCommSettings.
''' </summary>
Public Class CommSettings
    ''' <summary>
    ''' Calls ToString on each field, so every string property must not be Nothing when this runs;
    ''' the defaults are empty strings.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim constring As New StringBuilder("")
        With constring
            .AppendFormat("Serial: {0}{1}", Me.m_EsSerial.ToString(), Environment.NewLine)
            .AppendFormat("Puerto COMM: {0}{1}", Me.m_PuertoCOMM.ToString(), Environment.NewLine)
            .AppendFormat("Baud Rate: {0}{1}", Me.m_BaudRate.ToString(), Environment.NewLine)
            .AppendFormat("Telefono: {0}{1}", Me.m_Telefono.ToString(), Environment.NewLine)
            .AppendFormat("Puerto Socket: {0}{1}", Me.m_PuertoSocket.ToString(), Environment.NewLine)
            .AppendFormat("Direccion IP: {0}{1}", Me.m_DireccionIP.ToString(), Environment.NewLine)
            .AppendFormat("Reintentos: {0}{1}", Me.m_Reintentos.ToString(), Environment.NewLine)
            .AppendFormat("Espera (seg): {0}{1}", Me.m_SegEspera.ToString(), Environment.NewLine)
        End With
        Return constring.ToString()
    End Function
    ''' <summary>
    ''' Both numeric fields start at 0 until CurrentCommSettings copies the communicator's retries
    ''' and wait into them.
    ''' </summary>
    Private m_Reintentos As Integer = 0
    Public Property Reintentos() As Integer
        Get
            Return m_Reintentos
        End Get
        Set(ByVal Value As Integer)
            m_Reintentos = Value
        End Set
    End Property

    Private m_SegEspera As Integer = 0
    Public Property SegEspera() As Integer
        Get
            Return m_SegEspera
        End Get
        Set(ByVal Value As Integer)
            m_SegEspera = Value
        End Set
    End Property


    Private m_Telefono As String = ""
    Public Property Telefono() As String
        Get
            Return m_Telefono
        End Get
        Set(ByVal Value As String)
            m_Telefono = Value
        End Set
    End Property
    Private m_BaudRate As String = ""
    Public Property BaudRate() As String
        Get
            Return m_BaudRate
        End Get
        Set(ByVal Value As String)
            m_BaudRate = Value
        End Set
    End Property
    Private m_DireccionIP As String = ""
    Public Property DireccionIP() As String
        Get
            Return m_DireccionIP
        End Get
        Set(ByVal Value As String)
            m_DireccionIP = Value
        End Set
    End Property
    Private m_PuertoSocket As String = ""
    Public Property SocketPort() As String
        Get
            Return m_PuertoSocket
        End Get
        Set(ByVal Value As String)
            m_PuertoSocket = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, matching the communicator's default serial link.
    ''' </summary>
    Private m_EsSerial As Boolean = True
    Public Property EsSerial() As Boolean
        Get
            Return m_EsSerial
        End Get
        Set(ByVal Value As Boolean)
            m_EsSerial = Value
        End Set
    End Property
    Private m_PuertoCOMM As String = ""
    Public Property CommPort() As String
        Get
            Return m_PuertoCOMM
        End Get
        Set(ByVal Value As String)
            m_PuertoCOMM = Value
        End Set
    End Property
    Public Sub New()
    End Sub
End Class

' Replacement for the outside library Solnetra.Comm (serial port base classes), written from
' its callers. The port is the file named like the port less its colon (COM3: opens COM3 in the
' current folder): a link to a serial device or to a pty. A FileStream writes it and a reader
' thread polls its descriptor, since Mono's System.IO.Ports cannot open a pty.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Namespace Solnetra.Comm

    Public Class CommBase
        Implements IDisposable

        Public Enum Parity
            none
        End Enum
        Public Enum StopBits
            one
        End Enum
        Public Enum Handshake
            none
        End Enum
        Public Enum ModemStatus
            none
        End Enum

        Private Structure PollFd
            Public fd As Integer
            Public events As Short
            Public revents As Short
        End Structure

        <DllImport("libc")>
        Private Shared Function poll(ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
        End Function

        Private m_Puerto As FileStream
        Private m_Lector As Thread
        Private m_Online As Boolean

        Protected ReadOnly Property Online() As Boolean
            Get
                Return m_Online
            End Get
        End Property

        ''' <summary>
        ''' Abre el puerto con los valores de CommSettings. False cuando no se puede abrir.
        ''' </summary>
        Public Function Open() As Boolean
            Dim s As CommBaseSettings = CommSettings()
            Try
                m_Puerto = New FileStream(s.port.TrimEnd(":"c), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Catch ex As Exception
                Return False
            End Try
            m_Online = True
            m_Lector = New Thread(AddressOf Leer)
            m_Lector.IsBackground = True
            m_Lector.Start()
            Return True
        End Function

        Public Sub Close()
            If m_Puerto Is Nothing Then Return
            m_Online = False
            If Not Thread.CurrentThread Is m_Lector Then m_Lector.Join()
            m_Puerto.Close()
            m_Puerto = Nothing
        End Sub

        Public Sub Send(ByVal s As String)
            Dim datos As Byte() = Encoding.ASCII.GetBytes(s)
            m_Puerto.Write(datos, 0, datos.Length)
            m_Puerto.Flush()
            OnTxDone()
        End Sub

        ''' <summary>
        ''' Espera cada byte a lo sumo 100 ms, para ver el cierre del puerto. Un error de lectura
        ''' deja el puerto fuera de línea.
        ''' </summary>
        Private Sub Leer()
            Dim fd As New PollFd
            fd.fd = m_Puerto.SafeFileHandle.DangerousGetHandle().ToInt32()
            fd.events = 1 'POLLIN
            Dim b(0) As Byte
            Try
                While m_Online
                    If poll(fd, 1, 100) > 0 AndAlso m_Puerto.Read(b, 0, 1) = 1 Then OnRxChar(b(0))
                End While
            Catch ex As Exception
                m_Online = False
                OnRxException(ex)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Protected Overridable Function CommSettings() As CommBaseSettings
            Return New CommBaseSettings
        End Function

        Protected Overridable Sub OnRxChar(ByVal ch As Byte)
        End Sub

        Protected Overridable Sub OnBreak()
        End Sub

        Protected Overridable Sub OnRxException(ByVal e As Exception)
        End Sub

        Protected Overridable Sub OnStatusChange(ByVal mask As ModemStatus, ByVal state As ModemStatus)
        End Sub

        Protected Overridable Sub OnTxDone()
        End Sub
    End Class

    Public Class CommBaseSettings
        Public port As String = "COM1:"
        Public autoReopen As Boolean
        ' Kept for the caller: the file has no framing to set.
        Public dataBits As Integer = 8
        Public parity As CommBase.Parity
        Public stopBits As CommBase.StopBits

        Public Sub SetStandard(ByVal port As String, ByVal baudRate As Integer, ByVal handshake As CommBase.Handshake)
            Me.port = port
        End Sub
    End Class

    Public Class ModBusAsciiSettings
        Inherits CommBaseSettings
        Public rxTerminator As String
        Public cantBytesrxTerminator As Integer
        Public InicioPaquete As String
        Public rxStringBufferSize As Integer
    End Class

    ''' <summary>
    ''' Arma cada línea desde InicioPaquete hasta rxTerminator y la entrega a OnRxLine con el
    ''' terminador.
    ''' </summary>
    Public Class ModBusAscii
        Inherits CommBase

        Private m_Settings As ModBusAsciiSettings
        Private m_Linea As New StringBuilder

        Public Sub Setup(ByVal settings As ModBusAsciiSettings)
            m_Settings = settings
        End Sub

        Protected Overrides Sub OnRxChar(ByVal ch As Byte)
            Dim c As Char = Convert.ToChar(ch)
            If c = m_Settings.InicioPaquete Then m_Linea.Length = 0
            If m_Linea.Length = 0 AndAlso c <> m_Settings.InicioPaquete Then Return
            m_Linea.Append(c)
            Dim linea As String = m_Linea.ToString()
            If linea.EndsWith(m_Settings.rxTerminator.Substring(0, m_Settings.cantBytesrxTerminator)) Then
                m_Linea.Length = 0
                OnRxLine(linea)
            ElseIf linea.Length >= m_Settings.rxStringBufferSize Then
                m_Linea.Length = 0
            End If
        End Sub

        Protected Overridable Sub OnRxLine(ByVal s As String)
        End Sub
    End Class

End Namespace

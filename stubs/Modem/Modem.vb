' Stand-in for the modem (the device), which is not rebuilt: it opens its end of a serial line
' (the file named by its argument, "modem" by default), keeps 16-bit holding registers in
' memory, zero at start, and answers read holding registers (03), preset single (06) and
' multiple (10) registers, enter (81) and leave (84) configuration mode. A frame with a bad LRC
' gets no answer.
Imports System.Text
Imports System.Threading
Imports Solnetra.Comm
Imports Solnetra.ModbusHelper

Public Module Modem
    Public Sub Main(ByVal args As String())
        Dim equipo As New Equipo(If(args.Length > 0, args(0), "modem"))
        If Not equipo.Open() Then
            Console.Error.WriteLine("No se puede abrir el puerto " & equipo.Puerto)
            Environment.Exit(1)
        End If
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

Public Class Equipo
    Inherits ModBusAscii

    Public ReadOnly Puerto As String
    Private m_Registros(65535) As Integer

    Public Sub New(ByVal puerto As String)
        Me.Puerto = puerto
    End Sub

    Protected Overrides Function CommSettings() As CommBaseSettings
        Dim s As New ModBusAsciiSettings
        s.SetStandard(Puerto, 19200, Handshake.none)
        s.rxTerminator = vbCrLf
        s.cantBytesrxTerminator = 2
        s.InicioPaquete = ":"
        s.rxStringBufferSize = 1024
        Setup(s)
        Return s
    End Function

    Protected Overrides Sub OnRxLine(ByVal linea As String)
        Dim funcion As String = linea.Substring(3, 2)
        If Not AsciiProtocol.VerificarRespuesta(linea, funcion) Then Return
        Dim inicio As String = linea.Substring(0, 5)
        If funcion = "81" OrElse funcion = "84" Then
            Send(AsciiProtocol.FinalPaquete(inicio))
            Return
        End If
        Dim registro As Integer = Convert.ToInt32(linea.Substring(5, 4), 16)
        Dim cantidad As Integer = Convert.ToInt32(linea.Substring(9, 4), 16)
        Select Case funcion
            Case "03"
                Dim datos As New StringBuilder(inicio & (2 * cantidad).ToString("X2"))
                For i As Integer = registro To registro + cantidad - 1
                    datos.Append(m_Registros(i).ToString("X4"))
                Next
                Send(AsciiProtocol.FinalPaquete(datos.ToString()))
            Case "06"
                m_Registros(registro) = cantidad
                Send(linea)
            Case "10"
                For i As Integer = 0 To cantidad - 1
                    m_Registros(registro + i) = Convert.ToInt32(linea.Substring(15 + 4 * i, 4), 16)
                Next
                Send(AsciiProtocol.FinalPaquete(linea.Substring(0, 13)))
        End Select
    End Sub
End Class

Imports System.Threading.Tasks
Imports ConfiguradorIxnetor.Modbus
Imports Solnetra.ModbusHelper

Public Class ComunicadorTests

    Private Const PAQUETE_CEROS As String = ":010346"

    <Fact>
    Public Sub TrabajosDeConfiguracionConElEquipo()
        ' Both objects are disposed at the end of the block, so the serial link and the program's
        ' port are released before the next test needs them.
        Using linea As New LineaSerie(), com As New Comunicador()
            ' Opening the device side of the link lets the device on the modem end answer every
            ' frame the program sends through COM3.
            linea.Equipo.Open()
            com.IdentificadorEquipo = 1
            ' Port number 3 names the COM3 link that LineaSerie creates.
            com.SerialPort.Puerto = 3
            Assert.True(com.InicioModoConfiguracion())

            Dim cfg As cfgGral = com.LeerConfiguracionGeneral()
            ' A device that has never been written reports "-", the same identifier a new cfgGral
            ' holds.
            Assert.Equal("-", cfg.IdentificadorEquipo)
            ' Eighteen characters, one below the length that the setter rejects in
            ' ReglasDeCfgGral.
            cfg.IdentificadorEquipo = "Equipo Norte 12345"
            cfg.Mail = "modem@ejemplo.com"
            cfg.Gateway = 255
            cfg.ComBaud = BaudRates.BR_57600
            cfg.ModoDebug = True
            cfg.DivergenciaReloj = -180
            cfg.CantBytesMaximaXSemana = 50000
            cfg.ResetWatchDog = 600
            cfg.comID(0) = 4660
            Assert.True(com.GrabarConfiguracionGeneral(cfg, 1, 3, False, False))

            Dim leida As cfgGral = com.LeerConfiguracionGeneral()
            Assert.Equal("Equipo Norte 12345", leida.IdentificadorEquipo)
            Assert.Equal("modem@ejemplo.com", leida.Mail)
            Assert.Equal(CByte(255), leida.Gateway)
            Assert.Equal(BaudRates.BR_57600, leida.ComBaud)
            Assert.True(leida.ModoDebug)
            Assert.Equal(-180, leida.DivergenciaReloj)
            Assert.Equal(50000, leida.CantBytesMaximaXSemana)
            Assert.Equal(600, leida.ResetWatchDog)
            ' Only slot 0 was set, so the other slots are expected to read back as 65535, 65535,
            ' 65535 and 0.
            Assert.Equal(New Integer() {4660, 65535, 65535, 65535, 0}, leida.comID)

            Assert.True(com.GrabarContadorBytes(1234))
            Assert.Equal(1234, com.LeerContadorBytes(1, 3))
            ' Six requests match the six device calls so far: start, read, write, read, write
            ' counter and read counter.
            Assert.Equal(6, com.GetCurrentStatistics.Enviados)
            Assert.Equal(6, com.GetCurrentStatistics.RtasValidas)

            ' Cambiar los parámetros del puerto reinicia las estadísticas.
            Assert.True(com.FinalizarModoConfiguracion())
            ' Only the frame sent by FinalizarModoConfiguracion is counted after the reset.
            Assert.Equal(1, com.GetCurrentStatistics.Enviados)
            Assert.Contains("COM: 3", com.CurrentCommSettings.ToString())
            Assert.Contains("19200 bps", com.CurrentCommSettings.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub RespuestaErroneaSinRespuestaYPuertoQueNoAbre()
        ' The device side is not opened here, so the task below answers on the modem end itself.
        Using linea As New LineaSerie(), com As New Comunicador()
            com.SerialPort.Puerto = 3
            Dim paquete As String = AsciiProtocol.ArmarPaqueteModbus(AsciiProtocol.ModbusCommands.ReadHoldingRegisters, 1, 1, 35)

            ' Una respuesta con LRC erróneo cuenta como inválida.
            Dim equipo As Task = Task.Run(Sub()
                                              ' Reading one byte blocks until the request starts
                                              ' to arrive, so the bad reply is written only after
                                              ' the program has sent its frame.
                                              Using modem As New FileStream("modem", FileMode.Open)
                                                  modem.ReadByte()
                                                  Dim respuesta As Byte() = System.Text.Encoding.ASCII.GetBytes(":01030200010A" & vbCrLf)
                                                  modem.Write(respuesta, 0, respuesta.Length)
                                              End Using
                                          End Sub)
            ' A rejected reply gives an empty string instead of an exception.
            Assert.Equal("", com.EnviarPaquete(paquete, 1, 1))
            ' Waiting for the task ensures the reply was written before the counters are checked.
            equipo.Wait()
            Assert.Equal(1, com.GetCurrentStatistics.RtaInvalidas)

            ' Nothing answers on the modem end now, so the request ends with no response.
            Assert.Equal("", com.EnviarPaquete(paquete, 1, 1))
            Assert.Equal(1, com.GetCurrentStatistics.SinRta)
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() com.LeerConfiguracionGeneral(1, 1))
            Assert.StartsWith("No se puede leer la configuración general", ex.Message)
            ' The failed read adds one more no-response, which makes two.
            Assert.Equal(2, com.GetCurrentStatistics.SinRta)

            ' The port is closed before the new settings, so the next send has to reopen it.
            com.SerialPort.Close()
            ' Un puerto de 10 en adelante también cambia el nombre: COM12 no existe.
            com.SerialPort.Puerto = 12
            com.SerialPort.DataBits = 7
            ex = Assert.Throws(Of Exception)(Function() com.EnviarPaquete(paquete, 1, 1))
            Assert.Equal("No se puede abrir el puerto de comunicaciones", ex.Message)
            ' The data bits value stays in the settings even though the port could not be opened.
            Assert.Equal(7, com.SerialPort.CurrentSettings.dataBits)
        End Using
    End Sub

    <Fact>
    Public Sub ReglasDeCfgGral()
        ' A valid packet is the header followed by 140 digits.
        Dim cfg As New cfgGral(PAQUETE_CEROS & New String("0"c, 140))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() cfg.IdentificadorEquipo = New String("x"c, 19))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() cfg.Mail = New String("x"c, 31))
        Assert.Equal("-", New cfgGral().IdentificadorEquipo)
        ' Two digits after the header are too short, and the parse error is wrapped as the inner
        ' exception.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New cfgGral(PAQUETE_CEROS & "00"))
        Assert.Equal("Error leyendo el paquete recibido de Configuración General", ex.Message)
        Assert.NotNull(ex.InnerException)
    End Sub
End Class

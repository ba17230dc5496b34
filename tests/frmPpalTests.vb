Imports ConfiguradorIxnetor.Modbus

Public Class frmPpalTests

    <Fact>
    Public Sub LeerConfiguracionMuestraElCfgGralLeido()
        ' The program's serial port is opened through ap.Comunicador, while the modem end is
        ' served by linea.Equipo.
        Using linea As New LineaSerie(), ap As New Application
            linea.Equipo.Open()
            ap.StartApplication()
            Dim pr As New frmPpal
            pr.Aplicacion = ap
            pr.Font = ap.SystemFont
            ap.Comunicador.SerialPort.Puerto = 3
            Dim cfg As New cfgGral(":010346" & New String("0"c, 140))
            cfg.IdentificadorEquipo = "Equipo Sur"
            ' The configuration is written to the device first, so the button read below returns
            ' it.
            Assert.True(ap.Comunicador.GrabarConfiguracionGeneral(cfg))

            pr.Show()
            ' The click reads the configuration from the device and shows it in the property grid.
            pr.btnLeer.PerformClick()
            Assert.Equal("Equipo Sur", CType(pr.pgConfiguracion.SelectedObject, cfgGral).IdentificadorEquipo)
            pr.Close()
            ' Disposing the application before the end of the block lets the test check that the
            ' port was closed.
            ap.Dispose()
            Assert.False(ap.Comunicador.SerialPort.IsOpen)
        End Using
    End Sub
End Class

''' <summary>
''' Exercises Application through separate instances, so anything a check relies on must survive in
''' files: user configuration saved by one instance and loaded by another, per-type defaults for
''' missing keys, EndApp storing the port and speed and removing old logs, a CommIdent setting that
''' is not numeric, exception logging, and age-based log cleanup. All the files sit in the
''' application base directory that Log builds paths for. Because later tests depend on these files,
''' each test writes or ages its own files before checking them. The last test compares
''' DiferenciaFechas in both modules for the same pair of dates.
''' </summary>
Public Class ApplicationTests

    Private Shared Function Log(ByVal nombre As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nombre)
    End Function

    <Fact>
    Public Sub ConfiguracionDeUsuarioSeConservaEntreEjecuciones()
        ' Compared by value at the end. Font.Equals compares family, size, style and unit, not the
        ' object reference.
        Dim fuente As New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)
        ' The first instance saves and is disposed. The second instance sees the values only
        ' through SaveUserConfiguration and LoadUserConfiguration.
        Using ap As New Application
            ap.SaveInUserConfiguration("PRUEBA", "Numero", 2.5)
            ap.SaveInUserConfiguration("PRUEBA", "Fecha", #3/4/2025#)
            ap.SaveInUserConfiguration("PRUEBA", "Texto", "hola")
            ap.SaveInUserConfiguration("PRUEBA", "Logico", True)
            ap.SaveFontInUserConfiguration("PRUEBA", "Font", fuente)
            ap.SaveUserConfiguration()
        End Using
        Using ap As New Application
            ap.LoadUserConfiguration()
            Assert.Equal(2.5, ap.GetUserConfigurationDouble("PRUEBA", "Numero"))
            Assert.Equal(#3/4/2025#, ap.GetUserConfigurationDate("PRUEBA", "Fecha"))
            Assert.Equal("hola", ap.GetUserConfigurationString("PRUEBA", "Texto"))
            Assert.True(ap.GetUserConfigurationBoolean("PRUEBA", "Logico"))
            Assert.Equal(fuente, ap.GetUserConfigurationFont("PRUEBA", "Font", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ClaveFaltanteSegunElTipo()
        Using ap As New Application
            ' A missing key behaves differently for each type. Double with default 3 returns 3,
            ' and the next line shows a row with 3 now exists. String throws. Date throws even
            ' with a default. Boolean returns its default True, yet no row is created.
            Assert.Equal(3.0, ap.GetUserConfigurationDouble("PRUEBA", "Falta", 3))
            Assert.Equal(3.0, ap.GetUserConfigurationRow("PRUEBA", "Falta").NumericValue)
            Assert.Throws(Of IndexOutOfRangeException)(Function() ap.GetUserConfigurationString("PRUEBA", "Otra"))
            Assert.Throws(Of IndexOutOfRangeException)(Function() ap.GetUserConfigurationDate("PRUEBA", "Otra", Date.MinValue))
            Assert.True(ap.GetUserConfigurationBoolean("PRUEBA", "Otra", True))
            Assert.Null(ap.GetUserConfigurationRow("PRUEBA", "Otra"))
        End Using
    End Sub

    <Fact>
    Public Sub EndAppGuardaPuertoYVelocidadYCierraElLog()
        ' An empty exception log dated 20 days back, which EndApp is expected to delete (checked
        ' below).
        File.WriteAllText(Log("ExceptionLog.log"), "")
        File.SetLastWriteTime(Log("ExceptionLog.log"), Date.Now.AddDays(-20))
        Using ap As New Application
            ' Only the port is changed. The 19200 checked later is the speed the port started
            ' with.
            ap.Comunicador.SerialPort.Puerto = 4
            ap.EndApp(Nothing, EventArgs.Empty)
        End Using
        Assert.False(File.Exists(Log("ExceptionLog.log")))
        Using ap As New Application
            ap.LoadUserConfiguration()
            Assert.Equal(4.0, ap.GetUserConfigurationRow("COMM", "PUERTO").NumericValue)
            Assert.Equal(19200.0, ap.GetUserConfigurationRow("COMM", "VELOCIDAD").NumericValue)
        End Using
        Assert.EndsWith("Finalizacion de aplicación" & Environment.NewLine, File.ReadAllText(Log("PegasusUser.log")))
    End Sub

    <Fact>
    Public Sub IdentificadorNoNumericoDejaElPuertoConfigurado()
        ' Un dominio aparte lee la configuración con CommIdent no numérico.
        Dim ajustes As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = Log("CommIdentNoNumerico.config")}
        ' Copies the test configuration, turning every value="1" into value="x". The expected
        ' result "0 3" means identifier 0 and the port still at 3.
        File.WriteAllText(ajustes.ConfigurationFile, File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile).Replace("value=""1""", "value=""x"""))
        ' A separate domain applies the altered configuration file only there. The result comes
        ' back as a string through SetData and GetData.
        Dim dominio As AppDomain = AppDomain.CreateDomain("CommIdentNoNumerico", Nothing, ajustes)
        dominio.DoCallBack(AddressOf LeerComunicador)
        Assert.Equal("0 3", dominio.GetData("Comunicador"))
        AppDomain.Unload(dominio)
    End Sub

    Private Shared Sub LeerComunicador()
        Using ap As New Application
            AppDomain.CurrentDomain.SetData("Comunicador", ap.Comunicador.IdentificadorEquipo & " " & ap.Comunicador.SerialPort.Puerto)
        End Using
    End Sub

    <Fact>
    Public Sub ErroresQuedanRegistrados()
        Using ap As New Application
            ' Three nested exceptions; the checks below expect each inner message under its own
            ' heading.
            ap.WriteExceptionInformationToFile(New Exception("externa", New Exception("media", New Exception("interna"))))
            Try
                Throw New InvalidOperationException("sin manejar")
            Catch ex As Exception
                ap.UnhandledException(Nothing, New UnhandledExceptionEventArgs(ex, False))
            End Try
        End Using
        Dim registro As String = File.ReadAllText(Log("ExceptionLog.log"))
        Assert.Contains("Main Exception Information: externa", registro)
        Assert.Contains("Inner Exception Information:" & Environment.NewLine & " media", registro)
        Assert.Contains("Inner Exception Information:" & Environment.NewLine & " interna", registro)
        Assert.Contains("Descripcion: sin manejar", registro)
    End Sub

    <Fact>
    Public Sub LimpiezaDeLogsSegunAntiguedad()
        Using ap As New Application
            ComprobarLimpieza("PegasusUser.log", 15, AddressOf ap.ClearUserLog)
            ComprobarLimpieza("ExceptionLog.log", 20, AddressOf ap.ClearErrorLog)
        End Using
    End Sub

    Private Shared Sub ComprobarLimpieza(ByVal nombre As String, ByVal dias As Integer, ByVal limpiar As Action)
        File.WriteAllText(Log(nombre), "")
        ' A file dated 1 - dias days back must survive; e.g. with 15 days, a file 14 days old is
        ' kept, and at exactly 15 days it is deleted.
        File.SetLastWriteTime(Log(nombre), Date.Now.AddDays(1 - dias))
        limpiar()
        Assert.True(File.Exists(Log(nombre)))
        File.SetLastWriteTime(Log(nombre), Date.Now.AddDays(-dias))
        limpiar()
        Assert.False(File.Exists(Log(nombre)))
    End Sub

    <Fact>
    Public Sub DiferenciaFechasEnAmbosModulos()
        Dim fin As New Date(2026, 1, 1)
        ' Start is 45 days after end. Mes gives 45/30 = 1.5. Reversing the arguments gives
        ' negatives: -45*24 = -1080 hours and -45*86400 = -3888000 seconds.
        Dim inicio As Date = fin.AddDays(45)
        Assert.Equal(1.5, modConfiguradorIxnetor.DiferenciaFechas(modConfiguradorIxnetor.IntervalosFechas.Mes, inicio, fin))
        Assert.Equal(-1080.0, modConfiguradorIxnetor.DiferenciaFechas(modConfiguradorIxnetor.IntervalosFechas.Hora, fin, inicio))
        Assert.Equal(1.5, Modbus.CommonFunctions.DiferenciaFechas(Modbus.CommonFunctions.IntervalosFechas.Mes, inicio, fin))
        Assert.Equal(-3888000.0, Modbus.CommonFunctions.DiferenciaFechas(Modbus.CommonFunctions.IntervalosFechas.Segundos, fin, inicio))
    End Sub
End Class

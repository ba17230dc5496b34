''' <summary>
''' Runs the configurator as a single instance and provides a helper for the difference between two
''' dates. Main counts running processes with this name. When it finds exactly one, it starts the
''' Application object, gives it and its system font to the main form, saves that font to the user
''' configuration and runs the form. Otherwise it warns the user and exits. DiferenciaFechas turns
''' the span between two dates into the chosen unit.
''' </summary>
Module modConfiguradorIxnetor
    Enum IntervalosFechas
         Año
         Mes
         Dia
         Hora
         Minutos
         Segundos
         Milisegundos
         Ticks
    End Enum

    <STAThread()>
    Public Sub Main()
        Dim procesos() As Process = Process.GetProcessesByName("ConfiguradorIxnetor")
        ' A second launch finds two matching processes and shows the warning instead.
        If procesos.Length = 1 Then
            System.Windows.Forms.Application.EnableVisualStyles()
            System.Windows.Forms.Application.DoEvents()
            Dim AP As New Application
            Dim Pr As frmPpal
            AP.StartApplication()
            Pr = New frmPpal
            Pr.Aplicacion = AP
            Pr.Font = AP.SystemFont
            AP.SaveFontInUserConfiguration(AP.AppName, "Font", Pr.Font)
            System.Windows.Forms.Application.Run(Pr)
        Else
            MessageBox.Show("La aplicacion ya se encuentra abiera. ", "AS3007", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            System.Windows.Forms.Application.Exit()
        End If
    End Sub

    Public Function DiferenciaFechas(ByVal Intervalo As IntervalosFechas, ByVal FechaInicio As Date, ByVal FechaFinal As Date) As Double
        Dim Resultado As Double = 0
        Try
            ' Start minus end, so an earlier start gives a negative result, e.g. a start one day
            ' before the end yields -1 for Dia.
            Dim Tiempos As New TimeSpan(FechaInicio.Ticks - FechaFinal.Ticks)

            Select Case Intervalo
                Case IntervalosFechas.Año
                    ' Years use a fixed 365 days, so leap years are not counted.
                    Resultado = Tiempos.TotalDays / 365
                Case IntervalosFechas.Dia
                    Resultado = Tiempos.TotalDays
                Case IntervalosFechas.Hora
                    Resultado = Tiempos.TotalHours
                Case IntervalosFechas.Mes
                    ' Months use a fixed 30 days, e.g. 60 days gives exactly 2.
                    Resultado = Tiempos.TotalDays / 30
                Case IntervalosFechas.Milisegundos
                    Resultado = Tiempos.TotalMilliseconds
                Case IntervalosFechas.Minutos
                    Resultado = Tiempos.TotalMinutes
                Case IntervalosFechas.Segundos
                    Resultado = Tiempos.TotalSeconds
                Case IntervalosFechas.Ticks
                    Resultado = Convert.ToDouble(Tiempos.Ticks)
            End Select
        Catch ex As Exception
            ' NaN tells callers the calculation failed, instead of throwing.
            Resultado = Double.NaN
        End Try
        Return Resultado
    End Function
End Module

Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Línea serie de prueba: socat une COM3, el puerto del programa, con modem, donde el equipo
''' sustituto atiende cuando la prueba lo abre.
''' </summary>
Public Class LineaSerie
    Implements IDisposable

    Public ReadOnly Equipo As New Equipo("modem")
    Private ReadOnly m_Socat As Process

    Public Sub New()
        ' Process.Kill no deja que socat borre sus enlaces: se borran antes de empezar.
        File.Delete("COM3")
        File.Delete("modem")
        m_Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM3 pty,raw,echo=0,link=modem") With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            If File.Exists("COM3") AndAlso File.Exists("modem") Then Return
            Thread.Sleep(50)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Equipo.Close()
        m_Socat.Kill()
        m_Socat.WaitForExit()
    End Sub
End Class

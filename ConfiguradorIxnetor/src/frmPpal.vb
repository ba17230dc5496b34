Imports ConfiguradorIxnetor.Modbus

''' <summary>
''' Ventana principal. Cada control hace una sola llamada a Aplicacion.Comunicador, y lo que esas
''' llamadas lanzan llega a Application.GeneralError.
''' </summary>
Public Class frmPpal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Must be set before the form loads. frmPpal_Load and every click handler go through
    ''' Aplicacion.Comunicador, so Nothing here throws NullReferenceException.
    ''' </summary>
    Public Property Aplicacion As Application

    ''' <summary>
    ''' The upper limit of 255 matches the CByte conversion in btnIniciar_Click, so any value the
    ''' control allows fits in a byte.
    ''' </summary>
    Friend WithEvents nudPuerto As New NumericUpDown With {.Name = "nudPuerto", .Location = New Point(80, 12), .Size = New Size(60, 20), .Maximum = 255}
    ''' <summary>
    ''' DropDownList limits the text to the BaudRates names added in frmPpal_Load, which are the
    ''' strings Enum.Parse in btnIniciar_Click accepts.
    ''' </summary>
    Friend WithEvents cboVelocidad As New ComboBox With {.Name = "cboVelocidad", .Location = New Point(230, 12), .Size = New Size(110, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnIniciar As New Button With {.Name = "btnIniciar", .Text = "Iniciar configuración", .Location = New Point(12, 44), .Size = New Size(160, 25)}
    Friend WithEvents btnFinalizar As New Button With {.Name = "btnFinalizar", .Text = "Finalizar configuración", .Location = New Point(180, 44), .Size = New Size(160, 25)}
    Friend WithEvents btnLeer As New Button With {.Name = "btnLeer", .Text = "Leer configuración", .Location = New Point(12, 76), .Size = New Size(160, 25)}
    Friend WithEvents btnGrabar As New Button With {.Name = "btnGrabar", .Text = "Grabar configuración", .Location = New Point(180, 76), .Size = New Size(160, 25)}
    Friend WithEvents pgConfiguracion As New PropertyGrid With {.Name = "pgConfiguracion", .Location = New Point(12, 108), .Size = New Size(328, 260), .ToolbarVisible = False}
    Friend WithEvents btnLeerContador As New Button With {.Name = "btnLeerContador", .Text = "Leer contador", .Location = New Point(12, 376), .Size = New Size(110, 25)}
    ''' <summary>
    ''' btnGrabarContador_Click converts this text with CInt, so text that is not a number throws
    ''' there.
    ''' </summary>
    Friend WithEvents txtContador As New TextBox With {.Name = "txtContador", .Location = New Point(130, 379), .Size = New Size(92, 20), .Text = "0"}
    Friend WithEvents btnGrabarContador As New Button With {.Name = "btnGrabarContador", .Text = "Grabar contador", .Location = New Point(230, 376), .Size = New Size(110, 25)}
    Friend WithEvents txtComunicacion As New TextBox With {.Name = "txtComunicacion", .Location = New Point(352, 12), .Size = New Size(220, 389), .Multiline = True, .ReadOnly = True}
    Friend WithEvents lblEstado As New ToolStripStatusLabel With {.Name = "lblEstado"}

    Public Sub New()
        Dim stsEstado As New StatusStrip
        stsEstado.Items.Add(lblEstado)
        Me.Text = "Configurador Ixnetor"
        Me.ClientSize = New Size(584, 436)
        Me.Controls.AddRange(New Control() {New Label With {.Text = "Puerto", .Location = New Point(12, 15), .AutoSize = True}, nudPuerto, _
                                            New Label With {.Text = "Velocidad", .Location = New Point(160, 15), .AutoSize = True}, cboVelocidad, _
                                            btnIniciar, btnFinalizar, btnLeer, btnGrabar, pgConfiguracion, btnLeerContador, txtContador, btnGrabarContador, _
                                            txtComunicacion, stsEstado})
    End Sub

    ''' <summary>
    ''' Load runs after the constructor, so Aplicacion has to be assigned between New and showing
    ''' the form.
    ''' </summary>
    Private Sub frmPpal_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        With Aplicacion.Comunicador
            nudPuerto.Value = .SerialPort.Puerto
            cboVelocidad.Items.AddRange([Enum].GetNames(GetType(BaudRates)))
            ' The item name is rebuilt from the speed, e.g. 19200 gives "BR_19200".
            cboVelocidad.SelectedItem = "BR_" & .SerialPort.Velocidad.ToString()
            ' From here on, every ValueChange from the statistics rewrites the communication box.
            AddHandler .GetCurrentStatistics.ValueChange, AddressOf MostrarComunicacion
        End With
        ' Fills the box right away instead of waiting for the first ValueChange.
        MostrarComunicacion()
    End Sub

    ''' <summary>
    ''' Replaces the whole text on each call: the settings text, then a new line, then the
    ''' statistics text.
    ''' </summary>
    Private Sub MostrarComunicacion()
        With Aplicacion.Comunicador
            txtComunicacion.Text = .CurrentCommSettings.ToString() & Environment.NewLine & .GetCurrentStatistics.ToString()
        End With
    End Sub

    ''' <summary>
    ''' Only reports the Boolean result. If the call throws, this method never runs, and the label
    ''' keeps its previous text.
    ''' </summary>
    Private Sub MostrarResultado(ByVal boton As Button, ByVal resultado As Boolean)
        lblEstado.Text = String.Format("{0}: {1}", boton.Text, If(resultado, "correcto", "sin respuesta válida"))
    End Sub

    Private Sub btnIniciar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnIniciar.Click
        ' The selected name is parsed back to a BaudRates value and the port number is converted
        ' to a byte; the speed is passed before the port.
        MostrarResultado(btnIniciar, Aplicacion.Comunicador.InicioModoConfiguracion(CType([Enum].Parse(GetType(BaudRates), cboVelocidad.Text), BaudRates), CByte(nudPuerto.Value)))
    End Sub

    Private Sub btnFinalizar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFinalizar.Click
        MostrarResultado(btnFinalizar, Aplicacion.Comunicador.FinalizarModoConfiguracion())
    End Sub

    Private Sub btnLeer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLeer.Click
        ' Edits made in the grid change this same object, which btnGrabar_Click later casts to
        ' cfgGral and sends.
        pgConfiguracion.SelectedObject = Aplicacion.Comunicador.LeerConfiguracionGeneral()
    End Sub

    Private Sub btnGrabar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGrabar.Click
        ' If Leer was not pressed first, SelectedObject is Nothing, and Nothing is what gets
        ' passed.
        MostrarResultado(btnGrabar, Aplicacion.Comunicador.GrabarConfiguracionGeneral(CType(pgConfiguracion.SelectedObject, cfgGral)))
    End Sub

    Private Sub btnLeerContador_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLeerContador.Click
        With Aplicacion.Comunicador
            ' Uses the communicator's own wait time and retry count.
            txtContador.Text = .LeerContadorBytes(.EsperaSegundos, .Reintentos).ToString()
        End With
    End Sub

    Private Sub btnGrabarContador_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGrabarContador.Click
        MostrarResultado(btnGrabarContador, Aplicacion.Comunicador.GrabarContadorBytes(CInt(txtContador.Text)))
    End Sub
End Class

' Provides the application-wide services of a Windows Forms program: global error handlers,
' plain-text exception and user logs in the application base directory, a per-user settings
' dataset kept as XML in isolated storage, and a serial-port communicator built on first use.
' StartApplication hooks the exit and error events and then loads the settings. EndApp runs on
' exit: it writes the port back into the settings, saves them, logs the close and trims old logs.
' The typed getters and setters all go through GetUserConfigurationRow, which finds rows by owner
' and property name and can add them. Settings changed in memory reach storage only when
' SaveUserConfiguration runs.
Option Strict On
Option Explicit On 

Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Text
Imports System.Windows.Forms
Imports ConfiguradorIxnetor.Modbus

''' <summary>
''' Owns the communicator it creates, so disposing this object also disposes that communicator.
''' </summary>
Public Class Application
    Implements IDisposable

    ''' <summary>
    ''' Friendly name of the current domain, used by AppName when the APPNAME setting is absent or
    ''' empty.
    ''' </summary>
    Private c_AppName As String = System.AppDomain.CurrentDomain.FriendlyName
    ''' <summary>
    ''' Cache for AppName, filled on its first read.
    ''' </summary>
    Protected _ApplicationName As String = String.Empty
    ''' <summary>
    ''' Typed dataset of Information rows keyed by owner and property name. LoadUserConfiguration
    ''' fills it and SaveUserConfiguration writes it out.
    ''' </summary>
    Protected UserConfig As New UserConfiguration()
    'Font de mensajes de sistema.
    Protected _SystemFont As Font = Nothing
    ''' <summary>
    ''' Removing StartupPath and the leading separator from ExecutablePath leaves the file name. For
    ''' example, C:\App\Tool.exe becomes Tool.exe.cfg. The file lives in per-user isolated storage,
    ''' not beside the executable.
    ''' </summary>
    Protected ConfigurationFile As String = String.Format("{0}.cfg", System.Windows.Forms.Application.ExecutablePath.Replace(System.Windows.Forms.Application.StartupPath, "").TrimStart(Path.DirectorySeparatorChar))
    ''' <summary>
    ''' Lets Dispose(Boolean) release resources only once, however many times it is called.
    ''' </summary>
    Private disposed As Boolean = False

#Region "Metodos"
    ''' <summary>
    ''' Manejador general de errores del Sistema.
    ''' </summary>
    Public Sub GeneralError(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        ' The record is written before the modal dialog appears, so it exists even while the
        ' dialog blocks the UI thread.
        WriteExceptionInformationToFile(e.Exception)
        Dim oMensaje As New StringBuilder("")
        With oMensaje
            .AppendFormat("La aplicación ha generado un error. {0} La información del mismo ha sido almacenada.", Environment.NewLine)
            .AppendFormat("[{0}]", e.Exception.Message)
        End With
        MessageBox.Show(oMensaje.ToString, Me.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub 'General_Error

    ''' <summary>
    ''' Only logs and never shows a dialog. The text is wrapped in a new Exception that is never
    ''' thrown, so its StackTrace is Nothing: the written record carries the details inside its
    ''' message and takes the "No additional StackTrace" branch.
    ''' </summary>
    Public Sub UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim oMensaje As New StringBuilder("")
        If TypeOf (e.ExceptionObject) Is Exception Then
            ' Thread aborts are ignored and nothing is logged for them.
            If TypeOf (e.ExceptionObject) Is System.Threading.ThreadAbortException Then
                Return
            End If
            Dim unaException As Exception = CType(e.ExceptionObject, Exception)
            With oMensaje
                .AppendFormat("Tipo: {0}{1}", e.ExceptionObject.GetType().ToString(), System.Environment.NewLine)
                .AppendFormat("Descripcion: {0}{1}", unaException.Message, System.Environment.NewLine)
                If unaException.StackTrace.Length > 0 Then
                    .AppendFormat("StackTrace: {0}{1}", unaException.StackTrace, System.Environment.NewLine)
                Else
                    .AppendFormat("StackTrace: ---- {0}", System.Environment.NewLine)
                End If
            End With
        Else
            ' A thrown object that does not derive from Exception is described only by its type
            ' and its ToString.
            With oMensaje
                .AppendFormat("Tipo: {0}{1}", e.ExceptionObject.GetType().ToString(), System.Environment.NewLine)
                .AppendFormat("Descripcion: {0}{1}", e.ExceptionObject.ToString(), System.Environment.NewLine)
            End With
        End If

        Dim sMensaje As String = oMensaje.ToString

        ' A logging failure is swallowed so that the handler itself never adds a second fault.
        Try
            WriteExceptionInformationToFile(New Exception(sMensaje))
        Catch eError As Exception

        End Try
    End Sub 'General_Error

    ''' <summary>
    ''' Deletes the whole user log once its creation time is at least 15 days old. Age counts from
    ''' creation, not last write, so a log that is still in use is removed too. Example: a file
    ''' created 16.2 days ago is deleted; one created 14.9 days ago is kept.
    ''' </summary>
    Public Overridable Sub ClearUserLog()
        Dim FechaActual As Date = Date.Now
        Dim DiasLibres As Double
        Dim ArchivoLog As System.IO.FileInfo = Nothing
        Dim ArchivoALimpiar As String = ""
        If System.Configuration.ConfigurationSettings.AppSettings("FileNameForUserLog") <> "" Then
            ArchivoALimpiar = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, System.Configuration.ConfigurationSettings.AppSettings("FileNameForUserLog"))
        Else
            ArchivoALimpiar = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, "PegasusUser.log")
        End If
        Try
            If ArchivoALimpiar.Length = 0 Then Return
            ArchivoLog = New FileInfo(ArchivoALimpiar)
            If ArchivoLog Is Nothing Then
                Return
            Else
                ' A creation time in the future, for example after a clock change, skips the
                ' deletion.
                If ArchivoLog.CreationTime < FechaActual Then
                    DiasLibres = FechaActual.Subtract(ArchivoLog.CreationTime).TotalDays
                    If DiasLibres >= 15 Then ArchivoLog.Delete()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same as ClearUserLog but for the exception log, with a 20-day threshold. It resolves the
    ''' file name from the same setting as WriteExceptionInformationToFile, so it trims the file
    ''' that method appends to.
    ''' </summary>
    Public Overridable Sub ClearErrorLog()
        Dim FechaActual As Date = Date.Now
        Dim DiasLibres As Double
        Dim ArchivoLog As System.IO.FileInfo = Nothing
        Dim ArchivoALimpiar As String = ""
        If System.Configuration.ConfigurationSettings.AppSettings("FileNameForExceptionLog") <> "" Then
            ArchivoALimpiar = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, System.Configuration.ConfigurationSettings.AppSettings("FileNameForExceptionLog"))
        Else
            ' Same default name as WriteExceptionInformationToFile.
            ArchivoALimpiar = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, "ExceptionLog.log")
        End If
        Try
            If ArchivoALimpiar.Length = 0 Then Return
            ArchivoLog = New FileInfo(ArchivoALimpiar)
            If ArchivoLog Is Nothing Then
                Return
            Else
                If ArchivoLog.CreationTime < FechaActual Then
                    DiasLibres = FechaActual.Subtract(ArchivoLog.CreationTime).TotalDays
                    ' Example: a file created exactly 20.0 days ago is deleted; one created 19.5
                    ' days ago is kept.
                    If DiasLibres >= 20 Then ArchivoLog.Delete()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on ApplicationExit. Port and speed go into the dataset before it is written to storage.
    ''' The closing line is logged before the logs are trimmed, so a user log old enough is deleted
    ''' along with that line. Errors are swallowed so exit is never interrupted.
    ''' </summary>
    Public Overridable Sub EndApp(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Reading Comunicador here builds the communicator if it does not exist yet, so exit
            ' always stores a COMM/PUERTO value.
            SaveInUserConfiguration("COMM", "PUERTO", Comunicador.SerialPort.Puerto)
            SaveInUserConfiguration("COMM", "VELOCIDAD", Comunicador.SerialPort.Velocidad)
            SaveUserConfiguration()
            ' The closing line is written before the trim, so it goes if the user log is old
            ' enough.
            WriteInUserLog("Finalizacion de aplicación")
            ClearUserLog()
            ClearErrorLog()
        Catch ex As Exception

        End Try
    End Sub

    Public Overridable Sub SaveUserConfiguration()
        Try
            Dim IsoStream As IsolatedStorageFileStream
            ' FileMode.Create replaces the whole previous file with the current dataset. The store
            ' is scoped to the current user and domain.
            IsoStream = New IsolatedStorageFileStream(ConfigurationFile, FileMode.Create, IsolatedStorageFile.GetUserStoreForDomain())
            UserConfig.WriteXml(IsoStream)
            IsoStream.Close()
        Catch ex As Exception

        End Try
    End Sub

    Public Overridable Sub LoadUserConfiguration()
        ' GetFileNames with the file name as its pattern matches only if that file exists. On a
        ' first run the dataset stays empty and the getters fall back to their defaults.
        If IsolatedStorageFile.GetUserStoreForDomain.GetFileNames(Me.ConfigurationFile).Length > 0 Then
            Dim IsoStream As IsolatedStorageFileStream
            IsoStream = New IsolatedStorageFileStream(Me.ConfigurationFile, FileMode.Open, IsolatedStorageFile.GetUserStoreForDomain)
            Try
                ' XML read errors are ignored, leaving whatever rows were read, and the stream is
                ' closed in Finally either way.
                UserConfig.ReadXml(IsoStream)
            Catch
            Finally
                IsoStream.Close()
            End Try
        End If
    End Sub

    Public Overridable Sub StartApplication()
        ' The handlers are attached before the settings load, so exit saving and error logging are
        ' in place from this point on.
        AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf Me.EndApp
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Me.GeneralError
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Me.UnhandledException
        LoadUserConfiguration()
    End Sub

    ''' <summary>
    ''' Resolves in this order: the APPNAME setting, then the domain friendly name. A non-empty
    ''' result is cached and never looked up again.
    ''' </summary>
    Public ReadOnly Property AppName() As String
        Get
            If _ApplicationName.Length = 0 Then
                Try
                    _ApplicationName = System.Configuration.ConfigurationSettings.AppSettings("APPNAME")
                    If _ApplicationName Is Nothing OrElse _ApplicationName.Length = 0 Then
                        _ApplicationName = c_AppName
                    End If
                Catch ex As Exception
                    _ApplicationName = c_AppName
                End Try
            End If
            Return _ApplicationName
        End Get
    End Property

    ''' <summary>
    ''' Example: "C:\App" becomes "C:\App\", and a path that already ends in a backslash is returned
    ''' unchanged.
    ''' </summary>
    Public Overridable Function GetExecutingPath() As String
        Dim sPath As String = AppDomain.CurrentDomain.BaseDirectory
        If Not sPath.EndsWith("\") Then sPath = sPath & "\"
        Return sPath
    End Function


    ''' <summary>
    ''' Imprime la información de la excepción enviada por parámetro en un archivo de texto plano.
    ''' </summary>
    Public Overridable Sub WriteExceptionInformationToFile(ByVal exception As System.Exception)
        ' Both Try levels swallow every error, so this method never throws to its callers: the
        ' error handlers and the Comunicador getter.
        Try
            Dim msg As New StringBuilder("")
            With msg
                .AppendFormat("{0}********* Exception Information Record ********* {0}", Environment.NewLine)
                .AppendFormat("{0}Date Time: {1}{0}", Environment.NewLine, Date.Now.ToString)
                .AppendFormat("{0}Main Exception Information: {1}", Environment.NewLine, exception.Message)
                If Not (exception.StackTrace Is Nothing) Then
                    .AppendFormat("{0}StackTrace Information:{0}{1}", Environment.NewLine, exception.StackTrace)
                Else
                    .AppendFormat("{0}No additional StackTrace Information.-{0}", Environment.NewLine)
                End If

                ' Walks the inner-exception chain from outermost to innermost, recording only each
                ' message and not its stack trace.
                Dim inex As Exception = exception.InnerException

                While Not (inex Is Nothing)
                    .AppendFormat("{0}Inner Exception Information:{0} {1}", Environment.NewLine, inex.Message)
                    inex = inex.InnerException
                End While
                .AppendFormat("{0}************ End Exception Record **************{0}", Environment.NewLine)
            End With
            Dim sMessage As String = msg.ToString

            Dim PathYNombre As String = ""
            If System.Configuration.ConfigurationSettings.AppSettings("FileNameForExceptionLog") <> "" Then
                PathYNombre = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, System.Configuration.ConfigurationSettings.AppSettings("FileNameForExceptionLog"))
            Else
                PathYNombre = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, "ExceptionLog.log")
            End If

            Try
                Dim exFileStream As FileStream
                ' Append creates the file if it is missing and otherwise adds the record at its
                ' end, so records build up until ClearErrorLog deletes the file.
                exFileStream = File.Open(PathYNombre, FileMode.Append, FileAccess.Write)
                Dim exSW As New StreamWriter(exFileStream)
                exSW.Write(sMessage)
                exSW.Close()
                exFileStream.Close()
            Catch errSave As Exception
            End Try
        Catch err2 As Exception
        End Try
    End Sub 'WriteExceptionInformationToFile


    ''' <summary>
    ''' Appends one line per call, made of the local date and time, a space and the message. It uses
    ''' the same file name rule as ClearUserLog, and write errors are swallowed.
    ''' </summary>
    Public Overridable Sub WriteInUserLog(ByVal mensaje As String)
        Dim PathYNombre As String = ""
        If System.Configuration.ConfigurationSettings.AppSettings("FileNameForUserLog") <> "" Then
            PathYNombre = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, System.Configuration.ConfigurationSettings.AppSettings("FileNameForUserLog"))
        Else
            PathYNombre = String.Format("{0}\{1}", System.AppDomain.CurrentDomain.BaseDirectory, "PegasusUser.log")
        End If
        Try
            Dim exFileStream As FileStream
            exFileStream = File.Open(PathYNombre, FileMode.Append, FileAccess.Write)
            Dim exSW As New StreamWriter(exFileStream)
            exSW.Write(String.Format("{0} {1}{2}", Date.Now.ToString, mensaje, Environment.NewLine))
            exSW.Close()
            exFileStream.Close()
        Catch errSave As Exception
        End Try

    End Sub

    Public Overridable Property SystemFont() As Font
        Get
            ' On first read, loads the font stored under owner AppName with the "Font" prefix. If
            ' any of its three rows is missing, it uses the system menu font. The result is cached
            ' afterwards.
            If _SystemFont Is Nothing Then _SystemFont = GetUserConfigurationFont(Me.AppName, "Font", System.Windows.Forms.SystemInformation.MenuFont)
            Return _SystemFont
        End Get
        Set(ByVal Value As Font)
            _SystemFont = Value
            ' Only updates the dataset rows; the font reaches storage when SaveUserConfiguration
            ' runs, for example at exit.
            SaveFontInUserConfiguration(Me.AppName, "Font", _SystemFont)
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for a missing key unless createNew is True. A new row gets Rows.Count + 1 as
    ''' its first column, so with 4 rows it gets 5, and it starts with 0, Date.MinValue, an empty
    ''' string and False in its value columns.
    ''' </summary>
    Public Overridable Function GetUserConfigurationRow(ByVal owner As String, _
                                                    ByVal propertyName As String, _
                                                    Optional ByVal createNew As Boolean = False) As UserConfiguration.InformationRow
        Dim result As UserConfiguration.InformationRow
        result = UserConfig.Information.FindByOwnerPropertyName(owner, propertyName)
        If result Is Nothing Then
            If createNew Then result = UserConfig.Information.AddInformationRow(UserConfig.Information.Rows.Count + 1, owner, propertyName, 0, Date.MinValue, "", False)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Each overload creates the row if needed and sets one typed column, leaving the others at
    ''' their defaults. The overload is chosen by the static type of the value, so an enum or a
    ''' Single goes to this Double one.
    ''' </summary>
    Public Overridable Sub SaveInUserConfiguration(ByVal owner As String, _
                                               ByVal propertyName As String, _
                                               ByVal value As Double)
        Dim dr As UserConfiguration.InformationRow
        dr = GetUserConfigurationRow(owner, propertyName, True)
        dr.NumericValue = value
        dr = Nothing
    End Sub

    Public Overridable Sub SaveInUserConfiguration(ByVal owner As String, _
                                               ByVal propertyName As String, _
                                               ByVal value As Date)
        Dim dr As UserConfiguration.InformationRow
        dr = GetUserConfigurationRow(owner, propertyName, True)
        dr.DateValue = value
        dr = Nothing
    End Sub

    Public Overridable Sub SaveInUserConfiguration(ByVal owner As String, _
                                               ByVal propertyName As String, _
                                               ByVal value As String)
        Dim dr As UserConfiguration.InformationRow
        dr = GetUserConfigurationRow(owner, propertyName, True)
        dr.StringValue = value
        dr = Nothing
    End Sub

    Public Overridable Sub SaveInUserConfiguration(ByVal owner As String, _
                                               ByVal propertyName As String, _
                                               ByVal value As Boolean)
        Dim dr As UserConfiguration.InformationRow
        dr = GetUserConfigurationRow(owner, propertyName, True)
        dr.BooleanValue = value
        dr = Nothing
    End Sub


    ''' <summary>
    ''' Double.NaN marks "no default". If the row is missing and a default is given, a row is added
    ''' that holds the default, so the next save persists it. Example: the first read of COMM/PUERTO
    ''' with default 3 adds that row with 3.
    ''' </summary>
    Public Overridable Function GetUserConfigurationDouble(ByVal owner As String, _
                                           ByVal propertyName As String, _
                                           Optional ByVal defaultValue As Double = Double.NaN) As Double
        Dim dr As UserConfiguration.InformationRow = Nothing
        dr = GetUserConfigurationRow(owner, propertyName, False)
        If dr Is Nothing Then
            If Not Double.IsNaN(defaultValue) Then
                dr = GetUserConfigurationRow(owner, propertyName, True)
                dr.NumericValue = defaultValue
                Return defaultValue
            End If
        Else
            Return dr.NumericValue
        End If
        ' Reached only when the row is missing and no default was given.
        If Double.IsNaN(defaultValue) Then Throw New IndexOutOfRangeException
    End Function

    ''' <summary>
    ''' Unlike the Double getter, a missing row is never added. It throws only when the caller
    ''' passes Date.MinValue as the default; otherwise the default is returned.
    ''' </summary>
    Public Overridable Function GetUserConfigurationDate(ByVal owner As String, _
                                          ByVal propertyName As String, _
                                          Optional ByVal defaultValue As Date = #1/1/1980#) As Date
        Dim dr As UserConfiguration.InformationRow
        dr = GetUserConfigurationRow(owner, propertyName, False)
        If Not dr Is Nothing Then
            Return dr.DateValue
        Else
            If defaultValue = Date.MinValue Then Throw New IndexOutOfRangeException
        End If
        Return defaultValue
    End Function

    Public Overridable Function GetUserConfigurationString(ByVal owner As String, _
                                          ByVal propertyName As String, _
                                          Optional ByVal defaultValue As String = "") As String
        Dim dr As UserConfiguration.InformationRow
        dr = Me.GetUserConfigurationRow(owner, propertyName, False)
        If Not dr Is Nothing Then
            Return dr.StringValue
        Else
            ' With the default omitted, a missing key throws, so an empty string can never serve
            ' as a fallback.
            If defaultValue = String.Empty Then Throw New IndexOutOfRangeException
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Needs three rows: &lt;prefix&gt;_FontStyle, &lt;prefix&gt;_FontName and
    ''' &lt;prefix&gt;_FontSizeInPoints. If any one is missing, it returns defaultValue and ignores
    ''' the others.
    ''' </summary>
    Public Overridable Function GetUserConfigurationFont(ByVal owner As String, _
                                          ByVal propertyName As String, _
                                          ByVal defaultValue As Font) As Font
        Dim dr As UserConfiguration.InformationRow
        Dim Style As FontStyle
        Dim Name As String
        Dim Size As Single
        Dim ReturnFont As Font
        dr = Me.GetUserConfigurationRow(owner, String.Format("{0}_Font{1}", propertyName, "Style"), False)
        If Not dr Is Nothing Then
            ' The stored number is cast back to the flag enum; for example, 3 gives Bold and
            ' Italic.
            Style = CType(dr.NumericValue, FontStyle)
        Else
            Return defaultValue
        End If
        dr = Nothing
        dr = Me.GetUserConfigurationRow(owner, String.Format("{0}_Font{1}", propertyName, "Name"), False)
        If Not dr Is Nothing Then
            Name = dr.StringValue
        Else
            Return defaultValue
        End If
        dr = Nothing
        dr = Me.GetUserConfigurationRow(owner, String.Format("{0}_Font{1}", propertyName, "SizeInPoints"), False)
        If Not dr Is Nothing Then
            Size = Convert.ToSingle(dr.NumericValue)
        Else
            Return defaultValue
        End If
        ReturnFont = New Font(Name, Size, Style)

        Return ReturnFont
    End Function

    ''' <summary>
    ''' Never throws and never adds a row; a missing key simply gives defaultValue.
    ''' </summary>
    Public Overridable Function GetUserConfigurationBoolean(ByVal owner As String, _
                                          ByVal propertyName As String, _
                                          Optional ByVal defaultValue As Boolean = False) As Boolean
        Dim dr As UserConfiguration.InformationRow
        dr = Me.GetUserConfigurationRow(owner, propertyName, False)
        If Not dr Is Nothing Then
            Return dr.BooleanValue
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Writes the three rows that GetUserConfigurationFont reads. Style and size go through the
    ''' Double overload and the name through the String overload.
    ''' </summary>
    Public Overridable Sub SaveFontInUserConfiguration(ByVal owner As String, _
                                               ByVal propertyName As String, _
                                               ByVal font As Font)
        SaveInUserConfiguration(owner, String.Format("{0}_Font{1}", propertyName, "Style"), font.Style)
        SaveInUserConfiguration(owner, String.Format("{0}_Font{1}", propertyName, "Name"), font.Name)
        SaveInUserConfiguration(owner, String.Format("{0}_Font{1}", propertyName, "SizeInPoints"), font.SizeInPoints)
    End Sub

#End Region

#Region " Puerto de Comunicaciones Serie "

    ''' <summary>
    ''' Puerto de Comunicaciones Serie
    ''' </summary>
    Private m_Comunicator As Comunicador = Nothing
    ''' <summary>
    ''' Built once on first read and then always returns the same instance. Port, retries and wait
    ''' time come from the COMM settings.
    ''' </summary>
    Public ReadOnly Property Comunicador() As Comunicador
        Get
            Try
                If m_Comunicator Is Nothing Then
                    m_Comunicator = New Comunicador
                    ' These first retry and wait values are replaced below by the settings or
                    ' their fallbacks. ClosePort stays False.
                    m_Comunicator.Reintentos = 1
                    m_Comunicator.EsperaSegundos = 10
                    m_Comunicator.ClosePort = False

                    ' A non-numeric CommIdent setting throws here. The catch then sets the
                    ' identifier to 0 and logs the error, and the port is still set up.
                    Try
                        m_Comunicator.IdentificadorEquipo = CType(System.Configuration.ConfigurationSettings.AppSettings("CommIdent"), Byte)
                    Catch ex As System.Exception
                        m_Comunicator.IdentificadorEquipo = 0
                        WriteExceptionInformationToFile(ex)
                    End Try
                    With m_Comunicator.SerialPort
                        Try
                            ' Convert.ToInt32 rounds half to even, so a stored 2.5 gives port 2.
                            ' Any failure falls back to port 1.
                            .Puerto = Convert.ToInt32(Me.GetUserConfigurationDouble("COMM", "PUERTO", 3))
                        Catch ex As System.Exception
                            .Puerto = 1
                        End Try
                        ' Line settings are fixed here at 19200 baud, no parity, 8 data bits and
                        ' one stop bit.
                        .Velocidad = 19200
                        .Paridad = Solnetra.Comm.CommBase.Parity.None
                        .DataBits = 8
                        .BitStop = Solnetra.Comm.CommBase.StopBits.one
                    End With
                    With m_Comunicator
                        Try
                            ' A stored value outside the Byte range, such as 300, throws
                            ' OverflowException, and the retries fall back to 3.
                            .Reintentos = Convert.ToByte(Me.GetUserConfigurationDouble("COMM", "REINTENTOS", 3))
                        Catch ex As System.Exception
                            .Reintentos = 3
                        End Try
                        Try
                            ' Values outside the Int16 range fall back to 3 seconds in the same
                            ' way.
                            .EsperaSegundos = Convert.ToInt16(Me.GetUserConfigurationDouble("COMM", "ESPERA", 3))
                        Catch ex As System.Exception
                            .EsperaSegundos = 3
                        End Try
                    End With
                End If
                Return m_Comunicator
            Catch ex As System.Exception
                m_Comunicator.IdentificadorEquipo = 0
                WriteExceptionInformationToFile(ex)
            End Try
        End Get
    End Property

#End Region

#Region "IDisposable Members"

    ''' <summary>
    ''' Suppressing finalization is safe because all release work happens in Dispose(True).
    ''' </summary>
    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub 'Dispose

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            ' When called with disposing False, the object is only marked as disposed and nothing
            ' is released.
            If disposing Then
                ' Se deben insertar aquí los comandos para la liberación de los recursos gestionados
                If Not m_Comunicator Is Nothing Then m_Comunicator.Dispose()
            End If
            disposed = True
        End If
    End Sub 'Dispose
#End Region

End Class

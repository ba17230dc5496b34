' Replacement for the outside library Solnetra.ModbusHelper (the ASCII Modbus packet helper),
' written from its callers. Positions are 1-based characters of a packet, and lengths count
' bytes (2 hex characters each), except StringToHexStr_LH, which counts words. LH puts the low
' byte first and HL the high byte first; the names without a suffix are LH.
Imports System.Text

Namespace Solnetra.ModbusHelper

    Public Class AsciiProtocol

        Public Enum ModbusCommands As Byte
            ReadHoldingRegisters = 3
        End Enum

        Public Shared Function InicioPaquete(ByVal comando As Byte, ByVal equipo As Byte) As String
            Return ":" & equipo.ToString("X2") & comando.ToString("X2")
        End Function

        ''' <summary>
        ''' Agrega el LRC de lo que sigue a ':' y el CR LF.
        ''' </summary>
        Public Shared Function FinalPaquete(ByVal paquete As String) As String
            Return paquete & ((256 - SumaBytes(paquete.Substring(1)) Mod 256) Mod 256).ToString("X2") & vbCrLf
        End Function

        Public Shared Function ArmarPaqueteModbus(ByVal comando As ModbusCommands, ByVal equipo As Byte, ByVal registroInicial As Integer, ByVal cantidad As Integer) As String
            Return FinalPaquete(InicioPaquete(comando, equipo) & HexStr(registroInicial, 2, False) & HexStr(cantidad, 2, False))
        End Function

        Public Shared Function ArmarPaquetePresetMultipleRegister(ByVal equipo As Byte, ByVal registroInicial As Integer, ByVal cantidad As Integer, ByVal datos As String) As String
            Return FinalPaquete(InicioPaquete(&H10, equipo) & HexStr(registroInicial, 2, False) & HexStr(cantidad, 2, False) & HexStr(datos.Length \ 2, 1, False) & datos)
        End Function

        Public Shared Function ArmarPaquetePresetSingleRegister(ByVal equipo As Byte, ByVal registro As Integer, ByVal valor As Integer) As String
            Return FinalPaquete(InicioPaquete(6, equipo) & HexStr(registro, 2, False) & HexStr(valor, 2, False))
        End Function

        ''' <summary>
        ''' True cuando la respuesta empieza con ':', trae la función pedida y su LRC es correcto.
        ''' </summary>
        Public Shared Function VerificarRespuesta(ByVal respuesta As String, ByVal funcion As String) As Boolean
            Dim datos As String = respuesta.TrimEnd(ControlChars.Cr, ControlChars.Lf)
            If Not datos.StartsWith(":") OrElse datos.Length < 7 OrElse datos.Length Mod 2 = 0 Then Return False
            Try
                Return datos.Substring(3, 2) = funcion AndAlso SumaBytes(datos.Substring(1)) Mod 256 = 0
            Catch ex As FormatException
                Return False
            End Try
        End Function

        Public Shared Function TraerValor(ByVal paquete As String, ByVal posicion As Integer, ByVal bytes As Integer) As Long
            Return TraerValorLH(paquete, posicion, bytes)
        End Function

        Public Shared Function TraerValorLH(ByVal paquete As String, ByVal posicion As Integer, ByVal bytes As Integer) As Long
            Dim valor As Long = 0
            For i As Integer = bytes - 1 To 0 Step -1
                valor = valor * 256 + TraerByte(paquete, posicion + 2 * i)
            Next
            Return valor
        End Function

        Public Shared Function TraerValorHL(ByVal paquete As String, ByVal posicion As Integer, ByVal bytes As Integer) As Long
            Dim valor As Long = 0
            For i As Integer = 0 To bytes - 1
                valor = valor * 256 + TraerByte(paquete, posicion + 2 * i)
            Next
            Return valor
        End Function

        ''' <summary>
        ''' Como TraerValorLH, con signo (complemento a dos).
        ''' </summary>
        Public Shared Function TraerValorInt(ByVal paquete As String, ByVal posicion As Integer, ByVal bytes As Integer) As Long
            Dim valor As Long = TraerValorLH(paquete, posicion, bytes)
            If valor >= 1L << (8 * bytes - 1) Then valor -= 1L << (8 * bytes)
            Return valor
        End Function

        ''' <summary>
        ''' Hasta caracteres caracteres, cortando en el primer byte 0.
        ''' </summary>
        Public Shared Function TraerCaracteres(ByVal paquete As String, ByVal posicion As Integer, ByVal caracteres As Integer) As String
            Dim texto As New StringBuilder
            For i As Integer = 0 To caracteres - 1
                Dim b As Integer = TraerByte(paquete, posicion + 2 * i)
                If b = 0 Then Exit For
                texto.Append(Convert.ToChar(b))
            Next
            Return texto.ToString()
        End Function

        ''' <summary>
        ''' Un carácter por byte, completado con ceros hasta palabras palabras.
        ''' </summary>
        Public Shared Function StringToHexStr_LH(ByVal texto As String, ByVal palabras As Integer) As String
            Dim hex As New StringBuilder
            For Each c As Char In If(texto, "")
                hex.Append(Convert.ToByte(c).ToString("X2"))
            Next
            Return hex.ToString().PadRight(4 * palabras, "0"c)
        End Function

        Public Shared Function LongToHexStr(ByVal valor As Long, ByVal bytes As Integer) As String
            Return HexStr(valor, bytes, True)
        End Function

        Public Shared Function LongToHexStr_LH(ByVal valor As Long, ByVal bytes As Integer) As String
            Return LongToHexStr(valor, bytes)
        End Function

        ''' <summary>
        ''' Los negativos van en complemento a dos.
        ''' </summary>
        Public Shared Function LongToHexStr_LHNegativos(ByVal valor As Long, ByVal bytes As Integer) As String
            Return LongToHexStr(valor, bytes)
        End Function

        Private Shared Function HexStr(ByVal valor As Long, ByVal bytes As Integer, ByVal lh As Boolean) As String
            Dim hex As New StringBuilder
            For i As Integer = 0 To bytes - 1
                Dim b As String = ((valor >> (8 * i)) And &HFF).ToString("X2")
                If lh Then hex.Append(b) Else hex.Insert(0, b)
            Next
            Return hex.ToString()
        End Function

        Private Shared Function TraerByte(ByVal paquete As String, ByVal posicion As Integer) As Integer
            Return Convert.ToInt32(paquete.Substring(posicion - 1, 2), 16)
        End Function

        Private Shared Function SumaBytes(ByVal hex As String) As Integer
            Dim suma As Integer = 0
            For i As Integer = 1 To hex.Length - 1 Step 2
                suma += TraerByte(hex, i)
            Next
            Return suma
        End Function
    End Class

End Namespace

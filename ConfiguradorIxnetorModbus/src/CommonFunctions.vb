Module CommonFunctions
    Public Enum IntervalosFechas
        Año
        Mes
        Dia
        Hora
        Minutos
        Segundos
        Milisegundos
        Ticks
    End Enum
    ''' <summary>
    ''' Calcula la diferencia entre dos fechas 
    ''' </summary>
    ''' <param name="Intervalo">Constante que indica en que medida calcular la diferencia </param>
    ''' <param name="FechaInicio">Fecha de inicio de la comparacion</param>
    ''' <param name="FechaFinal">Fecha final a comparar</param>
    ''' <returns>Un Double con la precision asignada (Intervalo) como representación temporal de la diferencia entre fechas</returns>
    Public Function DiferenciaFechas(ByVal Intervalo As IntervalosFechas, ByVal FechaInicio As Date, ByVal FechaFinal As Date) As Double
        ' Returns FechaInicio minus FechaFinal, so the result is negative when FechaInicio is
        ' the earlier date. 2.5 seconds apart gives 2.5 with Segundos and 2500 with
        ' Milisegundos.
        Dim Resultado As Double = 0.0
        Try
            Dim coResultado As New TimeSpan(FechaInicio.Ticks - FechaFinal.Ticks)

            Select Case Intervalo
                Case IntervalosFechas.Año
                    ' Years and months are approximations, 365 and 30 days each. For example,
                    ' 45 days gives 1.5 months.
                    Resultado = coResultado.TotalDays / 365

                Case IntervalosFechas.Dia
                    Resultado = coResultado.TotalDays

                Case IntervalosFechas.Hora
                    Resultado = coResultado.TotalHours

                Case IntervalosFechas.Mes
                    Resultado = coResultado.TotalDays / 30

                Case IntervalosFechas.Milisegundos
                    Resultado = coResultado.TotalMilliseconds

                Case IntervalosFechas.Minutos
                    Resultado = coResultado.TotalMinutes

                Case IntervalosFechas.Segundos
                    Resultado = coResultado.TotalSeconds

                Case IntervalosFechas.Ticks
                    Resultado = Convert.ToDouble(coResultado.Ticks)
            End Select
        Catch ex As Exception
            ' NaN makes every comparison False, so a caller testing ">= limit" sees the limit
            ' as not reached.
            Resultado = Double.NaN
        End Try
        Return Resultado
    End Function

End Module

''' <summary>
''' Venta de ejemplo: Ejemplo.exe Monto NroDocumento. Autoriza con la tarjeta del terminal,
''' confirma, imprime, cierra el lote y libera el componente.
''' </summary>
Module Ejemplo

    ''' <summary>
    ''' Settings are assigned before IniciarComponente, because the tests expect the component to
    ''' get them at that call; later changes reach it only after Liberar and a new
    ''' IniciarComponente.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim TransAct As New TransActLibVS2010.TransActLIB
        TransAct.Comercio = "Comercio de Ejemplo"
        TransAct.RucComercio = "210000000011"
        TransAct.DirTel = "Av. Principal 1234 - Tel. 2900 0000"
        TransAct.Empresa = "0001"
        TransAct.Caja = "C01"
        TransAct.Imprime = True
        TransAct.IniciarComponente()

        TransAct.Operacion = 0
        TransAct.Moneda = 0
        ' Parsing with the invariant culture means a dot is always the decimal separator, so
        ' "150.50" gives 150.5 on any machine.
        TransAct.Monto = Decimal.Parse(args(0), Globalization.CultureInfo.InvariantCulture)
        Dim bAprobado As Boolean = TransAct.RealizarConsulta()
        Console.WriteLine("Respuesta: " & TransAct.Respuesta & " - Tarjeta: " & TransAct.Tarjeta & _
                          " - Autorizacion: " & TransAct.Autorizacion & " - Ticket: " & TransAct.Ticket)
        ' Confirmation, printing and the batch close run only after an approval; Liberar runs
        ' either way.
        If bAprobado Then
            TransAct.ConfirmarTransaccion(args(1))
            Console.WriteLine("Confirmacion: " & TransAct.Respuesta)
            TransAct.ImprimirTransaccion()
            TransAct.ProcesarCierre()
            Console.WriteLine("Cierre: " & TransAct.Respuesta)
        End If
        TransAct.Liberar()
    End Sub

End Module

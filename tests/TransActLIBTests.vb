''' <summary>
''' Un trabajo por prueba, a traves de TransActLIB y del componente que crea su IniciarComponente.
''' Todas en una clase, para que corran de a una: comparten TRANSACT_TARJETA y el lote del componente.
''' </summary>
Public Class TransActLIBTests

    ''' <summary>
    ''' GrabarLog_EscribeSoloSiElArchivoExiste expects logging to happen only while this file
    ''' exists, so that test creates the file and then deletes it.
    ''' </summary>
    Const ArchivoLOG As String = "C:\TransAct\TransActVS2010.log"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own
    ''' TransActLIB and runs the constructor again.
    ''' </summary>
    Dim TransAct As New TransActLIB

    Public Sub New()
        ' The variable is process-wide, so it is reset here for each test. LeerPista splits it at
        ' "=": PAN 4111111111111111, Vencimiento "2812", VISA because it starts with 4,
        ' BancoCodigo "411111".
        Environment.SetEnvironmentVariable("TRANSACT_TARJETA", "4111111111111111=2812")
        TransAct.Comercio = "Comercio"
        TransAct.RucComercio = "210000000011"
        TransAct.DirTel = "Calle 1 - Tel. 2900"
        TransAct.Empresa = "0001"
        TransAct.Caja = "C01"
        TransAct.Imprime = True
        TransAct.IniciarComponente()
    End Sub

    ''' <summary> El campo privado ISOTransAct: lo que el componente recibio. </summary>
    Private Function Componente(ByVal Libreria As TransActLIB) As Object
        ' Reflection reads the private field so the test sees what the component actually
        ' received; the late-bound Object lets the test read the component's properties by name.
        Return GetType(TransActLIB).GetField("ISOTransAct", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Libreria)
    End Function

    <Fact>
    Public Sub IniciarComponente_EnviaLaConfiguracion()
        Dim comp As Object = Componente(TransAct)
        Assert.Equal("TransAct.ISOTransAct", comp.GetType().FullName)
        Assert.True(comp.Componente)
        Assert.True(comp.Imprime)
        Assert.Equal("Comercio", comp.Comercio)
        Assert.Equal("0001", comp.Empresa)
        Assert.Equal("C01", comp.Caja)
        ' The test never sets Componente or PosicionX, so TransActLIB is expected to supply them
        ' itself.
        Assert.Equal(3600, comp.PosicionX)
    End Sub

    <Fact>
    Public Sub RealizarConsulta_AutorizaVentaYDevolucionConLaTarjetaDelTerminal()
        TransAct.Monto = 150.5D
        ' Approval gives Autorizacion and Ticket the same running number, written as text.
        Assert.True(TransAct.RealizarConsulta())
        Assert.True(TransAct.Aprobado)
        Assert.Equal("APROBADA", TransAct.Respuesta)
        Assert.Equal("VISA", TransAct.Tarjeta)
        Assert.Equal("4111111111111111", TransAct.NroTarjeta)
        Assert.Equal("2812", TransAct.Vencimiento)
        Assert.Equal("411111", TransAct.BancoCodigo)
        Assert.Equal(150.5D, TransAct.MontoImp)
        Assert.Equal("0001", TransAct.CodComercio)
        Assert.Equal("C01", TransAct.IDTerminal)
        Assert.NotEqual("", TransAct.Autorizacion)
        Assert.Equal(TransAct.Autorizacion, TransAct.Ticket)

        ' The component rejects a return (Operacion 1) whose DocumentoOriginal is empty, so
        ' NroDocOriginal must arrive under that name.
        TransAct.Operacion = 1
        TransAct.NroDocOriginal = "F-0001"
        Assert.True(TransAct.RealizarConsulta())
        Assert.Equal("F-0001", Componente(TransAct).DocumentoOriginal)
    End Sub

    <Fact>
    Public Sub ProcesarTarjeta_AutorizaConLosDatosDelLlamador()
        ' With the terminal variable cleared, approval can only come from TrackII. TrackI splits
        ' at "^" into three parts, so the second part, "PEREZ/JUAN", becomes Titular. MASTERCARD
        ' comes from the leading 5.
        Environment.SetEnvironmentVariable("TRANSACT_TARJETA", Nothing)
        TransAct.Monto = 80D
        TransAct.TrackII = "5500000000000004=2901"
        TransAct.TrackI = "B5500000000000004^PEREZ/JUAN^2901"
        Assert.True(TransAct.ProcesarTarjeta())
        Assert.True(TransAct.Aprobado)
        Assert.Equal("MASTERCARD", TransAct.Tarjeta)
        Assert.Equal("5500000000000004", TransAct.NroTarjeta)
        Assert.Equal("PEREZ/JUAN", TransAct.Titular)
    End Sub

    <Fact>
    Public Sub ConfirmarTransaccion_ConNumeroOConDocumento()
        TransAct.Monto = 10D
        TransAct.RealizarConsulta()
        ' Confirming moves the pending approval into the batch and clears it, so the second call
        ' finds nothing to confirm and Aprobado is expected to drop to False.
        Assert.True(TransAct.ConfirmarTransaccion("F-0002"))
        Assert.True(TransAct.Aprobado)
        Assert.Equal("CONFIRMADA", TransAct.Respuesta)
        Assert.Equal("F-0002", Componente(TransAct).Documento)
        ' Ya confirmada: el componente no tiene nada que confirmar.
        Assert.False(TransAct.ConfirmarTransaccion("F-0002"))
        Assert.False(TransAct.Aprobado)

        TransAct.RealizarConsulta()
        ' In the overload with no argument, Documento must be set beforehand, because the
        ' component refuses an empty Documento.
        TransAct.Documento = "F-0003"
        Assert.True(TransAct.ConfirmarTransaccion())
        Assert.Equal("F-0003", Componente(TransAct).Documento)
    End Sub

    <Fact>
    Public Sub LeerTarjeta_LeeSinAutorizar()
        ' LeerTarjeta only parses the track and does not authorize, so Aprobado stays False.
        Assert.True(TransAct.LeerTarjeta())
        Assert.Equal("VISA", TransAct.Tarjeta)
        Assert.Equal("411111", TransAct.BancoCodigo)
        Assert.False(TransAct.Aprobado)

        Environment.SetEnvironmentVariable("TRANSACT_TARJETA", Nothing)
        ' An empty variable makes the first part of the split empty, so the read fails.
        Assert.False(TransAct.LeerTarjeta())
    End Sub

    <Fact>
    Public Sub ImprimirTransaccion_ImprimeElVoucher()
        Dim salida As New StringWriter
        Dim consola As TextWriter = Console.Out
        TransAct.Monto = 150.5D
        TransAct.RealizarConsulta()
        TransAct.ConfirmarTransaccion("F-0004")
        ' Output is redirected only after the consultation, so only the voucher is captured.
        ' Finally restores the console even when the assertion fails.
        Console.SetOut(salida)
        Try
            Assert.True(TransAct.ImprimirTransaccion())
        Finally
            Console.SetOut(consola)
        End Try
        ' "****1111" comes from the last four digits of the PAN, and "150.50" comes from the
        ' "0.00" format.
        Assert.Contains("VISA ****1111", salida.ToString())
        Assert.Contains("Monto 150.50", salida.ToString())
        Assert.Contains("Documento F-0004", salida.ToString())
    End Sub

    <Fact>
    Public Sub ProcesarCierre_CierraElLote()
        ' The batch is shared across instances, so this first close drops confirmations left by
        ' earlier tests. The second close then counts only this sale: 1 movement, total 150.50.
        TransAct.ProcesarCierre()
        TransAct.Monto = 150.5D
        TransAct.RealizarConsulta()
        TransAct.ConfirmarTransaccion("F-0005")
        ' The batch number is read before closing, because closing increments it.
        Dim loteVenta As String = TransAct.Lote
        TransAct.ProcesarCierre()
        Assert.Equal("Lote " & loteVenta & " - Cantidad 1 - Total 150.50", TransAct.Respuesta)
    End Sub

    <Fact>
    Public Sub Liberar_EIniciarComponenteEnviaLaConfiguracionDeNuevo()
        Dim anterior As Object = Componente(TransAct)
        TransAct.Comercio = "Otro Comercio"
        TransAct.IniciarComponente()
        ' A second IniciarComponente keeps the same component and does not resend the settings, so
        ' the old Comercio stays.
        Assert.Same(anterior, Componente(TransAct))
        Assert.Equal("Comercio", anterior.Comercio)

        TransAct.Liberar()
        ' After Liberar the field is Nothing and calls are expected to fail until the next
        ' IniciarComponente.
        Assert.Null(Componente(TransAct))
        Assert.False(TransAct.RealizarConsulta())
        TransAct.IniciarComponente()
        Assert.NotSame(anterior, Componente(TransAct))
        Assert.Equal("Otro Comercio", Componente(TransAct).Comercio)
    End Sub

    <Fact>
    Public Sub GrabarLog_EscribeSoloSiElArchivoExiste()
        File.WriteAllText(ArchivoLOG, "")
        Try
            TransAct.LeerTarjeta()
            Assert.Contains(" - VS1.3 - LeerTarjeta - Inciar Leer", File.ReadAllText(ArchivoLOG))
        Finally
            File.Delete(ArchivoLOG)
        End Try
        TransAct.LeerTarjeta()
        Assert.False(File.Exists(ArchivoLOG))
    End Sub

    <Theory>
    <InlineData("IdTarjeta", 100, "IdTarjeta especificado fuera de rango 0-99")>
    <InlineData("Operacion", 3, "Operacion especificada nor corresponde, valor valido 0-1")>
    <InlineData("Moneda", 2, "Moneda especificada nor corresponde, valor valido 0-1")>
    <InlineData("Monto", -1, "Monto debe ser valor mayor a Cero")>
    <InlineData("Cuotas", 100, "Cuotas debe ser valor en rago 0-99")>
    <InlineData("Plan", 10, "Plan debe ser valor en rago 0-9")>
    <InlineData("TipoPlan", 10, "Plan debe ser valor en rago 0-9")>
    Public Sub Autorizar_RechazaParametrosFueraDeRango(ByVal Propiedad As String, ByVal Valor As Integer, ByVal Mensaje As String)
        ' CallByName sets the property by name. Both methods are expected to reject the value with
        ' TransActLIB's own message. The component's empty Respuesta shows that the call never
        ' reached it.
        CallByName(TransAct, Propiedad, CallType.Let, Valor)
        For Each metodo As String In {"RealizarConsulta", "ProcesarTarjeta"}
            Assert.False(CallByName(TransAct, metodo, CallType.Method))
            Assert.Equal(Mensaje, TransAct.Respuesta)
        Next
        Assert.Equal("", Componente(TransAct).Respuesta)
    End Sub

    <Fact>
    Public Sub SinIniciarComponente_NingunaLlamadaLlegaAlComponente()
        Dim sinIniciar As New TransActLIB
        ' Without IniciarComponente the component field is Nothing, and each call is expected to
        ' fail with this message.
        Assert.False(sinIniciar.RealizarConsulta())
        Assert.Equal("No existe Instancia ISOTransAct", sinIniciar.Respuesta)
        Assert.False(sinIniciar.ProcesarTarjeta())
        Assert.Equal("No existe Instancia ISOTransAct", sinIniciar.Respuesta)
        Assert.False(sinIniciar.ConfirmarTransaccion("F-0006"))
        Assert.False(sinIniciar.LeerTarjeta())
        Assert.False(sinIniciar.ImprimirTransaccion())
        ' These two calls return nothing; the test only requires that they do not throw.
        sinIniciar.ProcesarCierre()
        sinIniciar.Liberar()
    End Sub

    <Fact>
    Public Sub Rechazo_DejaLaRespuestaDelComponenteYLosResultadosAnteriores()
        TransAct.Monto = 150.5D
        TransAct.RealizarConsulta()
        Dim autorizacion As String = TransAct.Autorizacion
        Environment.SetEnvironmentVariable("TRANSACT_TARJETA", Nothing)
        ' The component's rejection text is passed through. Autorizar returns before touching
        ' Autorizacion or Tarjeta, so the earlier values remain.
        Assert.False(TransAct.RealizarConsulta())
        Assert.False(TransAct.Aprobado)
        Assert.Equal("Tarjeta no leida", TransAct.Respuesta)
        Assert.Equal(autorizacion, TransAct.Autorizacion)
        Assert.Equal("VISA", TransAct.Tarjeta)
    End Sub

    <Theory>
    <InlineData(" 1234567 ", "123456")>
    <InlineData(" 42 ", "42")>
    <InlineData("12A", "")>
    Public Sub NroFanFold_LlegaNumericoRecortadoYDeSeisCaracteres(ByVal Valor As String, ByVal Recibido As String)
        ' " 1234567 " is trimmed and cut to "123456", " 42 " becomes "42", and the non-numeric
        ' "12A" arrives empty. A Monto of 1 gets past the amount check.
        TransAct.NroFanFold = Valor
        TransAct.Monto = 1D
        TransAct.RealizarConsulta()
        Assert.Equal(Recibido, Componente(TransAct).NroFanFold)
    End Sub

End Class

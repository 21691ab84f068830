''' <summary>
''' Stand-in for TransAct.ISOTransAct, the card-payment terminal component (a device and its
''' acquirer's authorization service) that TransActLIB drives late-bound. It is not to be had here,
''' so this class only lets TransActLIB run: it holds the members TransActLIB uses, takes the card
''' from the environment variable TRANSACT_TARJETA (track II form PAN=YYMM...) or from what was
''' sent, and approves, confirms, prints and closes with its own running number and batch.
''' </summary>
Public Class ISOTransAct

    ''' <summary> Una transaccion aprobada, como queda para confirmar, imprimir y cerrar. </summary>
    Private Class Movimiento
        Public IdTarjeta As Int16
        Public Operacion As Int16
        Public Moneda As Int16
        Public Monto As Decimal
        Public Cuotas As Int16
        Public Tarjeta As String
        Public NroTarjeta As String
        Public Autorizacion As String
        Public Ticket As String
        Public Documento As String = ""
    End Class

    ' Numerador y lote del terminal: compartidos, sobreviven a una instancia.
    Shared nNumero As Integer = 0
    Shared nLote As Integer = 1
    Shared lLote As New List(Of Movimiento)

    Dim oUltima As Movimiento = Nothing
    Dim oPendiente As Movimiento = Nothing

    'Configuracion
    Public Property Componente As Boolean
    Public Property PosicionX As Integer
    Public Property PosicionY As Integer
    Public Property HabConfig As Boolean
    Public Property SiempreVisible As Boolean
    Public Property ComHabilita As Int16
    Public Property ComProcesa As Int16
    Public Property DireccionIP As String = ""
    Public Property RutaUDL As String = ""
    Public Property Empresa As String = ""
    Public Property Deposito As String = ""
    Public Property Caja As String = ""
    'Impresion
    Public Property Imprime As Boolean
    Public Property TipoImpresora As Int16
    Public Property ModeloImpresora As Int16
    Public Property NombreImpresora As String = ""
    Public Property Copias As Int16
    Public Property Comercio As String = ""
    Public Property RucComercio As String = ""
    Public Property DirTel As String = ""
    Public Property TipoImpresion As Integer
    'Transaccion
    Public Property Operacion As Int16
    Public Property Monto As Decimal
    Public Property MontoImp As Decimal
    Public Property Moneda As Int16
    Public Property Cuotas As Int16
    Public Property Plan As Int16
    Public Property TipoPlan As Int16
    Public Property IdTarjeta As Int16
    Public Property DocumentoOriginal As String = ""
    Public Property Documento As String = ""
    Public Property NroFanFold As String = ""
    Public Property ConsumidorFinal As Integer
    Public Property ModificarMonto As Boolean
    Public Property ModificarMoneda As Boolean
    Public Property ModificarOperacion As Boolean
    Public Property ModificarPlan As Boolean
    Public Property ModificarCuota As Boolean
    Public Property AutorizarManual As Boolean
    'Tarjeta
    Public Property BandaTarjeta As String = ""
    Public Property TrackI As String = ""
    Public Property TrackII As String = ""
    Public Property NroTarjeta As String = ""
    Public Property Vencimiento As String = ""
    Public Property CVV As String = ""
    Public Property CI As String = ""
    Public Property Tarjeta As String = ""
    Public Property Titular As String = ""
    Public Property BancoCodigo As String = ""
    Public Property TipoCuenta As String = ""
    Public Property NumeroCuenta As String = ""
    Public Property Debito As Boolean
    'Resultado
    Public Property Aprobado As Boolean
    Public Property Respuesta As String = ""
    Public Property Transaccion As String = ""
    Public Property Autorizacion As String = ""
    Public Property Lote As String = ""
    Public Property Ticket As String = ""
    Public Property CodComercio As String = ""
    Public Property IDTerminal As String = ""
    Public Property AutorizacionManual As Boolean
    Public Property LecturaManual As Boolean
    Public Property ModoLecturaTexto As String = ""
    Public Property TextoAdicional As String = ""
    Public Property DevIVATexto As String = ""
    Public Property MontoImpTexto As String = ""
    Public Property NroDGI As String = ""

    ''' <summary> Nada que conectar aqui. </summary>
    Public Sub IniciarComponente()
    End Sub

    ''' <summary> Nada que liberar aqui. </summary>
    Public Sub Terminar()
    End Sub

    ''' <summary> Autoriza con la tarjeta presentada en el terminal (TRANSACT_TARJETA). </summary>
    Public Sub RealizarConsulta()
        Autorizar(Environment.GetEnvironmentVariable("TRANSACT_TARJETA"))
    End Sub

    ''' <summary> Autoriza con el TrackII enviado, o con NroTarjeta y Vencimiento si esta vacio. </summary>
    Public Sub ProcesarTarjeta()
        Autorizar(If(TrackII <> "", TrackII, NroTarjeta & "=" & Vencimiento))
    End Sub

    ''' <summary>
    ''' Pasa al lote abierto la transaccion aprobada que espera confirmacion, con su Documento.
    ''' </summary>
    Public Function ConfirmarTransaccion() As Boolean
        If oPendiente Is Nothing Then
            Respuesta = "No hay transaccion aprobada para confirmar"
            Return False
        End If
        If Documento = "" Then
            Respuesta = "Documento no especificado"
            Return False
        End If
        oPendiente.Documento = Documento
        lLote.Add(oPendiente)
        oPendiente = Nothing
        Respuesta = "CONFIRMADA"
        Return True
    End Function

    ''' <summary>
    ''' Cierra el lote de IdTarjeta: cantidad y total de lo confirmado (ventas suman, el resto
    ''' resta) en Respuesta; esas transacciones salen del lote y el numero de lote sube.
    ''' </summary>
    Public Sub ProcesarCierre()
        Dim nCantidad As Integer = 0
        Dim nTotal As Decimal = 0
        For Each mov As Movimiento In lLote.FindAll(Function(m) m.IdTarjeta = IdTarjeta)
            nCantidad += 1
            nTotal += If(mov.Operacion = 0, mov.Monto, -mov.Monto)
        Next
        lLote.RemoveAll(Function(m) m.IdTarjeta = IdTarjeta)
        Respuesta = "Lote " & nLote & " - Cantidad " & nCantidad & " - Total " & Format(nTotal, "0.00")
        nLote += 1
    End Sub

    ''' <summary> Lee la tarjeta presentada en el terminal (TRANSACT_TARJETA) sin autorizar. </summary>
    Public Function LeerTarjeta() As Boolean
        Return LeerPista(Environment.GetEnvironmentVariable("TRANSACT_TARJETA"))
    End Function

    ''' <summary> Escribe, si Imprime, Copias veces el voucher de la ultima transaccion aprobada. </summary>
    Public Sub ImprimirTransaccion()
        If Not Imprime Or oUltima Is Nothing Then
            Exit Sub
        End If
        For nCopia As Integer = 1 To Copias
            Console.WriteLine(Comercio & " - RUC " & RucComercio)
            Console.WriteLine(DirTel)
            Console.WriteLine(oUltima.Tarjeta & " ****" & Right(oUltima.NroTarjeta, 4))
            Console.WriteLine("Moneda " & oUltima.Moneda & " Monto " & Format(oUltima.Monto, "0.00") & " Cuotas " & oUltima.Cuotas)
            Console.WriteLine("Autorizacion " & oUltima.Autorizacion & " Ticket " & oUltima.Ticket)
            Console.WriteLine("Documento " & oUltima.Documento)
        Next
    End Sub

    ''' <summary>
    ''' Aprueba, o rechaza con el motivo en Respuesta: sin tarjeta, Monto no mayor a cero o
    ''' devolucion (Operacion 1) sin DocumentoOriginal.
    ''' </summary>
    Private Sub Autorizar(ByVal Pista As String)
        Aprobado = False
        oPendiente = Nothing
        If Not LeerPista(Pista) Then
            Respuesta = "Tarjeta no leida"
        ElseIf Monto <= 0 Then
            Respuesta = "Monto debe ser mayor a cero"
        ElseIf Operacion = 1 And DocumentoOriginal = "" Then
            Respuesta = "Devolucion sin DocumentoOriginal"
        Else
            nNumero += 1
            Transaccion = CStr(nNumero)
            Autorizacion = Transaccion
            Ticket = Transaccion
            Lote = CStr(nLote)
            CodComercio = Empresa
            IDTerminal = Caja
            MontoImp = Monto
            Aprobado = True
            Respuesta = "APROBADA"
            oUltima = New Movimiento With {.IdTarjeta = IdTarjeta, .Operacion = Operacion, .Moneda = Moneda,
                .Monto = Monto, .Cuotas = Cuotas, .Tarjeta = Tarjeta, .NroTarjeta = NroTarjeta,
                .Autorizacion = Autorizacion, .Ticket = Ticket}
            oPendiente = oUltima
        End If
    End Sub

    ''' <summary>
    ''' Toma NroTarjeta, Vencimiento, Tarjeta, BancoCodigo y Titular (de TrackI) de una pista II
    ''' "PAN=YYMM...". Devuelve False cuando no hay tarjeta.
    ''' </summary>
    Private Function LeerPista(ByVal Pista As String) As Boolean
        Dim partes() As String = Split(Pista & "=", "=")
        If partes(0) = "" Then
            Return False
        End If
        NroTarjeta = partes(0)
        Vencimiento = Left(partes(1), 4)
        Select Case Left(NroTarjeta, 1)
            Case "4" : Tarjeta = "VISA"
            Case "5" : Tarjeta = "MASTERCARD"
            Case Else : Tarjeta = "TARJETA"
        End Select
        BancoCodigo = Left(NroTarjeta, 6)
        Dim nombre() As String = Split(TrackI, "^")
        Titular = If(nombre.Length > 2, nombre(1), "")
        Return True
    End Function

End Class

' Wraps a payment component created at run time from the ProgID "TransAct.ISOTransAct" and held as
' a late-bound Object, so each member call on it is resolved only when it runs. The caller sets
' configuration and request values through the properties. IniciarComponente creates the shared
' instance and pushes the configuration once. RealizarConsulta, ProcesarTarjeta,
' ConfirmarTransaccion, ProcesarCierre, LeerTarjeta and ImprimirTransaccion each need that
' instance, copy the current values to it, call the matching component method and copy the results
' back into the fields read by the read-only properties. Liberar tears the instance down, and
' GrabarLog appends a trace of each step to a text file.
Imports System.IO

Public Class TransActLIB

    Private TipoTS As Type = Nothing
    ''' <summary>
    ''' Shared component instance: Nothing until IniciarComponente runs and again after Liberar.
    ''' Every operation checks it first and returns without calling the component when it is
    ''' Nothing.
    ''' </summary>
    Private ISOTransAct As Object = Nothing

    'Definicion Propiedades
    Dim nMonto As Decimal = 0
    Dim nMontoImp As Decimal = 0
    Dim nMoneda As Int16 = 0
    Dim nOperacion As Int16 = 0
    ''' <summary>
    ''' Defaults to one installment; a value accepted by the 0-99 check is sent as is.
    ''' </summary>
    Dim nCuotas As Int16 = 1
    Dim nPlan As Int16 = 0
    Dim nTipoPlan As Int16 = 0
    Dim nIdTarjeta As Int16 = 0
    Dim sNroDocOriginal As String = ""
    Dim sNroDocumento As String = ""
    Dim sNroFanFold As String = ""
    ''' <summary>
    ''' Stays "0" until an approved RealizarConsulta copies the component's NroDGI; ProcesarTarjeta
    ''' never updates it.
    ''' </summary>
    Dim sNroDGI As String = "0"
    Dim nConsumidorFinal As Integer = 0
    'Configuracion control transaction
    Dim nPosicionX As Integer = 3600
    Dim nPosicionY As Integer = 1200
    ''' <summary>
    ''' ComProcesa and ComHabilita are copied to the component on every request rather than once at
    ''' start-up, so changes apply on the next call.
    ''' </summary>
    Dim nComProcesa As Int16 = 1
    Dim nComHabilita As Int16 = 1
    Dim sDireccionIP As String = ""
    Dim sRutaUDL As String = ""
    Dim sEmpresa As String = ""
    Dim sDeposito As String = ""
    Dim sCaja As String = ""
    Dim bHabConfig As Boolean = False
    Dim bSiempreVisible As Boolean = False
    Dim bModificarMonto As Boolean = False
    Dim bModificarMoneda As Boolean = False
    Dim bModificarOperacion As Boolean = False
    Dim bModificarPlan As Boolean = False
    Dim bModificarCuota As Boolean = False
    ''' <summary>
    ''' Starts as True and is sent only by ProcesarTarjeta; RealizarConsulta does not pass it.
    ''' </summary>
    Dim bAutorizarManual As Boolean = True

    'Propiedades solo lectura
    Dim bAprobado As Boolean = False
    ''' <summary>
    ''' Holds a local validation message, the component's Respuesta, or an exception message,
    ''' depending on where the last operation stopped.
    ''' </summary>
    Dim sRespuesta As String = ""
    Dim bAutorizacionManual As Boolean
    Dim bLecturaManual As Boolean
    ''' <summary>
    ''' Keeps "00" until an approved RealizarConsulta reads ModoLecturaTexto from the component.
    ''' </summary>
    Dim sModoLecturaTexto As String = "00"
    Dim sBandaTarjeta As String = ""
    Dim sTrackI As String = ""
    Dim sTrackII As String = ""
    Dim sTarjeta As String = ""
    Dim sNroTarjeta As String = ""
    Dim sVencimiento As String = ""
    Dim sCVV As String = ""
    Dim sCI As String = ""
    Dim sAutorizacion As String = ""
    Dim sLote As String = ""
    Dim sTicket As String = ""
    Dim sTitular As String = ""
    Dim sCodComercio As String = ""
    Dim sIDTerminal As String = ""
    Dim sTextoAdicional As String = ""
    Dim sDevIVATexto As String = ""
    Dim sMontoImpTexto As String = ""
    Dim sTipoCuenta As String = ""
    Dim sNumeroCuenta As String = ""
    Dim sBancoCodigo As String = ""
    Dim bDebito As Boolean = False

    'Datos de Impresion
    Dim bImprime As Boolean = False
    ''' <summary>
    ''' Unlike the other print settings, this one is sent on every RealizarConsulta call rather than
    ''' only when the instance is created.
    ''' </summary>
    Dim nTipoImpresion As Integer = 0
    ''' <summary>
    ''' Printer type, model, name, copies and the merchant lines are copied to the component only
    ''' inside IniciarComponente.
    ''' </summary>
    Dim nTipoImpresora As Int16 = 2
    Dim nModeloImpresora As Int16 = 1
    Dim sNombreImpresora As String = ""
    Dim nCopias As Int16 = 1
    Dim sComercio As String = ""
    Dim sDirTel As String = ""
    Dim sRucComercio As String = ""

#Region " Propiedades "
    ''' <summary> Propiedad : PosicionX </summary>
    Public WriteOnly Property PosicionX() As Integer
        Set(ByVal Value As Integer)
            ' Reaches the component only if set before the first IniciarComponente call, because
            ' later calls reuse the instance without re-sending configuration.
            nPosicionX = Value
        End Set
    End Property

    ''' <summary> Propiedad : PosicionY </summary>
    Public WriteOnly Property PosicionY() As Integer
        Set(ByVal Value As Integer)
            nPosicionY = Value
        End Set
    End Property

    ''' <summary> Propiedad : ComProcesa </summary>
    Public WriteOnly Property ComProcesa() As Int16
        Set(ByVal Value As Int16)
            ' Read by RealizarConsulta, ProcesarTarjeta and ProcesarCierre at each call.
            nComProcesa = Value
        End Set
    End Property

    ''' <summary> Propiedad : ComHabilita </summary>
    Public WriteOnly Property ComHabilita() As Int16
        Set(ByVal Value As Int16)
            nComHabilita = Value
        End Set
    End Property

    ''' <summary> Propiedad : DireccionIP </summary>
    Public Property DireccionIP() As String
        Get
            Return sDireccionIP
        End Get
        Set(ByVal Value As String)
            ' Like the other connection settings below, this is pushed once when the instance is
            ' created. To change it afterwards, call Liberar and then IniciarComponente again.
            sDireccionIP = Value
        End Set
    End Property

    ''' <summary> Propiedad : RutaUDL </summary>
    Public Property RutaUDL() As String
        Get
            Return sRutaUDL
        End Get
        Set(ByVal Value As String)
            sRutaUDL = Value
        End Set
    End Property

    ''' <summary> Propiedad : Empresa </summary>
    Public Property Empresa() As String
        Get
            Return sEmpresa
        End Get
        Set(ByVal Value As String)
            sEmpresa = Value
        End Set
    End Property

    ''' <summary> Propiedad : Deposito </summary>
    Public Property Deposito() As String
        Get
            Return sDeposito
        End Get
        Set(ByVal Value As String)
            sDeposito = Value
        End Set
    End Property

    ''' <summary> Propiedad : Caja </summary>
    Public Property Caja() As String
        Get
            Return sCaja
        End Get
        Set(ByVal Value As String)
            sCaja = Value
        End Set
    End Property

    ''' <summary> Propiedad : HabConfig </summary>
    Public Property HabConfig() As Boolean
        Get
            Return bHabConfig
        End Get
        Set(ByVal Value As Boolean)
            bHabConfig = Value
        End Set
    End Property

    ''' <summary> Propiedad : SiempreVisible </summary>
    Public Property SiempreVisible() As Boolean
        Get
            Return bSiempreVisible
        End Get
        Set(ByVal Value As Boolean)
            bSiempreVisible = Value
        End Set
    End Property

    ''' <summary> Propiedad : ModificarMonto </summary>
    Public Property ModificarMonto() As Boolean
        Get
            Return bModificarMonto
        End Get
        Set(ByVal Value As Boolean)
            bModificarMonto = Value
        End Set
    End Property

    ''' <summary> Propiedad : ModificarMoneda </summary>
    Public Property ModificarMoneda() As Boolean
        Get
            Return bModificarMoneda
        End Get
        Set(ByVal Value As Boolean)
            bModificarMoneda = Value
        End Set
    End Property

    ''' <summary> Propiedad : ModificarOperacion </summary>
    Public Property ModificarOperacion() As Boolean
        Get
            Return bModificarOperacion
        End Get
        Set(ByVal Value As Boolean)
            bModificarOperacion = Value
        End Set
    End Property

    ''' <summary> Propiedad : ModificarPlan </summary>
    Public Property ModificarPlan() As Boolean
        Get
            Return bModificarPlan
        End Get
        Set(ByVal Value As Boolean)
            bModificarPlan = Value
        End Set
    End Property

    ''' <summary> Propiedad : ModificarCuota </summary>
    Public Property ModificarCuota() As Boolean
        Get
            Return bModificarCuota
        End Get
        Set(ByVal Value As Boolean)
            bModificarCuota = Value
        End Set
    End Property

    ''' <summary> Propiedad : AutorizarManual </summary>
    Public Property AutorizarManual() As Boolean
        Get
            Return bAutorizarManual
        End Get
        Set(ByVal Value As Boolean)
            ' Only ProcesarTarjeta forwards this flag.
            bAutorizarManual = Value
        End Set
    End Property

    ''' <summary> Propiedad : Operacion </summary>
    Public Property Operacion() As Int16
        Get
            Return nOperacion
        End Get
        Set(ByVal Value As Int16)
            ' RealizarConsulta and ProcesarTarjeta accept only 0, 1 or 2. With 1 they also send
            ' NroDocOriginal.
            nOperacion = Value
        End Set
    End Property

    ''' <summary> Propiedad : Monto </summary>
    Public Property Monto() As Decimal
        Get
            Return nMonto
        End Get
        Set(ByVal Value As Decimal)
            ' Overwritten with the component's amount after an approved RealizarConsulta or
            ' ProcesarTarjeta.
            nMonto = Value
        End Set
    End Property

    ''' <summary> Propiedad : MontoImp </summary>
    Public Property MontoImp() As Decimal
        Get
            Return nMontoImp
        End Get
        Set(ByVal Value As Decimal)
            ' Never sent to the component; only an approved RealizarConsulta sets it.
            nMontoImp = Value
        End Set
    End Property

    ''' <summary> Propiedad : Moneda </summary>
    Public Property Moneda() As Int16
        Get
            Return nMoneda
        End Get
        Set(ByVal Value As Int16)
            nMoneda = Value
        End Set
    End Property

    ''' <summary> Propiedad : Cuotas </summary>
    Public Property Cuotas() As Int16
        Get
            Return nCuotas
        End Get
        Set(ByVal Value As Int16)
            nCuotas = Value
        End Set
    End Property

    ''' <summary> Propiedad : Plan </summary>
    Public Property Plan() As Int16
        Get
            Return nPlan
        End Get
        Set(ByVal Value As Int16)
            nPlan = Value
        End Set
    End Property

    ''' <summary> Propiedad : TipoPlan </summary>
    Public Property TipoPlan() As Int16
        Get
            Return nTipoPlan
        End Get
        Set(ByVal Value As Int16)
            nTipoPlan = Value
        End Set
    End Property

    ''' <summary> Propiedad : IdTarjeta </summary>
    Public Property IdTarjeta() As Int16
        Get
            Return nIdTarjeta
        End Get
        Set(ByVal Value As Int16)
            ' Both request methods check the 0-99 range, and the component's value replaces it
            ' after approval or after a successful LeerTarjeta.
            nIdTarjeta = Value
        End Set
    End Property

    ''' <summary> Propiedad : Documento </summary>
    Public Property Documento() As String
        Get
            Return sNroDocumento
        End Get
        Set(ByVal Value As String)
            ' Only the parameterless ConfirmarTransaccion uses this value. Both request methods
            ' clear the component's Documento instead of sending it.
            sNroDocumento = Value
        End Set
    End Property

    ''' <summary> Propiedad : NroDocOriginal </summary>
    Public Property NroDocOriginal() As String
        Get
            Return sNroDocOriginal
        End Get
        Set(ByVal Value As String)
            ' Sent only when the operation sent to the component is 1.
            sNroDocOriginal = Value
        End Set
    End Property

    ''' <summary> Propiedad : NroDGI </summary>
    Public ReadOnly Property NroDGI() As String
        Get
            Return sNroDGI
        End Get
    End Property

    ''' <summary> Propiedad : NroFanFold </summary>
    Public WriteOnly Property NroFanFold() As String
        Set(ByVal Value As String)
            ' The field is cleared first, so any rejected or failing input leaves it empty.
            ' Example: "1234567" is numeric, trims to seven characters and becomes "123456". " 42
            ' " becomes "42". "12a" is not numeric and becomes "".
            sNroFanFold = ""
            Try
                If Not IsNumeric(Value) Then
                    Value = ""
                End If
                Value = Microsoft.VisualBasic.Trim(Value)
                If Value.Length > 6 Then
                    sNroFanFold = Microsoft.VisualBasic.Mid(Value, 1, 6)
                Else
                    sNroFanFold = Value
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary> Propiedad : ConsumidorFinal </summary>
    Public WriteOnly Property ConsumidorFinal() As Integer
        Set(ByVal Value As Integer)
            ' Forwarded only by RealizarConsulta.
            nConsumidorFinal = Value
        End Set
    End Property

    ''' <summary> Propiedad : Aprobado </summary>
    Public Property Aprobado() As Boolean
        Get
            Return bAprobado
        End Get
        Set(ByVal Value As Boolean)
            ' RealizarConsulta, ProcesarTarjeta and ConfirmarTransaccion reset it to False at the
            ' start and set it True only when the component approves or confirms.
            bAprobado = Value
        End Set
    End Property

    ''' <summary> Propiedad : Debito </summary>
    Public ReadOnly Property Debito() As Boolean
        Get
            ' Set after an approved request or a successful LeerTarjeta. Otherwise it keeps its
            ' previous value.
            Return bDebito
        End Get
    End Property

    ''' <summary> Propiedad : Respuesta </summary>
    Public ReadOnly Property Respuesta() As String
        Get
            Return sRespuesta
        End Get
    End Property

    ''' <summary> Propiedad : AutorizacionManual </summary>
    Public ReadOnly Property AutorizacionManual() As Boolean
        Get
            Return bAutorizacionManual
        End Get
    End Property

    ''' <summary> Propiedad : LecturaManual </summary>
    Public ReadOnly Property LecturaManual() As Boolean
        Get
            Return bLecturaManual
        End Get
    End Property

    ''' <summary> Propiedad : Tarjeta </summary>
    Public ReadOnly Property Tarjeta() As String
        Get
            Return sTarjeta
        End Get
    End Property

    ''' <summary> Propiedad : Titular </summary>
    Public ReadOnly Property Titular() As String
        Get
            Return sTitular
        End Get
    End Property

    ''' <summary> Propiedad : BandaTarjeta </summary>
    Public WriteOnly Property BandaTarjeta() As String
        Set(ByVal Value As String)
            ' Card input for ProcesarTarjeta. It is never cleared here, so the same value is sent
            ' again on later calls until the caller replaces it.
            sBandaTarjeta = Value
        End Set
    End Property

    ''' <summary> Propiedad : TrackI </summary>
    Public WriteOnly Property TrackI() As String
        Set(ByVal Value As String)
            sTrackI = Value
        End Set
    End Property

    ''' <summary> Propiedad : TrackII </summary>
    Public WriteOnly Property TrackII() As String
        Set(ByVal Value As String)
            sTrackII = Value
        End Set
    End Property

    ''' <summary> Propiedad : NroTarjeta </summary>
    Public Property NroTarjeta() As String
        Get
            Return sNroTarjeta
        End Get
        Set(ByVal Value As String)
            sNroTarjeta = Value
        End Set
    End Property

    ''' <summary> Propiedad : Vencimiento </summary>
    Public Property Vencimiento() As String
        Get
            Return sVencimiento
        End Get
        Set(ByVal Value As String)
            sVencimiento = Value
        End Set
    End Property

    ''' <summary> Propiedad : CVV </summary>
    Public WriteOnly Property CVV() As String
        Set(ByVal Value As String)
            ' Write-only and sent on each ProcesarTarjeta call until overwritten.
            sCVV = Value
        End Set
    End Property

    ''' <summary> Propiedad : CI </summary>
    Public Property CI() As String
        Get
            Return sCI
        End Get
        Set(ByVal Value As String)
            ' Sent by ProcesarTarjeta and replaced by the component's trimmed value after either
            ' request is approved.
            sCI = Value
        End Set
    End Property

    ''' <summary> Propiedad : Autorizacion </summary>
    Public ReadOnly Property Autorizacion() As String
        Get
            Return sAutorizacion
        End Get
    End Property

    ''' <summary> Propiedad : Lote </summary>
    Public ReadOnly Property Lote() As String
        Get
            Return sLote
        End Get
    End Property

    ''' <summary> Propiedad : Ticket </summary>
    Public ReadOnly Property Ticket() As String
        Get
            Return sTicket
        End Get
    End Property

    ''' <summary> Propiedad : CodComercio </summary>
    Public ReadOnly Property CodComercio() As String
        Get
            Return sCodComercio
        End Get
    End Property

    ''' <summary> Propiedad : IDTerminal </summary>
    Public ReadOnly Property IDTerminal() As String
        Get
            Return sIDTerminal
        End Get
    End Property

    ''' <summary> Propiedad : TextoAdicional </summary>
    Public ReadOnly Property TextoAdicional() As String
        Get
            Return sTextoAdicional
        End Get
    End Property

    ''' <summary> Propiedad : DevIVATexto </summary>
    Public ReadOnly Property DevIVATexto() As String
        Get
            Return sDevIVATexto
        End Get
    End Property

    ''' <summary> Propiedad : MontoImpTexto </summary>
    Public ReadOnly Property MontoImpTexto() As String
        Get
            Return sMontoImpTexto
        End Get
    End Property

    ''' <summary> Propiedad : ModoLecturaTexto </summary>
    Public ReadOnly Property ModoLecturaTexto() As String
        Get
            Return sModoLecturaTexto
        End Get
    End Property

    ''' <summary> Propiedad : TipoCuenta </summary>
    Public ReadOnly Property TipoCuenta() As String
        Get
            Return sTipoCuenta
        End Get
    End Property

    ''' <summary> Propiedad : NumeroCuenta </summary>
    Public ReadOnly Property NumeroCuenta() As String
        Get
            Return sNumeroCuenta
        End Get
    End Property

    ''' <summary> Propiedad : BancoCodigo </summary>
    Public ReadOnly Property BancoCodigo() As String
        Get
            Return sBancoCodigo
        End Get
    End Property

    ''' <summary> Propiedad : Imprime </summary>
    Public Property Imprime() As Boolean
        Get
            Return bImprime
        End Get
        Set(ByVal Value As Boolean)
            ' Printing options take effect only at instance creation in IniciarComponente.
            bImprime = Value
        End Set
    End Property

    ''' <summary> Propiedad : TipoImpresora </summary>
    Public Property TipoImpresora() As Int16
        Get
            Return nTipoImpresora
        End Get
        Set(ByVal Value As Int16)
            nTipoImpresora = Value
        End Set
    End Property

    ''' <summary> Propiedad : TipoImpresion </summary>
    Public Property TipoImpresion() As Integer
        Get
            Return nTipoImpresion
        End Get
        Set(ByVal Value As Integer)
            ' Sent on each RealizarConsulta call.
            nTipoImpresion = Value
        End Set
    End Property

    ''' <summary> Propiedad : ModeloImpresora </summary>
    Public Property ModeloImpresora() As Int16
        Get
            Return nModeloImpresora
        End Get
        Set(ByVal Value As Int16)
            nModeloImpresora = Value
        End Set
    End Property

    ''' <summary> Propiedad : NombreImpresora </summary>
    Public Property NombreImpresora() As String
        Get
            Return sNombreImpresora
        End Get
        Set(ByVal Value As String)
            sNombreImpresora = Value
        End Set
    End Property

    ''' <summary> Propiedad : Copias </summary>
    Public Property Copias() As Int16
        Get
            Return nCopias
        End Get
        Set(ByVal Value As Int16)
            nCopias = Value
        End Set
    End Property

    ''' <summary> Propiedad : Comercio </summary>
    Public Property Comercio() As String
        Get
            Return sComercio
        End Get
        Set(ByVal Value As String)
            sComercio = Value
        End Set
    End Property

    ''' <summary> Propiedad : DirTel </summary>
    Public Property DirTel() As String
        Get
            Return sDirTel
        End Get
        Set(ByVal Value As String)
            sDirTel = Value
        End Set
    End Property

    ''' <summary> Propiedad : RucComercio </summary>
    Public Property RucComercio() As String
        Get
            Return sRucComercio
        End Get
        Set(ByVal Value As String)
            sRucComercio = Value
        End Set
    End Property

#End Region

    Public Sub IniciarComponente()
        ' Creation and configuration happen only when no instance exists. A second call just logs
        ' and returns, leaving the first configuration in place.
        If IsNothing(ISOTransAct) Then
            ' If no class has the ProgID or full name TransAct.ISOTransAct, CreateObject throws.
            ' This method has no handler, so that exception reaches the caller.
            ISOTransAct = CreateObject("TransAct.ISOTransAct")
            TipoTS = ISOTransAct.GetType()
            GrabarLog("IniciarComponente - Iniciar Instancia ISOTransAct")
        Else
            GrabarLog("IniciarComponente - Utilizando Instancia ISOTransAct")
            Exit Sub
        End If

        'Datos de Configuración
        With ISOTransAct
            .Componente = True
            .PosicionX = nPosicionX
            .PosicionY = nPosicionY
            'Impresion
            .Imprime = bImprime
            .TipoImpresora = nTipoImpresora
            .ModeloImpresora = nModeloImpresora
            .NombreImpresora = sNombreImpresora
            .Copias = nCopias
            .Comercio = sComercio
            .RucComercio = sRucComercio
            .DirTel = sDirTel
            'Conexion control transaction
            .DireccionIP = sDireccionIP
            .RutaUDL = sRutaUDL
            .Empresa = sEmpresa
            .Deposito = sDeposito
            .Caja = sCaja

            .HabConfig = bHabConfig

            ' The component's own IniciarComponente runs after every configuration value above has
            ' been assigned, so new settings belong before this call.
            .IniciarComponente()
        End With

    End Sub

    Public Function RealizarConsulta() As Boolean
        ' Stays False on every path except an approved response. Early exits after a failed check
        ' also return False.
        Dim retorno As Boolean = False
        Dim strMsg As String
        ' Clearing the response and approval first means a call that stops early never reports a
        ' previous call's result.
        sRespuesta = ""
        bAprobado = False
        Try
            'Iniciar Componente ISOTransAct
            If IsNothing(ISOTransAct) Then
                sRespuesta = "No existe Instancia ISOTransAct"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If

            'Verificar Parametros de entrada
            If nIdTarjeta < 0 Or nIdTarjeta > 99 Then
                sRespuesta = "IdTarjeta especificado fuera de rango 0-99"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            If Not (nOperacion = 0 Or nOperacion = 1 Or nOperacion = 2) Then
                sRespuesta = "Operacion especificada nor corresponde, valor valido 0-1"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            If Not (nMoneda = 0 Or nMoneda = 1) Then
                sRespuesta = "Moneda especificada nor corresponde, valor valido 0-1"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            If nMonto < 0 Then
                sRespuesta = "Monto debe ser valor mayor a Cero"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            If nCuotas < 0 Or nCuotas > 99 Then
                sRespuesta = "Cuotas debe ser valor en rago 0-99"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            If nPlan < 0 Or nPlan > 9 Then
                sRespuesta = "Plan debe ser valor en rago 0-9"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            If nTipoPlan < 0 Or nTipoPlan > 9 Then
                sRespuesta = "Plan debe ser valor en rago 0-9"
                GrabarLog("RealizarConsulta - " & sRespuesta)
                Exit Function
            End If
            ' Records the currency code and then the amount under "Monto". For example, operation
            ' 0, currency 1, amount 150.50, 3 installments and plan 0 give "Op:0-Monto: 1
            ' 150.50-Cuotas: 3-Plan: 0-TipoPlan: 0", with the amount in the current culture's
            ' format.
            strMsg = "Op:" & nOperacion.ToString & "-Monto: " & nMoneda.ToString & " " & nMonto.ToString & "-Cuotas: " & nCuotas.ToString & "-Plan: " & nPlan.ToString & "-TipoPlan: " & nTipoPlan.ToString
            GrabarLog("RealizarConsulta - Autorizar Transaccion - " & strMsg)

            With ISOTransAct
                .SiempreVisible = False
                .ComHabilita = nComHabilita
                .ComProcesa = nComProcesa
                .Operacion = nOperacion
                .Monto = nMonto
                ' Compares the value just assigned on the component. For operations other than 1,
                ' DocumentoOriginal is not assigned, so whatever the instance already held stays
                ' there.
                If .Operacion = 1 Then      'Devolucion
                    .DocumentoOriginal = sNroDocOriginal
                End If
                .Moneda = nMoneda
                .ModificarMonto = bModificarMonto
                .ModificarMoneda = bModificarMoneda
                .ModificarOperacion = bModificarOperacion
                .ModificarPlan = bModificarPlan
                .ModificarCuota = bModificarCuota
                .Cuotas = nCuotas
                .Plan = nPlan
                .TipoPlan = nTipoPlan
                ' Card fields and Documento are blanked because ProcesarTarjeta and
                ' ConfirmarTransaccion set them on the same shared instance.
                .TrackII = ""
                .TrackI = ""
                .NroTarjeta = ""
                .Vencimiento = ""
                .IdTarjeta = nIdTarjeta
                .NroFanFold = sNroFanFold
                .ConsumidorFinal = nConsumidorFinal
                .TipoImpresion = nTipoImpresion
                .Documento = ""
                ' Runs synchronously; the results are read from the component's properties
                ' afterwards.
                .RealizarConsulta()
                ' On approval, amount, currency, installments and plan are read back from the
                ' component rather than kept from the request, so the properties reflect what the
                ' component reports. Outputs not copied here keep values from earlier calls.
                If .Aprobado Then
                    nMonto = .Monto
                    nMontoImp = .MontoImp
                    nMoneda = .Moneda
                    nCuotas = .Cuotas
                    nPlan = .Plan
                    nTipoPlan = .TipoPlan
                    sRespuesta = .Respuesta

                    bAutorizacionManual = .AutorizacionManual()
                    bLecturaManual = .LecturaManual()
                    sModoLecturaTexto = .ModoLecturaTexto()
                    sTitular = .Titular()
                    sTarjeta = .Tarjeta()
                    nIdTarjeta = .IdTarjeta
                    sNroTarjeta = .NroTarjeta()
                    sVencimiento = .Vencimiento()
                    sAutorizacion = .Autorizacion()
                    sLote = .Lote()
                    ' Ticket, CI and the account fields are trimmed of surrounding spaces as they
                    ' are copied; the other texts are stored as returned.
                    sTicket = Trim(.Ticket())
                    sCodComercio = .CodComercio()
                    sIDTerminal = .IDTerminal()
                    sTextoAdicional = .TextoAdicional()
                    sDevIVATexto = .DevIVATexto()
                    sMontoImpTexto = .MontoImpTexto()
                    ' Only this method updates NroDGI, ModoLecturaTexto, MontoImp and
                    ' MontoImpTexto.
                    sNroDGI = .NroDGI
                    sCI = Trim(.CI())
                    sTipoCuenta = Trim(.TipoCuenta())
                    sNumeroCuenta = Trim(.NumeroCuenta())
                    sBancoCodigo = Trim(.BancoCodigo())
                    bDebito = .Debito()
                    bAprobado = True
                    retorno = True
                    GrabarLog("RealizarConsulta - Respuesta : " & sRespuesta)
                Else 'Error al Autorizar Transaccion
                    ' On rejection only the response and additional text are refreshed. Card,
                    ' authorization and account fields still hold the last approved call's values.
                    sRespuesta = .Respuesta
                    sTextoAdicional = .TextoAdicional()
                    GrabarLog("RealizarConsulta - Respuesta : " & sRespuesta)
                End If
            End With
        Catch ex As Exception
            ' Any exception raised by the component or by late binding ends up here. The method
            ' then returns False with the exception text as Respuesta.
            sRespuesta = ex.Message
            GrabarLog("RealizarConsulta - Error : " & sRespuesta)
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Runs the same input checks as RealizarConsulta but sends caller-supplied card data instead
    ''' of blanking it. It does not send the Modificar flags, NroFanFold, ConsumidorFinal or
    ''' TipoImpresion.
    ''' </summary>
    Public Function ProcesarTarjeta() As Boolean
        Dim retorno As Boolean = False
        Dim strMsg As String
        sRespuesta = ""
        bAprobado = False
        Try
            'Iniciar Componente ISOTransAct
            If IsNothing(ISOTransAct) Then
                sRespuesta = "No existe Instancia ISOTransAct"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If

            'Verificar Parametros de entrada
            If nIdTarjeta < 0 Or nIdTarjeta > 99 Then
                sRespuesta = "IdTarjeta especificado fuera de rango 0-99"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            If Not (nOperacion = 0 Or nOperacion = 1 Or nOperacion = 2) Then
                sRespuesta = "Operacion especificada nor corresponde, valor valido 0-1"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            If Not (nMoneda = 0 Or nMoneda = 1) Then
                sRespuesta = "Moneda especificada nor corresponde, valor valido 0-1"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            If nMonto < 0 Then
                sRespuesta = "Monto debe ser valor mayor a Cero"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            If nCuotas < 0 Or nCuotas > 99 Then
                sRespuesta = "Cuotas debe ser valor en rago 0-99"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            If nPlan < 0 Or nPlan > 9 Then
                sRespuesta = "Plan debe ser valor en rago 0-9"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            If nTipoPlan < 0 Or nTipoPlan > 9 Then
                sRespuesta = "Plan debe ser valor en rago 0-9"
                GrabarLog("ProcesarTarjeta - " & sRespuesta)
                Exit Function
            End If
            strMsg = "Op:" & nOperacion.ToString & "-Monto: " & nMoneda.ToString & " " & nMonto.ToString & "-Cuotas: " & nCuotas.ToString & "-Plan: " & nPlan.ToString & "-TipoPlan: " & nTipoPlan.ToString
            GrabarLog("ProcesarTarjeta - Autorizar Transaccion - " & strMsg)

            With ISOTransAct
                .SiempreVisible = False
                .ComHabilita = nComHabilita
                .ComProcesa = nComProcesa
                .Operacion = nOperacion
                .Monto = nMonto
                If .Operacion = 1 Then      'Devolucion
                    .DocumentoOriginal = sNroDocOriginal
                End If
                .Moneda = nMoneda
                ' Unlike RealizarConsulta, this forwards the manual-authorization permission.
                .AutorizarManual = bAutorizarManual
                .Cuotas = nCuotas
                .Plan = nPlan
                .TipoPlan = nTipoPlan
                ' Stripe, tracks, number, expiry, CI and CVV go to the component exactly as the
                ' caller set them, including empty strings.
                .BandaTarjeta = sBandaTarjeta
                .TrackII = sTrackII
                .TrackI = sTrackI
                .NroTarjeta = sNroTarjeta
                .Vencimiento = sVencimiento
                .CI = sCI
                .CVV = sCVV
                .IdTarjeta = nIdTarjeta
                .Documento = ""
                ' Calls the component's ProcesarTarjeta; approval and results are then read from
                ' its properties as in RealizarConsulta.
                .ProcesarTarjeta()
                ' Currency, MontoImp, ModoLecturaTexto, NroDGI and MontoImpTexto are not read back
                ' here, so they keep the values from earlier calls.
                If .Aprobado Then
                    nMonto = .Monto
                    nCuotas = .Cuotas
                    nPlan = .Plan
                    nTipoPlan = .TipoPlan
                    sRespuesta = .Respuesta

                    bAutorizacionManual = .AutorizacionManual()
                    bLecturaManual = .LecturaManual()
                    sTitular = .Titular()
                    sTarjeta = .Tarjeta()
                    nIdTarjeta = .IdTarjeta
                    sNroTarjeta = .NroTarjeta()
                    sVencimiento = .Vencimiento()
                    sAutorizacion = .Autorizacion()
                    sLote = .Lote()
                    sTicket = Trim(.Ticket())
                    sCodComercio = .CodComercio()
                    sIDTerminal = .IDTerminal()
                    sTextoAdicional = .TextoAdicional()
                    sDevIVATexto = .DevIVATexto()
                    sCI = Trim(.CI())
                    sTipoCuenta = Trim(.TipoCuenta())
                    sNumeroCuenta = Trim(.NumeroCuenta())
                    sBancoCodigo = Trim(.BancoCodigo())
                    bDebito = .Debito()
                    bAprobado = True
                    retorno = True
                    GrabarLog("ProcesarTarjeta - Respuesta : " & sRespuesta)
                Else 'Error al Autorizar Transaccion
                    sRespuesta = .Respuesta
                    sTextoAdicional = .TextoAdicional()
                    GrabarLog("ProcesarTarjeta - Respuesta : " & sRespuesta)
                End If
            End With
        Catch ex As Exception
            sRespuesta = ex.Message
            GrabarLog("ProcesarTarjeta - Error : " & sRespuesta)
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Returns True only when the component's ConfirmarTransaccion reports success. The component's
    ''' message is left in Respuesta in both cases. Without an instance it returns False with the reason
    ''' in Respuesta.
    ''' </summary>
    Public Function ConfirmarTransaccion(ByVal NroDoc As String) As Boolean
        Dim retorno As Boolean = False
        sRespuesta = ""
        bAprobado = False
        Try
            If IsNothing(ISOTransAct) Then
                sRespuesta = "No existe Instancia ISOTransAct"
                GrabarLog("ConfirmarTransaccion - " & sRespuesta)
                Exit Function
            End If

            Dim strLog As String
            ' Logs "F" when the component reports a manual authorization and "L" otherwise,
            ' together with the component's current transaction and authorization values, before
            ' confirming.
            strLog = "Modo: " & IIf(ISOTransAct.AutorizacionManual, "F", "L") & "-Transaccion:" & ISOTransAct.Transaccion & "-Autoriz:" & ISOTransAct.Autorizacion & "-NroDoc:" & NroDoc
            GrabarLog("ConfirmarTransaccion - Procesar Confirmar - " & strLog)
            With ISOTransAct
                ' The document number must be on the component before its ConfirmarTransaccion
                ' runs.
                .Documento = NroDoc
                ' Success depends only on the Boolean returned by the component.
                If .ConfirmarTransaccion Then
                    bAprobado = True
                    sRespuesta = .Respuesta
                    GrabarLog("ConfirmarTransaccion - Respuesta : " & sRespuesta)
                    retorno = True
                Else
                    sRespuesta = .Respuesta
                    GrabarLog("ConfirmarTransaccion - Error al ConfirmarTransaccion : " & sRespuesta)
                End If

            End With
        Catch ex As Exception
            sRespuesta = ex.Message
            GrabarLog("ConfirmarTransaccion - Error : " & sRespuesta)
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Confirms using the value last assigned through the Documento property. For example, setting
    ''' Documento to "A-1001" and calling this passes "A-1001".
    ''' </summary>
    Public Function ConfirmarTransaccion() As Boolean
        Return ConfirmarTransaccion(sNroDocumento)
    End Function

    ''' <summary>
    ''' Returns nothing; the caller reads Respuesta for the outcome. Respuesta is not cleared first,
    ''' so when no instance exists it keeps its previous value.
    ''' </summary>
    Public Sub ProcesarCierre()
        Try
            If IsNothing(ISOTransAct) Then
                GrabarLog("ProcesarCierre - No existe Instancia ISOTransAct")
                Exit Sub
            End If

            GrabarLog("ProcesarCierre - Procesar Cierrre")
            With ISOTransAct
                ' Only ComProcesa and IdTarjeta are sent for the close; every other value comes
                ' from whatever the instance already holds.
                .ComProcesa = nComProcesa
                .IdTarjeta = nIdTarjeta
                .ProcesarCierre()
                ' The component's response is copied only after ProcesarCierre returns without an
                ' exception.
                sRespuesta = .Respuesta
            End With
        Catch ex As Exception
            sRespuesta = ex.Message
            GrabarLog("ProcesarCierre - Error : " & sRespuesta)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the component's LeerTarjeta does. It then copies card name, card id,
    ''' bank code and the debit flag, and leaves Aprobado untouched.
    ''' </summary>
    Public Function LeerTarjeta() As Boolean
        Dim retorno As Boolean = False
        sRespuesta = ""
        Try
            If IsNothing(ISOTransAct) Then
                GrabarLog("LeerTarjeta - No existe Instancia ISOTransAct")
                Exit Function
            End If
            GrabarLog("LeerTarjeta - Inciar Leer")
            With ISOTransAct
                .IdTarjeta = nIdTarjeta
                ' When the read fails, the local card fields keep their previous values and no
                ' message is stored.
                If .LeerTarjeta Then
                    sTarjeta = .Tarjeta
                    nIdTarjeta = .IdTarjeta
                    sBancoCodigo = .BancoCodigo
                    bDebito = .Debito
                    retorno = True
                End If
            End With
            GrabarLog("LeerTarjeta - Fin Leer")
        Catch ex As Exception
            sRespuesta = ex.Message
            GrabarLog("Leer Tarjeta - Error : " & sRespuesta)
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Returns True whenever the component's ImprimirTransaccion returns without throwing; any
    ''' value it returns is not inspected.
    ''' </summary>
    Public Function ImprimirTransaccion() As Boolean
        Dim retorno As Boolean = False
        sRespuesta = ""
        Try
            If IsNothing(ISOTransAct) Then
                GrabarLog("Imprimir Transaccion - No existe Instancia ISOTransAct")
                Exit Function
            End If
            With ISOTransAct
                .ImprimirTransaccion()
            End With
            GrabarLog("Imprimir Transaccion - Fin Imprimir")
            retorno = True
        Catch ex As Exception
            sRespuesta = ex.Message
            GrabarLog("ImprimirTransaccion - Error : " & sRespuesta)
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Both blocks swallow every exception, so Liberar never throws. The next IniciarComponente
    ''' then creates a new instance and pushes the current configuration.
    ''' </summary>
    Public Sub Liberar()
        Try
            ' If there is no instance or Terminar fails, the exception is discarded and the
            ' reference is still cleared below.
            ISOTransAct.Terminar()
        Catch ex As Exception

        End Try
        Try
            ' Clearing the reference is what makes IsNothing true again, so the operations refuse
            ' to run and IniciarComponente builds a new instance.
            ISOTransAct = Nothing
            TipoTS = Nothing
            GrabarLog("Liberar - Fin Instancia ISOTransAct")
            GC.Collect()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Logging is enabled by the presence of the file. If it does not exist, nothing is written and
    ''' no file is created. Any failure while writing is swallowed so logging never affects the
    ''' caller.
    ''' </summary>
    Private Sub GrabarLog(ByVal Mensaje As String)
        Dim ArchivoLOG As String
        Dim strLinea As String

        Try
            ArchivoLOG = "C:\TransAct\TransActVS2010.log"
            ' Creating the file switches logging on and deleting it switches logging off, without
            ' changing code.
            If Not File.Exists(ArchivoLOG) Then
                Exit Sub
            End If
            ' Each line reads "yyyy-MM-dd HH:mm:ss - VS1.3 - " followed by the message, with the
            ' date and time taken from the local clock.
            strLinea = Format(DateTime.Now, "yyyy-MM-dd") & " " & _
                   Format(DateTime.Now, "HH:mm:ss") & " - VS1.3 - " & Mensaje
            ' Opening with append set to True adds to the end of the file instead of replacing it,
            ' and the writer is closed after each line.
            Dim sw As StreamWriter = New StreamWriter(ArchivoLOG, True)
            sw.WriteLine(strLinea)
            sw.Close()
            sw = Nothing
        Catch ex As Exception
        End Try
    End Sub

End Class

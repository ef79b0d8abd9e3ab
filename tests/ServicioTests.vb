' Calls ImpresoraService over HTTP, started as Program starts it but on a free port, with the
' printer's driver stand-in loaded. The tests share the printer, so they run one after another.
Public Class ServicioTests
    ''' <summary>
    ''' The client and Base are shared. Base is computed once, when the class is first used, so all
    ''' tests talk to one server.
    ''' </summary>
    Private Shared ReadOnly Cliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(5)}
    Private Shared ReadOnly Base As String = Iniciar()

    Private Shared Function Iniciar() As String
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim url = $"http://localhost:{CType(libre.LocalEndpoint, IPEndPoint).Port}/"
        libre.Stop()
        Call New ImpresoraService(url).Start()
        Return url & "api/impresoraPNP/"
    End Function

    ' A POST when a body is given, else a GET.
    Private Shared Function Llamar(ruta As String, Optional cuerpo As String = Nothing,
                                   Optional token As String = "YOUR-SECURITY-TOKEN") As JObject
        ' An empty string is not Nothing, so "" still produces a POST with an empty body, which
        ' the invalid-input test relies on. The HTTP status is never checked; every reply is
        ' parsed as JSON.
        Dim pedido As New HttpRequestMessage(If(cuerpo Is Nothing, HttpMethod.Get, HttpMethod.Post), Base & ruta)
        If cuerpo IsNot Nothing Then pedido.Content = New StringContent(cuerpo)
        ' A token of Nothing sends no Authorization header at all.
        If token IsNot Nothing Then pedido.Headers.TryAddWithoutValidation("Authorization", token)
        Return JObject.Parse(Cliente.Send(pedido).Content.ReadAsStringAsync().Result)
    End Function

    Private Shared Sub AssertRespuesta(exito As Boolean, mensaje As String, respuesta As JObject)
        Assert.Equal(exito, CBool(respuesta("Success")))
        Assert.Equal(mensaje, CStr(respuesta("mensaje")))
    End Sub

    ' Makes the call, which must answer OK, and returns the lines it printed on the paper.
    Private Shared Function Imprime(ruta As String, Optional cuerpo As String = Nothing) As String()
        ' papel.txt is resolved against the current directory. Its length before the call is the
        ' point from which new text is cut, so only what this call printed is returned, split on
        ' LF with blank entries dropped. If the file is missing first, antes is 0 and the whole
        ' file counts.
        Dim antes = If(File.Exists("papel.txt"), File.ReadAllText("papel.txt").Length, 0)
        AssertRespuesta(True, "OK", Llamar(ruta, cuerpo))
        Return File.ReadAllText("papel.txt").Substring(antes).Split(vbLf, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Sub AbrirFactura()
        ' Port 1 is opened first so the invoice does not depend on port state left by another
        ' test.
        AssertRespuesta(True, "OK", Llamar("abrirPuerto/1"))
        AssertRespuesta(True, "OK", Llamar("abrirFactura", "{""razon"":""Cliente"",""rif"":""V-1""}"))
    End Sub

    ''' <summary>
    ''' 2 × 1.50 = 3.00, the amount the total and the X report below expect.
    ''' </summary>
    Private Const Pan As String = "{""descripcion"":""Pan"",""cantidad"":""2"",""monto"":""1.50"",""iva"":""16""}"

    <Fact>
    Public Sub AbrirPuertoPermiteImprimir()
        ' The close result is ignored; it only makes sure the open starts from a closed port.
        Llamar("cerrarPuerto")
        AssertRespuesta(True, "OK", Llamar("abrirPuerto/3"))
        Assert.Equal({"----- corte -----"}, Imprime("cortarPapel"))
    End Sub

    <Fact>
    Public Sub CerrarPuertoYLaRespuestaDelDriverQueNoEsOk()
        Llamar("abrirPuerto/1")
        AssertRespuesta(True, "OK", Llamar("cerrarPuerto"))
        AssertRespuesta(False, "Puerto cerrado", Llamar("abrirGaveta"))
    End Sub

    <Fact>
    Public Sub AbrirFacturaImprimeRazonYRif()
        Llamar("abrirPuerto/1")
        Assert.Equal({"FACTURA", "Bodega Luz", "RIF: J-1234"}, Imprime("abrirFactura", "{""razon"":""Bodega Luz"",""rif"":""J-1234""}"))
        ' Tests that open a document finish by totalizing it, so the next test can open a new one.
        Llamar("totalizarFactura")
    End Sub

    <Fact>
    Public Sub AgregarReneglon()
        AbrirFactura()
        Assert.Equal({"Pan", "2 x 1.50 IVA 16"}, Imprime("agregarReneglon", Pan))
        Llamar("totalizarFactura")
    End Sub

    <Fact>
    Public Sub SubtotalFiscalSumaLosRenglones()
        AbrirFactura()
        Imprime("agregarReneglon", Pan)
        Imprime("agregarReneglon", "{""descripcion"":""Leche"",""cantidad"":""1"",""monto"":""3"",""iva"":""8""}")
        ' The two lines are 2 × 1.50 = 3.00 and 1 × 3 = 3.00, for 6.00; the IVA rates do not enter
        ' the subtotal.
        Assert.Equal({"SUBTOTAL 6.00"}, Imprime("subtotalFiscal"))
        Llamar("totalizarFactura")
    End Sub

    <Fact>
    Public Sub TotalizarFacturaYUltimo()
        AbrirFactura()
        Imprime("agregarReneglon", Pan)
        Dim impreso = Imprime("totalizarFactura")
        Assert.Equal("TOTAL 3.00", impreso(0))
        ' ultimo answers Success true whatever the driver says.
        AssertRespuesta(True, impreso(1).Replace("DOCUMENTO ", ""), Llamar("ultimo"))
        Llamar("cerrarPuerto")
        ' With the port closed, the driver's message is still passed through.
        AssertRespuesta(True, "Puerto cerrado", Llamar("ultimo"))
    End Sub

    <Fact>
    Public Sub TextoFiscal()
        AbrirFactura()
        Assert.Equal({"Gracias por su compra"}, Imprime("textoFiscal", "{""texto"":""Gracias por su compra""}"))
        Llamar("totalizarFactura")
    End Sub

    <Fact>
    Public Sub DescuentoRestaDelTotal()
        AbrirFactura()
        Imprime("agregarReneglon", Pan)
        ' The discount prints as a negative amount, and the total drops from 3.00 to 2.50.
        Assert.Equal({"DESCUENTO 775 -0.50"}, Imprime("descuento", "{""barra"":""775"",""monto"":""0.50""}"))
        Assert.Equal("TOTAL 2.50", Imprime("totalizarFactura")(0))
    End Sub

    <Fact>
    Public Sub CodigoBarra()
        AbrirFactura()
        Assert.Equal({"BARRA 7591234"}, Imprime("codigoBarra", "{""texto"":""7591234""}"))
        Llamar("totalizarFactura")
    End Sub

    <Fact>
    Public Sub NotaCredito()
        Llamar("abrirPuerto/1")
        Assert.Equal({"NOTA DE CREDITO", "Ana", "RIF: V-9", "FACTURA: 15 MAQUINA: Z1", "FECHA: 01/12/2026 10:30"},
                     Imprime("notaCredito", "{""razon"":""Ana"",""rif"":""V-9"",""comprobante"":""15"",""maquina"":""Z1"",""fecha"":""01/12/2026"",""hora"":""10:30""}"))
        Llamar("totalizarFactura")
    End Sub

    <Fact>
    Public Sub StatusDiceElDocumentoAbierto()
        AbrirFactura()
        ' Success is false even though the query works. The message holds "F" while the invoice is
        ' open and "0" after totalizing.
        AssertRespuesta(False, "F", Llamar("status/D"))
        Llamar("totalizarFactura")
        AssertRespuesta(False, "0", Llamar("status/D"))
    End Sub

    <Fact>
    Public Sub AbrirDocNoFiscal()
        Llamar("abrirPuerto/1")
        Assert.Equal({"NO FISCAL"}, Imprime("abrirDocNoFiscal"))
        Llamar("cerrarDocNoFiscal")
    End Sub

    <Fact>
    Public Sub LineaNoFiscal()
        Llamar("abrirPuerto/1")
        Llamar("abrirDocNoFiscal")
        Assert.Equal({"Hola"}, Imprime("lineaNoFiscal", "{""texto"":""Hola""}"))
        Llamar("cerrarDocNoFiscal")
    End Sub

    <Fact>
    Public Sub CerrarDocNoFiscal()
        Llamar("abrirPuerto/1")
        Llamar("abrirDocNoFiscal")
        Assert.StartsWith("FIN NO FISCAL", Imprime("cerrarDocNoFiscal")(0))
        ' Once the non-fiscal document is closed, further lines are refused.
        AssertRespuesta(False, "No hay documento abierto", Llamar("lineaNoFiscal", "{""texto"":""Hola""}"))
    End Sub

    <Fact>
    Public Sub AbrirGaveta()
        Llamar("abrirPuerto/1")
        Assert.Equal({"[gaveta abierta]"}, Imprime("abrirGaveta"))
    End Sub

    <Fact>
    Public Sub Comando()
        Llamar("abrirPuerto/1")
        Assert.Equal({"COMANDO PJ3201"}, Imprime("comando", "{""comando"":""PJ3201""}"))
    End Sub

    <Fact>
    Public Sub CorteXCuentaLasVentas()
        Llamar("abrirPuerto/1")
        ' The Z report first resets the counters, so the X report counts only the one invoice made
        ' here.
        Imprime("corteZ")
        AbrirFactura()
        Imprime("agregarReneglon", Pan)
        Imprime("totalizarFactura")
        Assert.Equal({"REPORTE X", "DOCUMENTOS 1 VENTAS 3.00"}, Imprime("corteX"))
    End Sub

    <Fact>
    Public Sub CorteZReiniciaLasVentas()
        AbrirFactura()
        Imprime("agregarReneglon", Pan)
        Imprime("totalizarFactura")
        Assert.Equal("REPORTE Z", Imprime("corteZ")(0))
        Assert.Equal({"REPORTE X", "DOCUMENTOS 0 VENTAS 0.00"}, Imprime("corteX"))
    End Sub

    <Fact>
    Public Sub HealthNoPideToken()
        Assert.Equal("healthy", CStr(Llamar("health", token:=Nothing)("status")))
    End Sub

    <Fact>
    Public Sub SinTokenOConOtroNoAutoriza()
        AssertRespuesta(False, "No autorizado", Llamar("ultimo", token:=Nothing))
        ' Matching is exact, so the same value with a Bearer prefix is rejected.
        AssertRespuesta(False, "No autorizado", Llamar("ultimo", token:="Bearer YOUR-SECURITY-TOKEN"))
    End Sub

    <Fact>
    Public Sub EntradaInvalidaEsError()
        ' Both a non-numeric port and an empty body come back as JSON with Success false and an
        ' "Error: " prefix, not as a transport failure.
        Dim puerto = Llamar("abrirPuerto/x")
        Assert.False(CBool(puerto("Success")))
        Assert.StartsWith("Error: ", CStr(puerto("mensaje")))
        Dim vacio = Llamar("abrirFactura", "")
        Assert.False(CBool(vacio("Success")))
        Assert.StartsWith("Error: ", CStr(vacio("mensaje")))
    End Sub

    <Fact>
    Public Sub EndpointNoEncontrado()
        AssertRespuesta(False, "Endpoint no encontrado: GET /api/impresoraPNP/nada", Llamar("nada"))
        ' A known path called with the wrong method gets the same not-found reply as an unknown
        ' path.
        AssertRespuesta(False, "Endpoint no encontrado: GET /api/impresoraPNP/abrirFactura", Llamar("abrirFactura"))
        AssertRespuesta(False, "Endpoint no encontrado: POST /api/impresoraPNP/cerrarPuerto", Llamar("cerrarPuerto", "{}"))
    End Sub

    <Fact>
    Public Sub PreflightPermiteAuthorizationYElServicioSigueAtendiendo()
        ' The preflight must answer 200 with an empty body and allow Authorization. The health
        ' call afterwards shows the server keeps answering after an OPTIONS request.
        Dim pedido As New HttpRequestMessage(HttpMethod.Options, Base & "abrirFactura")
        pedido.Headers.Add("Origin", "http://caja.test")
        pedido.Headers.Add("Access-Control-Request-Headers", "authorization,content-type")
        Dim respuesta = Cliente.Send(pedido)
        Assert.Equal(HttpStatusCode.OK, respuesta.StatusCode)
        Assert.Equal("", respuesta.Content.ReadAsStringAsync().Result)
        Assert.Contains("Authorization", respuesta.Headers.GetValues("Access-Control-Allow-Headers").Single())
        Assert.Equal("healthy", CStr(Llamar("health")("status")))
    End Sub
End Class

' Exposes the functions of a native printer library as a JSON-over-HTTP service built on
' HttpListener. Start arms one asynchronous accept. Each request then goes to ProcesarSolicitud,
' which adds CORS headers, answers preflight requests and passes everything else to
' EjecutarComando. EjecutarComando routes on path and method, checks the Authorization header on
' every route except health, calls one native function and wraps its string result in a DTO. The
' accept is re-armed only after a reply is written, so requests are served one at a time, and the
' isRunning flag set by Start and cleared by Stop decides whether that loop continues.
Imports System
Imports System.Net
Imports System.Threading
Imports System.Text
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

''' <summary>
''' Holds one HttpListener for its whole life, and the prefix is fixed in the constructor, so
''' serving another URL needs a new instance.
''' </summary>
Public Class ImpresoraService
	#Region "Declaraciones"

	''' <summary>
	''' Compared directly against the Authorization header value. Read from the environment
	''' variable HELPERPRINTERPNP_TOKEN at start, or the placeholder below when it is not set.
	''' </summary>
	Private Shared ReadOnly SecurityToken As String = If(Environment.GetEnvironmentVariable("HELPERPRINTERPNP_TOKEN"), "YOUR-SECURITY-TOKEN")

	''' <summary>
	''' Every native entry point below takes and returns strings. The routes treat a return of
	''' exactly "OK" as success and pass any other text back to the client as the message.
	''' </summary>
	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFabrefiscal(ByVal Razon As String, ByVal RIF As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFtotal() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFrepz() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFrepx() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFrenglon(ByVal Descripcion As String, ByVal cantidad As String, ByVal monto As String, ByVal iva As String) As String
	End Function

	''' <summary>
	''' Declared with a String parameter, but the abrirPuerto route passes an Integer, which VB
	''' converts to its decimal text.
	''' </summary>
	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFabrepuerto(ByVal numero As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFcierrapuerto() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFDisplay950(ByVal edlinea As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFAbreNF() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFLineaNF(ByVal edlinea As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFCierraNF() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFDescuento(ByVal edbarra As String, ByVal monto As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFCortar() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFTfiscal(ByVal edlinea As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFparcial() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFSerial() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFtoteconomico() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFCancelaDoc(ByVal edlinea As String, ByVal monto As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFGaveta() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFDevolucion(ByVal razon As String, ByVal rif As String, ByVal comp As String, ByVal maqui As String, ByVal fecha As String, ByVal hora As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFSlipON() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFSLIPOFF() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFestatus(ByVal edlinea As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFreset() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFendoso(ByVal campo1 As String, ByVal campo2 As String, ByVal campo3 As String, ByVal tipoendoso As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFCheque2(ByVal mon As String, ByVal ben As String, ByVal fec As String, ByVal c1 As String, ByVal c2 As String, ByVal c3 As String, ByVal c4 As String, ByVal campo1 As String, ByVal campo2 As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFcambiofecha(ByVal edfecha As String, ByVal edhora As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFcambiatasa(ByVal t1 As String, ByVal t2 As String, ByVal t3 As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFBarra(ByVal edbarra As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFVoltea() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFLeereloj() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFrepMemNF(ByVal desf As String, ByVal hasf As String, ByVal modmem As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFRepMemoriaNumero(ByVal desn As String, ByVal hasn As String, ByVal modmem As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFCambtipoContrib(ByVal tip As String) As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFultimo() As String
	End Function

	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFTipoImp() As String
	End Function

	''' <summary>
	''' Reached through POST /comando, which passes the client's text through unchanged.
	''' </summary>
	<DllImport("PNPDLL.DLL")>
	Private Shared Function PFComando(ByVal comando As String) As String
	End Function

	#End Region

	#Region "DECLARACIONES DTO"

	''' <summary>
	''' The reply shape for almost every route; Success is computed by comparing the native result
	''' with "OK".
	''' </summary>
	Private Class RespuestaDTO
		Public Property Success As Boolean
		Public Property mensaje As String
	End Class

	''' <summary>
	''' Same shape as RespuestaDTO, but the ultimo route always sets Success to True.
	''' </summary>
	Private Class UltimoDTO
		Public Property Success As Boolean
		Public Property mensaje As String
	End Class

	''' <summary>
	''' Returned by the health route, which answers before the token check.
	''' </summary>
	Private Class HealthDTO
		Public Property status As String
		Public Property timestamp As String
	End Class

	''' <summary>
	''' Body of abrirFactura. JSON properties that are absent stay Nothing and are passed to the
	''' native call as such.
	''' </summary>
	Private Class FacturaDTO
		Public Property razon As String
		Public Property rif As String
	End Class

	''' <summary>
	''' Every field is a string passed through as text, so number and decimal formatting is whatever
	''' the client sends.
	''' </summary>
	Private Class ReneglonDTO
		Public Property descripcion As String
		Public Property cantidad As String
		Public Property monto As String
		Public Property iva As String
	End Class

	''' <summary>
	''' Shared by the textoFiscal, lineaNoFiscal and codigoBarra routes.
	''' </summary>
	Private Class TextoDTO
		Public Property texto As String
	End Class

	''' <summary>
	''' Body of notaCredito; its six fields map in order onto PFDevolucion's parameters.
	''' </summary>
	Private Class NotaCreditoDTO
		Public Property razon As String
		Public Property rif As String
		Public Property comprobante As String
		Public Property maquina As String
		Public Property fecha As String
		Public Property hora As String
	End Class

	Private Class ComandoDTO
		Public Property comando As String
	End Class

	Private Class DescuentoDTO
		Public Property barra As String
		Public Property monto As String
	End Class

	#End Region


	''' <summary>
	''' Created in the constructor and read by the accept callback, which receives it again through
	''' AsyncState.
	''' </summary>
	Private listener As HttpListener
	Private baseUrl As String
	''' <summary>
	''' Checked by the callback both before handling a request and before re-arming the accept.
	''' </summary>
	Private isRunning As Boolean


	Public Sub New(ByVal baseUrl As String)
		Me.baseUrl = baseUrl
		Me.listener = New HttpListener()
		Me.listener.Prefixes.Add(baseUrl)
	End Sub

	Public Sub Start()
		' Start throws if the prefix cannot be bound, and in that case isRunning is never set.
		Me.listener.Start()
		Me.isRunning = True

		' Only one accept is pending at any time; ProcesarSolicitud arms the next one when it
		' finishes.
		Me.listener.BeginGetContext(AddressOf ProcesarSolicitud, Me.listener)

	End Sub

	Public Sub [Stop]()
		' The flag is cleared before stopping. Stopping the listener completes the pending accept,
		' and the callback then sees False and returns without touching the closed listener.
		Me.isRunning = False
		If Me.listener.IsListening Then
			Me.listener.[Stop]()
		End If

	End Sub

	''' <summary>
	''' Runs on a thread-pool thread for each completed accept, and writes the whole reply before
	''' accepting the next request.
	''' </summary>
	Private Sub ProcesarSolicitud(ByVal asyncResult As IAsyncResult)
		Dim httpListener As HttpListener = DirectCast(asyncResult.AsyncState, HttpListener)

		' After Stop this return ends the loop, because no new BeginGetContext is issued.
		If Not Me.isRunning Then
			Return
		End If

		Dim response As HttpListenerResponse = Nothing
		Try
			' EndGetContext throws if the listener closed meanwhile. The Catch below handles that
			' while response is still Nothing.
			Dim context As HttpListenerContext = httpListener.EndGetContext(asyncResult)
			Dim request As HttpListenerRequest = context.Request
			response = context.Response

			' Added before any routing, so preflight, unauthorized, not-found and error replies
			' all carry the CORS headers.
			response.Headers.Add("Access-Control-Allow-Origin", "*")
			response.Headers.Add("Access-Control-Allow-Methods", "GET, POST, OPTIONS")
			response.Headers.Add("Access-Control-Allow-Headers", "Content-Type, Authorization")

			' Preflight requests are answered with no body and without checking the token. Exit Try
			' still reaches the re-arm below.
			If request.HttpMethod = "OPTIONS" Then
				response.StatusCode = 200
				response.Close()
				Exit Try
			End If

			' EjecutarComando catches its own exceptions and always returns JSON. The status code
			' therefore stays at its default of 200 even for failures, and clients must read
			' Success.
			Dim responseBody As String = EjecutarComando(request)

			' The length is the UTF-8 byte count, not the character count: "Año" is 3 characters
			' but 4 bytes.
			Dim responseBytes As Byte() = Encoding.UTF8.GetBytes(responseBody)
			response.ContentType = "application/json"
			response.ContentLength64 = responseBytes.Length
			response.OutputStream.Write(responseBytes, 0, responseBytes.Length)
			response.Close()

		Catch ex As Exception
			' Covers accept, routing and write failures. Abort drops the connection without
			' sending a body.
			Console.WriteLine(String.Format("Error en solicitud: {0}", ex.Message))
			If response IsNot Nothing Then response.Abort()
		End Try

		' Re-armed only after this request is done, so a slow native call holds back the next
		' client. If Stop ran during the request, the loop ends here.
		If Me.isRunning AndAlso httpListener.IsListening Then
			httpListener.BeginGetContext(AddressOf ProcesarSolicitud, httpListener)
		End If
	End Sub

	''' <summary>
	''' Checks run in this order: health, then the token, then the GET routes, then the POST routes,
	''' then a not-found reply. Every outcome, including exceptions, comes back as a JSON string.
	''' </summary>
	Private Function EjecutarComando(request As HttpListenerRequest) As String
		Try
			Dim ruta As String = request.Url.AbsolutePath
			Dim metodo As String = request.HttpMethod

			' Exact path match with no token required; the timestamp is local machine time.
			If ruta = "/api/impresoraPNP/health" Then
				Return JsonConvert.SerializeObject(New HealthDTO With {
																		.status = "healthy",
																		.timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
																	 })
			End If

			' An exact, case-sensitive comparison of the whole header value. A client sending
			' "Bearer X" passes only if the configured token itself is "Bearer X".
			Dim token As String = request.Headers("Authorization")
			If String.IsNullOrEmpty(token) OrElse token <> SecurityToken Then
				Return JsonConvert.SerializeObject(New RespuestaDTO With {
																			.Success = False,
																			.mensaje = "No autorizado"
																			 })
			End If

			If metodo = "GET" Then
				' The port number is whatever follows the prefix:
				' "/api/impresoraPNP/abrirPuerto/3" gives "3". Text that is empty or not numeric
				' makes Integer.Parse throw, and the client gets an "Error: ..." reply.
				If ruta.StartsWith("/api/impresoraPNP/abrirPuerto/") Then
					Dim numeroStr As String = ruta.Replace("/api/impresoraPNP/abrirPuerto/", "")
					Dim numero As Integer = Integer.Parse(numeroStr)
					' Parsing and converting back normalises the text, so "03" reaches the native
					' call as "3".
					Dim resultado = PFabrepuerto(numero)
					' The comparison is exact, so "ok" or "OK " yields Success False while mensaje
					' still shows the raw text.
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			 })

				ElseIf ruta = "/api/impresoraPNP/cerrarPuerto" Then
					Dim resultado = PFcierrapuerto()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/totalizarFactura" Then
					Dim resultado = PFtotal()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/subtotalFiscal" Then
					Dim resultado = PFparcial()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/abrirGaveta" Then
					Dim resultado = PFGaveta()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/corteX" Then
					Dim resultado = PFrepx()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/corteZ" Then
					Dim resultado = PFrepz()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/abrirDocNoFiscal" Then
					Dim resultado = PFAbreNF()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/cerrarDocNoFiscal" Then
					Dim resultado = PFCierraNF()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/cortarPapel" Then
					Dim resultado = PFCortar()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta.StartsWith("/api/impresoraPNP/status/") Then
					' The parameter is the raw remainder of AbsolutePath, which keeps
					' percent-escapes such as "%20" undecoded.
					Dim parametro As String = ruta.Replace("/api/impresoraPNP/status/", "")
					Dim resultado = PFestatus(parametro)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/ultimo" Then
					' Success is always True here, so a failure from the native call can be seen
					' only in mensaje.
					Dim resultado = PFultimo()
					Return JsonConvert.SerializeObject(New UltimoDTO With {
																				 .Success = True,
																				 .mensaje = resultado
																			  })

				ElseIf metodo = "GET" AndAlso ruta = "/api/impresoraPNP/detener" Then
					' The exit is delayed 500 ms on a background thread so this reply can be
					' written first. Environment.Exit then ends the process without calling Stop.
					Dim hilo As New Thread(Sub()
											   Thread.Sleep(500)
											   Environment.Exit(0)
										   End Sub)
					hilo.IsBackground = True
					hilo.Start()
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				.Success = True,
																				.mensaje = "Deteniendo servicio..."
																			 })
				End If
			End If

			' A GET on an unknown path skips this block and falls through to the not-found reply.
			If metodo = "POST" Then
				' The body is read before routing, so every POST consumes its body even when the
				' path is unknown.
				Dim body As String = LeerBody(request)

				If ruta = "/api/impresoraPNP/abrirFactura" Then
					' An empty body makes DeserializeObject return Nothing, so factura.razon
					' throws, and malformed JSON throws as well. Both end in the catch and produce
					' an "Error: ..." reply.
					Dim factura = JsonConvert.DeserializeObject(Of FacturaDTO)(body)
					Dim resultado = PFabrefiscal(factura.razon, factura.rif)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/agregarReneglon" Then
					Dim reneglon = JsonConvert.DeserializeObject(Of ReneglonDTO)(body)
					' The arguments follow the native declaration's order: descripcion, cantidad,
					' monto, iva.
					Dim resultado = PFrenglon(reneglon.descripcion, reneglon.cantidad, reneglon.monto, reneglon.iva)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/textoFiscal" Then
					Dim texto = JsonConvert.DeserializeObject(Of TextoDTO)(body)
					Dim resultado = PFTfiscal(texto.texto)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })


				ElseIf ruta = "/api/impresoraPNP/notaCredito" Then
					Dim textoNC = JsonConvert.DeserializeObject(Of NotaCreditoDTO)(body)
					' The arguments are passed in PFDevolucion's parameter order: razon, rif,
					' comprobante, maquina, fecha, hora.
					Dim resultado = PFDevolucion(textoNC.razon, textoNC.rif, textoNC.comprobante, textoNC.maquina, textoNC.fecha, textoNC.hora)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })


				ElseIf ruta = "/api/impresoraPNP/lineaNoFiscal" Then
					Dim texto = JsonConvert.DeserializeObject(Of TextoDTO)(body)
					Dim resultado = PFLineaNF(texto.texto)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })

				ElseIf ruta = "/api/impresoraPNP/comando" Then
					Dim comando = JsonConvert.DeserializeObject(Of ComandoDTO)(body)
					' The command text goes to the native library exactly as received.
					Dim resultado = PFComando(comando.comando)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })


				ElseIf ruta = "/api/impresoraPNP/descuento" Then
					Dim descuento = JsonConvert.DeserializeObject(Of DescuentoDTO)(body)
					' barra is passed as PFDescuento's first parameter, edbarra, and monto as its
					' second.
					Dim resultado = PFDescuento(descuento.barra, descuento.monto)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })


				ElseIf ruta = "/api/impresoraPNP/codigoBarra" Then
					Dim texto = JsonConvert.DeserializeObject(Of TextoDTO)(body)
					Dim resultado = PFBarra(texto.texto)
					Return JsonConvert.SerializeObject(New RespuestaDTO With {
																				 .Success = resultado="OK",
																				 .mensaje = resultado
																			  })
				End If
			End If

			' Reached by unknown paths, by known paths under the other method (for example POST
			' /corteX), and by any method other than GET and POST.
			Dim respuestaNoEncontrado As New RespuestaDTO()
			respuestaNoEncontrado.Success = False
			respuestaNoEncontrado.mensaje = String.Format("Endpoint no encontrado: {0} {1}", metodo, ruta)
			Return JsonConvert.SerializeObject(respuestaNoEncontrado)


		Catch ex As Exception
			' Any exception, including parse errors and missing body fields, becomes Success False
			' with the exception message.
			Dim errorResponse As New RespuestaDTO()
			errorResponse.Success = False
			errorResponse.mensaje = String.Format("Error: {0}", ex.Message)
			Return JsonConvert.SerializeObject(errorResponse)
		End Try
	End Function

	''' <summary>
	''' Decodes the body using the request's declared ContentEncoding, and disposing the reader
	''' after the full read also closes the input stream.
	''' </summary>
	Private Function LeerBody(ByVal request As HttpListenerRequest) As String
		Using reader As New System.IO.StreamReader(request.InputStream, request.ContentEncoding)
			Return reader.ReadToEnd()
		End Using
	End Function


End Class

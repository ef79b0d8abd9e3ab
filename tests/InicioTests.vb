' Starts the built program as its own process, on its own port 7035, in a folder of its own, with
' a token of its own.
Public Class InicioTests
    ''' <summary>
    ''' Runs the service assembly copied beside the test assembly through the dotnet host. The
    ''' working directory is the given folder, which is where the tests then look for
    ''' HelperPrinterPNPService.log. The token goes in through the HELPERPRINTERPNP_TOKEN
    ''' environment variable, and the stop request must send that same value.
    ''' </summary>
    Private Shared Function Iniciar(carpeta As String) As Process
        Dim programa = Path.Combine(AppContext.BaseDirectory, "HelperPrinterPNPService.dll")
        Dim inicio As New ProcessStartInfo("dotnet", programa) With {.WorkingDirectory = carpeta}
        inicio.Environment("HELPERPRINTERPNP_TOKEN") = "token-de-prueba"
        Return Process.Start(inicio)
    End Function

    ' Waits until the service answers health, and returns its status.
    Private Shared Function Salud(cliente As HttpClient) As String
        ' Tries up to 50 times with 200 ms pauses, which is about 10 seconds of waiting plus each
        ' request's own time. A refused connection surfaces through .Result as an
        ' AggregateException and is retried. Other exceptions, such as a body that is not JSON,
        ' propagate at once. After the last try it returns Nothing, which makes the caller's
        ' "healthy" assertion fail.
        For intento = 1 To 50
            Try
                Return CStr(JObject.Parse(cliente.GetStringAsync("http://localhost:7035/api/impresoraPNP/health").Result)("status"))
            Catch ex As AggregateException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub UnaSolaInstanciaAtiendeYSeDetiene()
        ' Each test gets a fresh temporary folder, so the log it reads holds only lines written by
        ' the processes started here, and the count of start lines below is not inflated by
        ' earlier runs.
        Dim carpeta = Directory.CreateTempSubdirectory().FullName
        Dim primero = Iniciar(carpeta)
        Try
            Using cliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(5)}
                Assert.Equal("healthy", Salud(cliente))

                ' The second process shares the folder and port 7035 and must exit on its own
                ' within 5 seconds. The log must still hold exactly one start line, and its first
                ' line must carry the first process's PID.
                Dim segundo = Iniciar(carpeta)
                Assert.True(segundo.WaitForExit(5000))
                Dim log = File.ReadAllLines(Path.Combine(carpeta, "HelperPrinterPNPService.log"))
                Assert.Single(log, Function(linea) linea.Contains("Servicio iniciado"))
                Assert.EndsWith($"Servicio iniciado en http://localhost:7035/ - PID: {primero.Id}", log(0))

                Dim pedido As New HttpRequestMessage(HttpMethod.Get, "http://localhost:7035/api/impresoraPNP/detener")
                pedido.Headers.TryAddWithoutValidation("Authorization", "token-de-prueba")
                ' The token is sent raw, without a Bearer scheme. The reply is compared as an
                ' exact string, so key order, casing and spacing all matter.
                Dim respuesta = cliente.Send(pedido).Content.ReadAsStringAsync().Result
                Assert.Equal("{""Success"":true,""mensaje"":""Deteniendo servicio...""}", respuesta)
                Assert.True(primero.WaitForExit(5000))
                Assert.EndsWith("Servicio detenido", File.ReadAllLines(Path.Combine(carpeta, "HelperPrinterPNPService.log")).Last())
            End Using
        Finally
            ' Both tests use port 7035, so a process left running after a failed assertion is
            ' killed here rather than left holding the port.
            If Not primero.HasExited Then primero.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SigtermDetieneElServicio()
        Dim carpeta = Directory.CreateTempSubdirectory().FullName
        Dim proceso = Iniciar(carpeta)
        Try
            Using cliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(5)}
                Assert.Equal("healthy", Salud(cliente))
            End Using
            ' The signal is sent through sh, so this test needs a Unix shell. The service must
            ' exit within 5 seconds and still write its stop line.
            Process.Start("sh", {"-c", $"kill -TERM {proceso.Id}"}).WaitForExit()
            Assert.True(proceso.WaitForExit(5000))
            Assert.EndsWith("Servicio detenido", File.ReadAllLines(Path.Combine(carpeta, "HelperPrinterPNPService.log")).Last())
        Finally
            If Not proceso.HasExited Then proceso.Kill()
        End Try
    End Sub
End Class

' Starts the built program as its own process, on its own port 7035, in a folder of its own.
Public Class InicioTests
    Private Shared Function Iniciar(carpeta As String) As Process
        Dim programa = Path.Combine(AppContext.BaseDirectory, "HelperPrinterPNPService.dll")
        Return Process.Start(New ProcessStartInfo("dotnet", programa) With {.WorkingDirectory = carpeta})
    End Function

    <Fact>
    Public Sub UnaSolaInstanciaAtiendeYSeDetiene()
        Dim carpeta = Directory.CreateTempSubdirectory().FullName
        Dim primero = Iniciar(carpeta)
        Try
            Using cliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(5)}
                Dim salud As JObject = Nothing
                For intento = 1 To 50
                    Try
                        salud = JObject.Parse(cliente.GetStringAsync("http://localhost:7035/api/impresoraPNP/health").Result)
                        Exit For
                    Catch ex As AggregateException
                        Threading.Thread.Sleep(200)
                    End Try
                Next
                Assert.Equal("healthy", CStr(salud?("status")))

                Dim segundo = Iniciar(carpeta)
                Assert.True(segundo.WaitForExit(5000))
                Dim log = File.ReadAllLines(Path.Combine(carpeta, "HelperPrinterPNPService.log"))
                Assert.Single(log, Function(linea) linea.Contains("Servicio iniciado"))
                Assert.EndsWith($"Servicio iniciado en http://localhost:7035/ - PID: {primero.Id}", log(0))

                Dim pedido As New HttpRequestMessage(HttpMethod.Get, "http://localhost:7035/api/impresoraPNP/detener")
                pedido.Headers.TryAddWithoutValidation("Authorization", "YOUR-SECURITY-TOKEN")
                Dim respuesta = cliente.Send(pedido).Content.ReadAsStringAsync().Result
                Assert.Equal("{""Success"":true,""mensaje"":""Deteniendo servicio...""}", respuesta)
                Assert.True(primero.WaitForExit(5000))
            End Using
        Finally
            If Not primero.HasExited Then primero.Kill()
        End Try
    End Sub
End Class

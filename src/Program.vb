' Runs an ImpresoraService at a fixed local URL as a single-instance process, holding a named
' global mutex for the whole run. Main starts the service, then blocks until Ctrl+C, SIGTERM or
' process exit sets a shared AutoResetEvent. The Finally block then stops the service, releases
' the mutex and logs. A ManualResetEvent set at the end of Finally lets the ProcessExit handler
' wait for that cleanup. Startup errors are logged rather than rethrown.
Imports System.Threading
Imports System.IO

Public Class Program
    Private Shared service As ImpresoraService = Nothing
    Private Shared isRunning As Boolean = True
    Private Shared baseUrl As String = "http://localhost:7035/"
    Private Shared mutex As Mutex = Nothing
    Private Shared mutexName As String = "Global\HelperPrinterPNPService_Mutex"
    Private Shared terminacion As PosixSignalRegistration = Nothing

    <STAThread>
    Public Shared Sub Main()
        ' Crear mutex para evitar múltiples instancias
        Dim createdNew As Boolean = False
        ' Requests initial ownership, so when createdNew is True this thread holds the mutex and
        ' can later release it in Finally.
        mutex = New Mutex(True, mutexName, createdNew)

        If Not createdNew Then
            ' A second launch exits here without starting the service or writing to the log.
            Return
        End If

        ' Set once Main's Finally has run, so ProcessExit (as on Environment.Exit) can wait for it.
        Dim detenido As New ManualResetEvent(False)
        Try
            service = New ImpresoraService(baseUrl)
            service.Start()

            EscribirLog($"Servicio iniciado en {baseUrl} - PID: {Process.GetCurrentProcess().Id}")

            ' Manejar señales de terminación
            Dim waitHandle As New AutoResetEvent(False)
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(sender As Object, e As EventArgs)
                                                                isRunning = False
                                                                waitHandle.Set()
                                                                ' Holds the exit handler until Finally sets
                                                                ' detenido, so the runtime does not finish exiting
                                                                ' before Stop and the last log line have run.
                                                                detenido.WaitOne()
                                                            End Sub
            AddHandler Console.CancelKeyPress, Sub(sender As Object, e As ConsoleCancelEventArgs)
                                                   ' Cancelling stops the default termination, so Main
                                                   ' wakes and runs its Finally cleanup instead of the
                                                   ' process ending abruptly.
                                                   e.Cancel = True
                                                   isRunning = False
                                                   waitHandle.Set()
                                               End Sub
            ' SIGTERM does not raise ProcessExit, so it is cancelled here like Ctrl+C.
            terminacion = PosixSignalRegistration.Create(PosixSignal.SIGTERM, Sub(contexto As PosixSignalContext)
                                                                                  contexto.Cancel = True
                                                                                  isRunning = False
                                                                                  waitHandle.Set()
                                                                              End Sub)

            ' Blocks Main until a handler signals.
            waitHandle.WaitOne()

        Catch ex As Exception
            EscribirLog($"ERROR FATAL: {ex.Message}")
        Finally
            If service IsNot Nothing Then
                service.Stop()
            End If
            If mutex IsNot Nothing Then
                ' Released before Dispose, by the same thread that acquired it.
                mutex.ReleaseMutex()
                mutex.Dispose()
            End If
            EscribirLog("Servicio detenido")
            detenido.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to a log file relative to the current directory; any write error
    ''' is swallowed so logging cannot interrupt startup or shutdown.
    ''' </summary>
    Private Shared Sub EscribirLog(ByVal mensaje As String)
        Try
            Dim rutaLog As String = "HelperPrinterPNPService.log"
            Using writer As New StreamWriter(rutaLog, True)
                writer.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {mensaje}")
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class

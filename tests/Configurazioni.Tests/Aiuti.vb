Imports System.Windows.Forms
Imports Xunit

' The tests share the process's message boxes, proxy setting and culture, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Aiuti

    ''' <summary>
    ''' A ConfigurazioniSoftware on a new, empty working folder.
    ''' </summary>
    Function NuovaConfigurazione() As ConfigurazioniSoftware
        Return New ConfigurazioniSoftware(IO.Path.Combine(IO.Path.GetTempPath(), "configurazioni-" & Guid.NewGuid.ToString("N")))
    End Function

End Module

''' <summary>
''' While it lives, answers each message box that opens with the next of the given answers (OK once
''' they run out) and keeps the boxes' texts.
''' </summary>
Friend Class RispostaMessaggi
    Implements IDisposable

    Public ReadOnly Testi As New List(Of String)
    Private ReadOnly Risposte As Queue(Of DialogResult)
    Private ReadOnly Attivo As New Threading.ManualResetEventSlim(True)
    Private ReadOnly Osservatore As Threading.Thread

    Public Sub New(ParamArray Risposte() As DialogResult)
        Me.Risposte = New Queue(Of DialogResult)(Risposte)
        Osservatore = New Threading.Thread(AddressOf Osserva) With {.IsBackground = True}
        Osservatore.Start()
    End Sub

    Private Sub Osserva()
        Dim Chiusi As New HashSet(Of Form)
        Dim CampoTesto = GetType(MessageBox).Assembly.GetType("System.Windows.Forms.MessageBox+MessageBoxForm").GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Do While Attivo.IsSet
            Threading.Thread.Sleep(50)
            Try
                For Each Finestra As Form In Application.OpenForms.Cast(Of Form).ToList
                    If Chiusi.Contains(Finestra) OrElse Not Finestra.IsHandleCreated OrElse Not Finestra.Visible Then Continue For
                    Dim Risposta As DialogResult = If(Risposte.Count > 0, Risposte.Peek, DialogResult.OK)
                    ' The text is kept before the box closes, so the caller finds it once the box returns.
                    SyncLock Testi
                        Testi.Add(CStr(CampoTesto.GetValue(Finestra)))
                    End SyncLock
                    Finestra.Invoke(Sub() Finestra.DialogResult = Risposta)
                    If Risposte.Count > 0 Then Risposte.Dequeue()
                    Chiusi.Add(Finestra)
                Next
            Catch ex As InvalidOperationException
                ' The form list changed or a window was not ready: look again.
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Attivo.Reset()
        Osservatore.Join()
    End Sub

End Class

''' <summary>
''' Runs one of the stand-ins of stubs/ (built beside the tests) on a free port of 127.0.0.1 until
''' Dispose, and keeps the lines it writes (the first says that it listens).
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Public ReadOnly Porta As Integer
    Private ReadOnly Processo As Process
    Private ReadOnly Uscita As New List(Of String)

    Public Sub New(Programma As String, ParamArray Argomenti() As String)
        Dim Libera As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Libera.Start()
        Porta = DirectCast(Libera.LocalEndpoint, Net.IPEndPoint).Port
        Libera.Stop()
        Dim Avvio As New ProcessStartInfo("mono", String.Join(" ", {IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Programma & ".exe"), Porta.ToString}.Concat(Argomenti))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Processo = Process.Start(Avvio)
        AddHandler Processo.OutputDataReceived, Sub(s, e)
                                                    If e.Data Is Nothing Then Return
                                                    SyncLock Uscita
                                                        Uscita.Add(e.Data)
                                                    End SyncLock
                                                End Sub
        Processo.BeginOutputReadLine()
        Do While Righe.Count = 0
            If Processo.HasExited Then Throw New InvalidOperationException(Programma & " did not start")
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public ReadOnly Property Righe As List(Of String)
        Get
            SyncLock Uscita
                Return Uscita.ToList
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Processo.Kill()
        Processo.WaitForExit()
    End Sub

End Class

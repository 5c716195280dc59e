Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built programs under mono as processes, as the business application does.
''' </summary>
Module Programas
    Public ReadOnly Raiz As String = BuscarRaiz(AppContext.BaseDirectory)
    ' The test's own output folder is bin/<Config>/net10.0: the parts are built in the same Config.
    Private ReadOnly Config As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name

    Private Function BuscarRaiz(carpeta As String) As String
        Do Until File.Exists(Path.Combine(carpeta, "Security.slnx"))
            carpeta = Path.GetDirectoryName(carpeta.TrimEnd("/"c))
        Loop
        Return carpeta
    End Function

    Function Exe(parte As String, nombre As String) As String
        Return Path.Combine(Raiz, parte, "src", "bin", Config, "net48", nombre & ".exe")
    End Function

    Function CarpetaNueva() As String
        Dim carpeta = Path.Combine(Path.GetTempPath(), "security-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>
    ''' Starts mono on the exe and waits for it; with pulsarIntro, Return is pressed on the
    ''' display every second to answer the program's message boxes.
    ''' </summary>
    Sub Ejecutar(exe As String, argumentos As String, Optional pulsarIntro As Boolean = False, Optional entorno As Dictionary(Of String, String) = Nothing)
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & argumentos) With {.UseShellExecute = False}
        psi.Environment("MONO_IOMAP") = "all"
        If entorno IsNot Nothing Then
            For Each par In entorno
                psi.Environment(par.Key) = par.Value
            Next
        End If
        Using proceso = Process.Start(psi)
            Dim limite = Date.Now.AddSeconds(120)
            Do Until proceso.WaitForExit(1000)
                If Date.Now > limite Then proceso.Kill() : Throw New TimeoutException(exe)
                If pulsarIntro Then Process.Start("xdotool", "key Return").WaitForExit()
            Loop
        End Using
    End Sub

    Function PuertoLibre() As Integer
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        PuertoLibre = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
    End Function

    ''' <summary>
    ''' Starts a Python module as a server on the loopback port and waits until it answers.
    ''' </summary>
    Function ArrancarServidor(puerto As Integer, ParamArray argumentos As String()) As Process
        Dim servidor = Process.Start("/usr/bin/python3", {"-m"}.Concat(argumentos))
        Do
            Threading.Thread.Sleep(200)
            Try
                Using New TcpClient("127.0.0.1", puerto)
                End Using
                Return servidor
            Catch ex As SocketException
            End Try
        Loop
    End Function
End Module

' Stand-in for the command interface of the model-railway simulation (MBS), not the simulation.
' It serves the layout on 127.0.0.1:31285, one connection after another, and reads its console.
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Answers each line of a connection with one line, on a background thread, and prints each
''' command with its answer.
''' </summary>
Public Class Server
    Public Anlage As Anlage
    Private Listener As TcpListener
    Private Verbindung As TcpClient

    Public Sub New(ByVal Anlage As Anlage, Optional ByVal Port As Integer = 31285)
        Me.Anlage = Anlage
        Listener = New TcpListener(IPAddress.Loopback, Port)
    End Sub

    Public Sub Starten()
        Listener.Start()
        Dim t As New Threading.Thread(AddressOf Bedienen)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Stops serving and drops the open connection, as the simulation does when it quits.
    ''' </summary>
    Public Sub Beenden()
        Listener.Stop()
        Verbindung?.Close()
    End Sub

    Private Sub Bedienen()
        Dim Kommando, Antwort As String
        Do
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
                Verbindung = Client
            Catch ex As Exception ' Beenden
                Exit Sub
            End Try
            Try
                Using Client
                    Dim Leser As New IO.StreamReader(Client.GetStream())
                    Dim Schreiber As New IO.StreamWriter(Client.GetStream())
                    Do
                        Kommando = Leser.ReadLine()
                        If Kommando Is Nothing Then Exit Do
                        Antwort = Anlage.Antwort(Kommando)
                        Console.WriteLine(Kommando & " -> " & Antwort)
                        Schreiber.WriteLine(Antwort)
                        Schreiber.Flush()
                    Loop
                End Using
            Catch ex As Exception ' Verbindung abgebrochen
                Console.WriteLine(ex.Message)
            End Try
        Loop
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        If args.Length <> 1 Then
            Console.WriteLine("Aufruf: MBSStub.exe ANLAGE.txt")
            Return
        End If
        Dim Anlage As Anlage = Anlage.Laden(args(0))
        Dim Server As New Server(Anlage)
        Server.Starten()
        Console.WriteLine("Stand-in der MBS-Schnittstelle auf 127.0.0.1:31285. " & Anlage.Konsole(""))
        Dim Zeile As String = Console.ReadLine()
        Do Until Zeile Is Nothing
            Console.WriteLine(Anlage.Konsole(Zeile))
            Zeile = Console.ReadLine()
        Loop
        ' Without a console it goes on serving.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

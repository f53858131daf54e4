' Keeps one TCP command connection and an optional event connection to a server, and reports
' results through shared module fields rather than return values alone. Connect opens the streams
' and starts GetEvent on a background thread, which hands each event line to EventDelegat;
' Disconnect closes them and stops that thread. Send_Command writes one line and reads one reply
' whose first ';' field is the result code. Send_CommandGroup brackets commands between "10" and
' "11" and reads the group's replies only at "11", into CGAall. ReadData takes the ports,
' directory and locale from the command line.
Imports System.Windows.Forms
Imports System.Net.Sockets
Module Clients
    Private C_Client As TcpClient
    Private E_Client As TcpClient
    Private C_Stream As NetworkStream
    Private E_Stream As NetworkStream
    ''' <summary>
    ''' True while no connection is open; all send paths refuse while it is set, and GetEvent stops
    ''' looping once it turns True.
    ''' </summary>
    Private Clients_End As Boolean = True
    Private C_Write As System.IO.StreamWriter
    Private C_Read As System.IO.StreamReader
    Private E_Read As System.IO.StreamReader
    Private EventThread As Threading.Thread
    ''' <summary>
    ''' Number taken from the first field after the code in the first reply to "11"; it sets how
    ''' many further lines are read.
    ''' </summary>
    Private Answers As Integer
    ''' <summary>
    ''' CE_Error, ResultCode, ResultLength and C_Parameter describe the last call, and callers read
    ''' them after the Boolean result; ResultCode "1" means success.
    ''' </summary>
    Public CE_Error As Exception
    Public ResultCode As String
    Public ResultLength As Integer
    ''' <summary>
    ''' True between a successful "10" and the "11" of Send_CommandGroup; while set, Send_Command
    ''' refuses every command.
    ''' </summary>
    Public Group As Boolean = False
    Public C_Parameter As New List(Of String)
    ''' <summary>
    ''' Working value reused for each group reply; GAnswer is a structure, so each Add stores a
    ''' copy, and a new list is made per line, so stored entries never share one.
    ''' </summary>
    Public CGOne As GAnswer
    Public CGAall As New List(Of GAnswer)
    Public DataDir As String = "" ' Datenverzeichnis
    Public Locale As String = "de-DE" ' Formatierung Dezimalzahlen
    ''' <summary>
    ''' Kept as strings because ReadData copies them straight from the command line; Connect
    ''' converts them to integers when IsPlugin is set.
    ''' </summary>
    Public CommandPort As String = "31285" ' Port für Senden Kommandos
    Public EventPort As String = "31286" ' Port für das Lesen von Events
    Public OptionFile As String = "Ini.xml" ' Optionen-Datei
    Public IsPlugin As Boolean = False ' =wenn das Programm als Plugin laufen soll
    Public MakeFile As Boolean = False
    Public AlsoEvents As Boolean = True
    Public AutoConnect As Boolean = True

    Public Structure GAnswer
        Public ResultLength As Integer
        Public C_Parameter As List(Of String)
    End Structure
    ''' <summary>
    ''' EventDelegat must be assigned before Connect with AlsoEvents set, since GetEvent invokes it
    ''' for every line read.
    ''' </summary>
    Public Delegate Sub MBSEDelegate(ByVal EText As String)
    Public EventDelegat As MBSEDelegate

    'Schnittstellen-Funktionen'''''''''''''''''''''''''''''''''''''
    Public Function Connect(Optional ByVal IP As String = "127.0.0.1",
                            Optional ByVal Port1 As Integer = 31285,
                            Optional ByVal Port2 As Integer = 31286) As Boolean
        ' As a plugin, the ports from ReadData replace the arguments, so the caller's Port1 and
        ' Port2 are ignored.
        If IsPlugin Then
            Port1 = CommandPort
            Port2 = EventPort
        End If
        C_Client = New TcpClient
        E_Client = New TcpClient
        ' The command link is opened first; if it or the event link fails, the exception is kept
        ' in CE_Error, False is returned and Clients_End is left unchanged.
        Try
            C_Client.Connect(IP, Port1)
            C_Stream = C_Client.GetStream()
            C_Write = New System.IO.StreamWriter(C_Stream)
            C_Read = New System.IO.StreamReader(C_Stream)
            ' With AlsoEvents False the event client is created but never connected, and no event
            ' thread starts.
            If AlsoEvents Then
                E_Client.Connect(IP, Port2)
                E_Stream = E_Client.GetStream()
                E_Read = New System.IO.StreamReader(E_Stream)
            End If
        Catch ex As Exception
            CE_Error = ex
            C_Client.Close()
            Connect = False
            Exit Function
        End Try

        ' Cleared before the event thread starts, because its loop runs only while it is False.
        Clients_End = False
        If AlsoEvents Then
            EventThread = New System.Threading.Thread(AddressOf GetEvent)
            ' A background thread does not keep the process alive once the main form has closed.
            EventThread.IsBackground = True
            EventThread.Start()
        End If
        Connect = True
    End Function

    Public Function Disconnect() As Boolean
        ' Set before anything is closed, so send calls refuse at once and the event loop does not
        ' begin another read.
        Clients_End = True
        ' Without a Connect, or after a failed one, some of these are still Nothing.
        C_Client?.Close()
        C_Stream?.Close()
        C_Write?.Close()
        C_Read?.Close()
        If AlsoEvents Then
            E_Client?.Close()
            E_Stream?.Close()
            E_Read?.Close()
            ' Abort is tried only while the event thread still runs; an exception from it is kept
            ' in CE_Error and gives False, although the streams are already closed by then.
            If EventThread?.IsAlive Then
                Try
                    EventThread.Abort()
                Catch ex As Exception
                    CE_Error = ex
                    Disconnect = False
                    Exit Function
                End Try
            End If
        End If
        Disconnect = True
    End Function
    ''' <summary>
    ''' Runs on the event thread, so EventDelegat is called there and not on the UI thread; a
    ''' handler that touches controls must marshal to the form itself.
    ''' </summary>
    Public Sub GetEvent() ' wird als Thread gestartet
        Dim EText As String
        Dim FormHandle As IntPtr
        FormHandle = Form1.Handle
        Try
            Do While Clients_End = False
                ' ReadLine blocks until a whole line arrives and gives Nothing once the stream has
                ' ended; Nothing is not passed on.
                EText = E_Read.ReadLine()
                If Not IsNothing(EText) Then
                    EventDelegat.Invoke(EText)  'aufrufen für das Hauptprogramm
                End If
            Loop
        Catch ex As Exception
            ' Any read or handler exception ends the thread, and no events are delivered until the
            ' next Connect. Disconnect ends the read this way too, and that is no error to show.
            If Not Clients_End Then MessageBox.Show(ex.Message, "Verbindungsfehler Event")
        End Try

    End Sub
    'Command-Schnittstelle
    Public Function Send_Command(ByVal Command As String) As Boolean
        Dim Answer As String
        Dim Code As String
        ' The old list is emptied in place before being replaced, so a caller holding the earlier
        ' C_Parameter sees it cleared.
        C_Parameter.Clear()
        CE_Error = Nothing
        If Clients_End Then 'wenn Verbindung unterbrochen
            ResultCode = "0"
            C_Parameter = New List(Of String)(New String() {"Keine Verbindung zum Server"})
            ' (ResultCode = "1") is False here; every failure path returns this way.
            Send_Command = (ResultCode = "1")
            Exit Function
        End If
        ' Group commands, and any command while a group is open, are refused with a message box,
        ' because inside a group the replies are read only at "11" by Send_CommandGroup.
        If Command = "10" Or Command = "11" Or Group = True Or
            Command = "Begin" Or Command = "End" Then
            ResultCode = "0"
            C_Parameter = New List(Of String)(New String() {"Gruppenkommandos verwenden!"})
            Dim T1 As String = "Bei der Verwendung von Kommandogruppen" & vbCrLf & vbCrLf
            T1 = T1 & "Send_CommandGroup() verwenden !" ' Text
            MessageBox.Show(T1, "Falscher Befehl", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Send_Command = (ResultCode = "1")
            Exit Function
        End If

        Try
            C_Write.WriteLine(Command)  ' Befehl senden
            C_Write.Flush()
            ' A closed connection makes ReadLine give Nothing, and the Split then throws, ending
            ' in the Catch below.
            Answer = C_Read.ReadLine() ' lesen der Antwort
            ' For example "1;12;abc" gives Code "1", ResultLength 3, C_Parameter {"12","abc"} and
            ' True; a bare "0" keeps one field, so C_Parameter is {"0"} and ResultLength 1.
            C_Parameter = New List(Of String)(Answer.Split(";"))
            Code = C_Parameter(0)
            ResultLength = C_Parameter.Count
            If ResultLength > 1 Then
                C_Parameter.RemoveAt(0) '1. ResultCode entfernen
            End If
            ResultCode = Code
            Send_Command = (Code = "1")
        Catch ex As Exception ' Verbindungsabbruch o.a.
            CE_Error = ex
            ResultCode = "0"
            Send_Command = (ResultCode = "1")
            Exit Function
        End Try
    End Function
    Public Function Send_CommandGroup(ByVal Command As String) As Boolean
        Dim Answer As String
        Dim i As Integer

        ' "Begin" and "End" are local aliases: the server always receives "10" and "11". Any other
        ' text is sent as one command of the open group.
        Select Case Command
            Case Is = "10", "Begin"
                'Start
                ' Hier werden die Anfrage und die Abfrage ausgeführt
                C_Parameter.Clear()
                CE_Error = Nothing
                If Group Then  ' wenn Kommando-Gruppe schon aktiv
                    ResultCode = "0"
                    C_Parameter = New List(Of String)(New String() {"Gruppen-Komando ist bereits aktiv"})
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                If Clients_End Then 'wenn Verbindung unterbrochen
                    ResultCode = "0"
                    C_Parameter = New List(Of String)(New String() {"Keine Verbindung zum Server"})
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                If Not WriteGroupLine("10") Then
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                ' Group is set only after "10" was written, so a failed write leaves it False and
                ' Begin can be tried again.
                Group = True
                ResultCode = "1"
                Send_CommandGroup = (ResultCode = "1")
            Case Is = "11", "End"
                'Ende und Sammeln der Ergebnis in CGAall
                C_Parameter.Clear()
                CE_Error = Nothing
                Answer = "0"
                ResultCode = "" ' ResultCode in der Funktion= Gesamtergebnis
                CGAall.Clear() ' alle Einzelergebnisse
                If Not Group Then  ' wenn Gruppe nicht aktiv
                    ResultCode = "0"
                    C_Parameter = New List(Of String)(New String() {"Gruppen-Komando ist nicht aktiv"})
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                If Clients_End Then 'wenn Verbindung unterbrochen
                    ResultCode = "0"
                    C_Parameter = New List(Of String)(New String() {"Keine Verbindung zum Server"})
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                Try
                    C_Write.WriteLine("11")  ' Befehl senden
                    C_Write.Flush()
                    ' Cleared right after "11" is sent, so a read failure below still leaves the
                    ' group closed.
                    Group = False

                    ' For example a first line "1;2" gives ResultCode "1", CGOne.C_Parameter {"2"}
                    ' and Answers 2; the loop then reads three more lines (1 To 3), each appending
                    ' its own "1" or "0", e.g. ResultCode "1101".
                    Answer = C_Read.ReadLine() ' lesen der Antwort= Anz Ergebnisse
                    CGOne.C_Parameter = New List(Of String)(Answer.Split(";"))
                    CGOne.ResultLength = CGOne.C_Parameter.Count
                    ' StartsWith is used, not equality, so any code field beginning with "1"
                    ' counts as success.
                    If CGOne.C_Parameter(0).StartsWith("1") Then
                        ResultCode = "1"
                    Else
                        ResultCode = "0"
                    End If
                    If CGOne.C_Parameter.Count > 1 Then
                        CGOne.C_Parameter.RemoveAt(0) '1. ResultCode entfernen
                    End If
                    Answers = CGOne.C_Parameter(0)
                    ' CGAall holds this header line first, then the Answers + 1 result lines in
                    ' the order read.
                    CGAall.Add(CGOne)
                    For i = 1 To Answers + 1
                        Answer = C_Read.ReadLine() ' lesen der Antwort Ergebnisse
                        CGOne.C_Parameter = New List(Of String)(Answer.Split(";"))
                        CGOne.ResultLength = CGOne.C_Parameter.Count
                        If CGOne.C_Parameter(0).StartsWith("1") Then
                            ResultCode = ResultCode & "1"
                        Else
                            ResultCode = ResultCode & "0"
                        End If
                        If CGOne.C_Parameter.Count > 1 Then
                            CGOne.C_Parameter.RemoveAt(0) '1. ResultCode entfernen
                        End If
                        CGAall.Add(CGOne)
                    Next
                Catch ex As Exception ' Verbindungsabbruch o.a.
                    CE_Error = ex
                    ResultCode = "0"
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End Try
                ' ResultCode is a string of per-line codes here, so one "0" anywhere fails the
                ' whole group; C_Parameter then carries only the general message, and the details
                ' stay in CGAall.
                If ResultCode.Contains("0") Then
                    C_Parameter = New List(Of String)(New String() {"Fehler innerhalb der Gruppe"})
                End If
                Send_CommandGroup = (Not ResultCode.Contains("0"))
            Case Else
                '   Normales Kommando innerhalb der Befehls-Gruppe
                '  Das hier durchgeführte Kommando wird nicht in CGAall aufgezeichnet
                C_Parameter.Clear()
                ' Nothing is read back here, so success only means the line was written.
                CE_Error = Nothing
                If Not Group Then  ' wenn keine Kommando-Gruppe aktiv
                    ResultCode = "0"
                    C_Parameter = New List(Of String)(New String() {"Gruppen-Komando ist nicht aktiv"})
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                If Clients_End Then 'wenn Verbindung unterbrochen
                    ResultCode = "0"
                    C_Parameter = New List(Of String)(New String() {"Keine Verbindung zum Server"})
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                If Not WriteGroupLine(Command) Then
                    Send_CommandGroup = (ResultCode = "1")
                    Exit Function
                End If
                ResultCode = "1"
                Send_CommandGroup = (ResultCode = "1")
        End Select
    End Function
    ''' <summary>
    ''' Writes one line of a group without reading. A dropped connection is kept in CE_Error, sets
    ''' ResultCode to "0" and gives False.
    ''' </summary>
    Private Function WriteGroupLine(ByVal Command As String) As Boolean
        Try
            C_Write.WriteLine(Command)  ' Befehl senden
            C_Write.Flush()
        Catch ex As Exception ' Verbindungsabbruch o.a.
            CE_Error = ex
            ResultCode = "0"
            Return False
        End Try
        Return True
    End Function
    Public DataFile As String
    ''' <summary>
    ''' Returns True only when four switches matched; each match counts, so repeating one switch
    ''' four times also gives True, and values found are kept even when False is returned. Matching
    ''' is case sensitive; "/CommandPort:4000" sets CommandPort to "4000".
    ''' </summary>
    Public Function ReadData() As Boolean
        Dim Erg = 0
        If My.Application.CommandLineArgs.Count = 0 Then
            Return (False)
        End If
        For Each par In My.Application.CommandLineArgs
            If par.StartsWith("/DataDir:") Then
                DataDir = par.Remove(0, "/DataDir:".Length)
                Erg += 1
            ElseIf par.StartsWith("/Locale:") Then
                Locale = par.Remove(0, "/Locale:".Length)
                Erg += 1
            ElseIf par.StartsWith("/CommandPort:") Then
                CommandPort = par.Remove(0, "/CommandPort:".Length)
                Erg += 1
            ElseIf par.StartsWith("/EventPort:") Then
                EventPort = par.Remove(0, "/EventPort:".Length)
                Erg += 1
            End If
        Next
        If Erg = 4 Then
            Return (True)
        Else
            Return (False)
        End If
    End Function
End Module

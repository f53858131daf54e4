' Stand-in for the command interface of the model-railway simulation (MBS), not the simulation.
' It holds a layout read from a file and answers the commands that Streckenverfolgung03 sends.

''' <summary>
''' One object of the layout. A track (type 1) has one or more tracks, each a list of points x, y, z
''' in mm; every other type has none.
''' </summary>
Public Class Objekt
    Public Name As String
    Public Typ As Integer
    Public Schienentyp As Integer
    Public Hoehe As Double
    Public Breite As Double
    Public Textur As String = ""
    Public Gleisindex As Integer
    Public Gleise As New List(Of List(Of Double()))
End Class

''' <summary>
''' The layout with the selection and the settings. Answers and console commands lock it, because
''' the server thread and the console use it at the same time.
''' </summary>
Public Class Anlage
    Public Objekte As New List(Of Objekt)
    Public Auswahl As New List(Of String)
    Public Animation As Boolean = False
    Public LaengenEinheit As String = ""
    Public WinkelEinheit As String = ""

    ''' <summary>
    ''' One object a line: Name;Typ;Schienentyp;Höhe;Breite;Textur;Gleisindex;Gleis;Gleis…, where a
    ''' track is its points "x,y,z" separated by blanks. Other objects need only Name;Typ. Empty
    ''' lines and lines starting with # are skipped.
    ''' </summary>
    Public Shared Function Laden(ByVal Datei As String) As Anlage
        Dim a As New Anlage
        Dim f() As String
        Dim o As Objekt
        Dim i As Integer
        For Each Zeile As String In IO.File.ReadAllLines(Datei)
            If Zeile.Trim = "" Or Zeile.StartsWith("#") Then Continue For
            f = Zeile.Split(";"c)
            o = New Objekt With {.Name = f(0), .Typ = CInt(f(1))}
            If f.Length > 6 Then
                o.Schienentyp = CInt(f(2))
                o.Hoehe = Zahl(f(3))
                o.Breite = Zahl(f(4))
                o.Textur = f(5)
                o.Gleisindex = CInt(f(6))
                For i = 7 To f.Length - 1
                    o.Gleise.Add(f(i).Split(" "c).Select(Function(p) p.Split(","c).Select(AddressOf Zahl).ToArray).ToList)
                Next
            End If
            a.Objekte.Add(o)
        Next
        Return a
    End Function

    Private Shared Function Zahl(ByVal s As String) As Double
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Text(ByVal d As Double) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The first object with that name, or Nothing.
    ''' </summary>
    Private Function Finde(ByVal Name As String) As Objekt
        Return Objekte.FirstOrDefault(Function(o) o.Name = Name)
    End Function

    ''' <summary>
    ''' Answers one command line "command;field;…" with "code;field;…", where code 1 means done and
    ''' 0 an unknown object or command.
    ''' </summary>
    Public Function Antwort(ByVal Kommando As String) As String
        Dim f() As String = Kommando.Split(";"c)
        Dim o As Objekt
        SyncLock Me
            Select Case f(0)
                Case "41"
                    LaengenEinheit = f(1)
                    Return "1"
                Case "43"
                    WinkelEinheit = f(1)
                    Return "1"
                Case "50"
                    Return If(Animation, "1;1", "1;0")
                Case "51"
                    Animation = (f(1) = "1")
                    Return "1"
                Case "130"
                    Return String.Join(";", {"1"}.Concat(Auswahl))
                Case "131"
                    If f.Skip(2).Any(Function(n) Finde(n) Is Nothing) Then Return "0"
                    If f(1) = "0" Then Auswahl.Clear()
                    Auswahl.AddRange(f.Skip(2))
                    Return "1"
                Case "100"
                    Return String.Join(";", {"1"}.Concat(From x In Objekte Where x.Typ = CInt(f(1)) Select x.Name))
                Case "132"
                    ' The program pings straight down, so the direction fields are not read.
                    Return Ping(Zahl(f(1)), Zahl(f(2)), Zahl(f(3)))
            End Select
            If f.Length < 2 Then Return "0"
            o = Finde(f(1))
            If o Is Nothing Then Return "0"
            Select Case f(0)
                Case "101"
                    Return "1;" & o.Typ
                Case "108"
                    Dim Punkte As List(Of Double()) = o.Gleise.SelectMany(Function(g) g).ToList
                    If Punkte.Count = 0 Then Return String.Join(";", {"1", "0", "0", Text(o.Hoehe)})
                    Return String.Join(";", {"1", Text(Punkte.Max(Function(p) p(0)) - Punkte.Min(Function(p) p(0))),
                                             Text(Punkte.Max(Function(p) p(1)) - Punkte.Min(Function(p) p(1))), Text(o.Hoehe)})
            End Select
            ' The rail commands know tracks only.
            If o.Typ <> 1 Then Return "0"
            Select Case f(0)
                Case "301"
                    Return "1;" & o.Schienentyp
                Case "303"
                    Dim Index As Integer = CInt(f(2))
                    If Index >= o.Gleise.Count Then Return "0"
                    Dim g As List(Of Double()) = o.Gleise(Index)
                    Dim Laenge As Double = 0
                    For i As Integer = 1 To g.Count - 1
                        Laenge += Math.Sqrt((g(i)(0) - g(i - 1)(0)) ^ 2 + (g(i)(1) - g(i - 1)(1)) ^ 2 + (g(i)(2) - g(i - 1)(2)) ^ 2)
                    Next
                    Return String.Join(";", {"1", Text(Laenge), "0", "0", "0", "0", "0", "0"}.Concat(g.SelectMany(Function(p) p.Select(AddressOf Text))))
                Case "304"
                    Return "1;" & o.Gleisindex
                Case "308"
                    Return "1;" & o.Textur
                Case "309"
                    o.Textur = f(2)
                    Return "1"
            End Select
            Return "0"
        End SyncLock
    End Function

    ''' <summary>
    ''' A ray straight down from x, y, z. A segment of any track of any object counts where (x, y)
    ''' lies within half the width of its centre line, measured square to it and between its two
    ''' ends. Its surface there is the centre line's height plus the object's height and must lie
    ''' at or below z; the highest wins, and on a tie the first in the layout.
    ''' </summary>
    Private Function Ping(ByVal x As Double, ByVal y As Double, ByVal z As Double) As String
        Dim Treffer As Objekt = Nothing
        Dim zTreffer, dx, dy, l2, t, h As Double
        Dim a(), b() As Double
        For Each o As Objekt In Objekte
            For Each g As List(Of Double()) In o.Gleise
                For i As Integer = 0 To g.Count - 2
                    a = g(i)
                    b = g(i + 1)
                    dx = b(0) - a(0)
                    dy = b(1) - a(1)
                    l2 = dx * dx + dy * dy
                    If l2 = 0 Then Continue For
                    t = ((x - a(0)) * dx + (y - a(1)) * dy) / l2
                    h = a(2) + t * (b(2) - a(2)) + o.Hoehe
                    If t >= 0 And t <= 1 And Math.Abs((x - a(0)) * dy - (y - a(1)) * dx) / Math.Sqrt(l2) <= o.Breite / 2 And
                        h <= z And (Treffer Is Nothing OrElse h > zTreffer) Then
                        Treffer = o
                        zTreffer = h
                    End If
                Next
            Next
        Next
        If Treffer Is Nothing Then Return "1"
        Return String.Join(";", {"1", Treffer.Name, Text(x), Text(y), Text(zTreffer)})
    End Function

    ''' <summary>
    ''' A console line: "select NAME…" sets the selection as a click does, "switch NAME INDEX" throws
    ''' a switch by hand, and "list" shows every object. Returns the text to print.
    ''' </summary>
    Public Function Konsole(ByVal Zeile As String) As String
        Dim w() As String = Zeile.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim o As Objekt
        SyncLock Me
            If w.Length > 0 AndAlso w(0) = "list" Then
                Return String.Join(vbLf, From x In Objekte Select String.Join(vbTab, {x.Name, "Typ " & x.Typ, x.Textur, "Index " & x.Gleisindex, If(Auswahl.Contains(x.Name), "ausgewählt", "")}))
            ElseIf w.Length > 0 AndAlso w(0) = "select" Then
                If w.Skip(1).Any(Function(n) Finde(n) Is Nothing) Then Return "Unbekanntes Objekt"
                Auswahl = w.Skip(1).ToList
                Return "Ausgewählt: " & String.Join(" ", Auswahl)
            ElseIf w.Length = 3 AndAlso w(0) = "switch" Then
                o = Finde(w(1))
                If o Is Nothing OrElse CInt(w(2)) >= o.Gleise.Count Then Return "Unbekanntes Gleis oder Index"
                o.Gleisindex = CInt(w(2))
                Return w(1) & ": Gleisindex " & w(2)
            End If
            Return "Befehle: select NAME…, switch NAME INDEX, list"
        End SyncLock
    End Function
End Class

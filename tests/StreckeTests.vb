''' <summary>
''' Connecting and following the sample layout (stubs/MBSStub/Anlage.txt) from the window.
''' </summary>
Public Class StreckeTests
    Inherits FensterTest

    ''' <summary>
    ''' These are texture strings read back with command 308 and compared as they stand. Richtung is
    ''' on the start track after Start Gleis, Rot is on a track reached with Weiter, and Vorher is
    ''' on both tracks after the texture reset.
    ''' </summary>
    Const Richtung As String = "{45EBC111-FA4D-450C-9BEF-A5CC5B456EC0}"
    Const Rot As String = "{8653936E-1611-4EE6-8CE4-ED970116D7B5}"
    Const Vorher As String = "{6F1C2A90-5B7D-4E21-9C3E-0A4D8B7F1E25}"
    ''' <summary>
    ''' These are box texts in the form Boxen reports them, "caption: text". Halt's text has a blank
    ''' line before its question.
    ''' </summary>
    Const Frage As String = "Richtung festlegen: Weiter in Pfeilrichtung?"
    Const Ende As String = "Streckenende: Kein weiteres Gleis"
    ''' <summary>
    ''' Both labels show Leer when no search is running, as the loop and stop tests check.
    ''' </summary>
    Const Leer As String = "=========="
    Const Halt As String = "Stop an Weiche: Weiche ist nicht freigeschalten" & vbCrLf & vbCrLf & "Manuell freischalten?"

    ''' <summary>
    ''' Selects the start in the stand-in, presses Start Gleis and answers the direction question.
    ''' </summary>
    Private Sub Starten(ByVal f As Form1, ByVal Gleis As String, ByVal InPfeilrichtung As String)
        Stub.Anlage.Konsole("select " & Gleis)
        Assert.Equal({Frage}, Klick(f.BStartGleis, InPfeilrichtung))
    End Sub

    <Fact>
    Public Sub VerbindenSetztEinheitenUndAnimation()
        ' Set on first, so the test can see that connecting with the default setting leaves it as
        ' it was.
        Stub.Anlage.Animation = True
        ' Automatisch Verbinden with "Einstellung nicht ändern"
        Dim f As Form1 = Oeffnen()
        Assert.Equal({"0", "0"}, {Stub.Anlage.LaengenEinheit, Stub.Anlage.WinkelEinheit})
        Assert.True(Stub.Anlage.Animation)
        ' Aus, then Ein
        For Each Ein As Boolean In {False, True}
            f.MSIDisconnect.PerformClick()
            Assert.True(f.MSIConnect.Enabled)
            Assert.False(f.MSIDisconnect.Enabled)
            f.CBAnim.PerformClick()
            Assert.Empty(Boxen(AddressOf f.MSIConnect.PerformClick))
            Assert.Equal(Ein, Stub.Anlage.Animation)
            Assert.True(f.MSIDisconnect.Enabled)
        Next
    End Sub

    <Fact>
    Public Sub AbgebrocheneVerbindungWirdGemeldetStattZuAbsturz()
        Dim f As Form1 = Oeffnen()
        ' Beenden stops the listener and closes the open connection without the window being told.
        Stub.Beenden()
        ' The first command reads the end of the connection, the second one cannot be written.
        For i As Integer = 1 To 2
            ' Both clicks end in the same box as an empty selection, and no exception escapes the
            ' click.
            Assert.Equal({"Falsche Auswahl: Kein Objekte ausgewählt"}, Klick(f.BStartGleis, "OK"))
        Next
        Assert.IsType(Of IO.IOException)(Clients.CE_Error)
    End Sub

    <Fact>
    Public Sub EreignisseKommenAnUndTrennenZeigtKeinenFehler()
        Dim f As Form1 = Oeffnen()
        f.MSIDisconnect.PerformClick()
        Dim Ereignisse As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 31286)
        ' A thread-safe queue is used, because the delegate adds to it while the test polls it.
        Dim Gelesen As New Concurrent.ConcurrentQueue(Of String)
        Ereignisse.Start()
        Clients.AlsoEvents = True
        Clients.EventDelegat = AddressOf Gelesen.Enqueue
        Try
            f.MSIConnect.PerformClick()
            Using Verbindung As Net.Sockets.TcpClient = Ereignisse.AcceptTcpClient(), Schreiber As New IO.StreamWriter(Verbindung.GetStream())
                Schreiber.WriteLine("1;Weiche")
                Schreiber.Flush()
                ' Warten gives up after ten seconds without failing, so the Equal that follows is
                ' what reports a missing event.
                Warten(Function() Gelesen.Count > 0)
                Assert.Equal({"1;Weiche"}, Gelesen)
                ' Disconnect ends the waiting read, and no box opens in the second after it.
                Assert.Empty(Boxen(Sub()
                                       f.MSIDisconnect.PerformClick()
                                       Warten(Function() False, 1)
                                   End Sub))
            End Using
        Finally
            ' This is reset in Finally because Clients is shared by every test, and tests run one
            ' at a time.
            Clients.AlsoEvents = False
            Ereignisse.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StartGleisZeigtDenNachbarnInPfeilrichtung()
        Dim f As Form1 = Oeffnen()
        Starten(f, "G1", "Yes")
        ' Antwort is called directly to read G1's texture without going through the window.
        Assert.Equal("1;" & Richtung, Stub.Anlage.Antwort("308;G1"))
        Assert.Equal({"G1", "Bogen"}, {f.Label1.Text, f.Label2.Text})
        Assert.True(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub StartGleisLehntAbUndSagtWarum()
        Dim f As Form1 = Oeffnen()
        For Each Fall As String() In {({"", "Falsche Auswahl: Kein Objekte ausgewählt"}),
                                      ({"G1 G3", "Falsche Auswahl: Mehrere Objekte ausgewählt"}),
                                      ({"Haus", "Falsche Auswahl: Kein Gleis ausgewählt"}),
                                      ({"Doppel", "Fehler Objekt: Objekt mit Namen ""Doppel"" ist mehrfach vorhanden"})}
            Stub.Anlage.Konsole("select " & Fall(0))
            Assert.Equal({Fall(1)}, Klick(f.BStartGleis, "OK"))
            Assert.False(f.BWeiter.Enabled)
        Next
        ' G1 against its arrow ends at once.
        Stub.Anlage.Konsole("select G1")
        ' Answering No to the direction question goes straight to the end-of-track box, and Weiter
        ' stays disabled.
        Assert.Equal({Frage, Ende}, Klick(f.BStartGleis, "No", "OK"))
        Assert.False(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub WeiterFaerbtRotWaehltAusUndZeigtDasNaechste()
        Dim f As Form1 = Oeffnen()
        Starten(f, "G1", "Yes")
        ' Weiter onto a plain track opens no box.
        Assert.Empty(Klick(f.BWeiter))
        Assert.Equal("1;" & Rot, Stub.Anlage.Antwort("308;Bogen"))
        ' Command 130 returns the selection, which shows that Weiter selected Bogen alone.
        Assert.Equal("1;Bogen", Stub.Anlage.Antwort("130"))
        Assert.Equal({"Bogen", "Kreuzung"}, {f.Label1.Text, f.Label2.Text})
        Assert.True(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub WeicheHaeltBisSieUmgestelltIst()
        Dim f As Form1 = Oeffnen()
        Starten(f, "G3", "Yes")
        ' No ends the search at the switch. Yes keeps it waiting, as Label3 shows, until the
        ' switch is thrown.
        Assert.Equal({Halt}, Klick(f.BWeiter, "No"))
        Assert.False(f.BWeiter.Enabled)
        Starten(f, "G3", "Yes")
        Assert.Equal({Halt}, Klick(f.BWeiter, "Yes"))
        Assert.Equal("Stop an Weiche", f.Label3.Text)
        ' The console throw sets Gleisindex. It is refused only when the index is not below the
        ' switch's track count.
        Stub.Anlage.Konsole("switch Weiche 0")
        Assert.Empty(Klick(f.BWeiter))
        Assert.Equal({"Weiche", "G4"}, {f.Label1.Text, f.Label2.Text})
    End Sub

    <Fact>
    Public Sub KreuzungAufIhremZweitenGleisWirdDurchfahren()
        Dim f As Form1 = Oeffnen()
        Starten(f, "Bogen", "Yes")
        Assert.Empty(Klick(f.BWeiter))
        ' Label3 stays empty, so the crossing gives no stop.
        Assert.Equal({"Kreuzung", "G3", ""}, {f.Label1.Text, f.Label2.Text, f.Label3.Text})
        ' K2, which neither of its tracks joins to G5, is tried once on each and then stops.
        Starten(f, "G5", "Yes")
        Assert.Equal({Halt}, Klick(f.BWeiter, "No"))
        Assert.Equal("K2", f.Label1.Text)
        Assert.False(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub SchleifeFragtObWeitergesuchtWird()
        Dim f As Form1 = Oeffnen()
        Starten(f, "R1", "Yes")
        ' Around the loop R1, R3, R4, R1, Label2 shows each next track, and reaching R1 again
        ' opens no box yet.
        For Each Gleis As String In {"R3", "R4", "R1"}
            Assert.Empty(Klick(f.BWeiter))
            Assert.Equal(Gleis, f.Label2.Text)
        Next
        ' Yes goes on by hand, and No stops at the next one met again.
        Dim Gesehen As List(Of String) = Klick(f.BWeiter, "Yes")
        ' The question comes on the next Weiter after the repeated track is reached. Yes goes on
        ' to R2 by hand, and No at the next repeat clears both labels and ends the search.
        Assert.StartsWith("Weiter suchen ?: ""R1""" & vbCrLf & "ist schon in Liste vorhanden", Gesehen.Single)
        Assert.Equal({"R1", "R2"}, {f.Label1.Text, f.Label2.Text})
        Assert.True(f.BWeiter.Enabled)
        Assert.StartsWith("Weiter suchen ?: ""R2""", Klick(f.BWeiter, "No").Single)
        Assert.Equal({Leer, Leer}, {f.Label1.Text, f.Label2.Text})
        Assert.False(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub StreckenendeWirdGemeldet()
        Dim f As Form1 = Oeffnen()
        ' Going against D1's arrow leads to G4, where the layout ends.
        Starten(f, "D1", "No")
        Assert.Empty(Klick(f.BWeiter))
        Assert.Equal("G4", f.Label2.Text)
        Assert.Equal({Ende}, Klick(f.BWeiter, "OK"))
        Assert.Equal("G4", f.Label1.Text)
        Assert.False(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub AutoWeiterFaehrtBisZumEndeOderBisAutoStop()
        Dim f As Form1 = Oeffnen()
        Starten(f, "D1", "No")
        ' Boxen's timer keeps running while Warten pumps messages, so the end box that comes
        ' during automatic running is answered with OK.
        Dim Gesehen As List(Of String) = Boxen(Sub()
                                                   f.AutoWeiter.PerformClick()
                                                   Assert.Equal("Auto Stop", f.AutoWeiter.Text)
                                                   Warten(Function() f.AutoWeiter.Text = "Auto Weiter")
                                               End Sub, "OK")
        Assert.Equal({Ende}, Gesehen)
        Assert.Equal("G4", f.Label1.Text)
        Starten(f, "D1", "No")
        ' Two clicks in a row start and stop automatic running before any step is taken, so half a
        ' second later Label1 still shows D1.
        f.AutoWeiter.PerformClick()
        f.AutoWeiter.PerformClick()
        Assert.Equal("Auto Weiter", f.AutoWeiter.Text)
        Warten(Function() f.Label1.Text <> "D1", 0.5)
        Assert.Equal("D1", f.Label1.Text)
    End Sub

    <Fact>
    Public Sub SucheBeendenSetztZurueck()
        Dim f As Form1 = Oeffnen()
        Starten(f, "G1", "Yes")
        ' Ending the search opens no box and clears all three labels.
        Assert.Empty(Klick(f.BStop))
        Assert.Equal({Leer, Leer, ""}, {f.Label1.Text, f.Label2.Text, f.Label3.Text})
        Assert.False(f.BWeiter.Enabled)
    End Sub

    <Fact>
    Public Sub TexturZuruecksetzenGibtDieAlteTexturWieder()
        Dim f As Form1 = Oeffnen()
        Starten(f, "G1", "Yes")
        Assert.Empty(Klick(f.BWeiter))
        ' After one Weiter, the texture reset must give both G1 and Bogen the same texture back.
        Assert.Empty(Klick(f.BTextur))
        For Each Gleis As String In {"G1", "Bogen"}
            Assert.Equal("1;" & Vorher, Stub.Anlage.Antwort("308;" & Gleis))
        Next
    End Sub
End Class

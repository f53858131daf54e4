Imports System.IO

''' <summary>
''' Tests of the window's options and how they are kept in Ini.xml. FensterTest gives each test a
''' new folder, so the first Oeffnen of a test always starts without Ini.xml.
''' </summary>
Public Class OptionenTests
    Inherits FensterTest

    <Fact>
    Public Sub StartOhneIniSchreibtDieVorgabenUndLiestSieZurueck()
        Stub.Anlage.Animation = True
        Dim f As Form1 = Oeffnen()
        Assert.True(f.CBConnect.Checked)
        Assert.True(f.CBTop.Checked)
        Assert.True(f.CBPos.Checked)
        Assert.False(f.CBMin.Checked)
        Assert.Equal("MBS Animation: Einstellung nicht ändern", f.CBAnim.Text)
        ' The default animation choice is checked as the raw element written to the new Ini.xml.
        Assert.Contains("<MBSAnimation Wert=""Indeterminate"" />", File.ReadAllText("Ini.xml"))
        ' Automatisch Verbinden has connected and left the animation as it was.
        Assert.False(f.MSIConnect.Enabled)
        Assert.True(Stub.Anlage.Animation)
    End Sub

    <Fact>
    Public Sub OptionenKommenBeimNaechstenStartWieder()
        Dim f As Form1 = Oeffnen()
        ' Each click changes one option from its default: connect off, top off, minimise on, and
        ' animation one step, from unchanged to Aus.
        f.CBConnect.PerformClick()
        f.CBTop.PerformClick()
        f.CBMin.PerformClick()
        f.CBAnim.PerformClick()
        ' The position is kept because CBPos stays on. The second Oeffnen has to read back what
        ' the first window left when Schliessen closed it.
        f.Location = New Point(123, 77)
        Schliessen(f)
        f = Oeffnen()
        Assert.False(f.CBConnect.Checked)
        ' With automatic connect off, the window starts unconnected and the connect menu stays
        ' enabled.
        Assert.True(f.MSIConnect.Enabled)
        Assert.False(f.CBTop.Checked)
        Assert.False(f.TopMost)
        Assert.True(f.CBPos.Checked)
        Assert.Equal(New Point(123, 77), f.Location)
        Assert.True(f.CBMin.Checked)
        Assert.Equal("MBS Animation: Aus", f.CBAnim.Text)
    End Sub

    <Fact>
    Public Sub AnimationWechseltAusEinUnveraendert()
        Dim f As Form1 = Oeffnen()
        ' The box has three states and goes round them, so starting from the default the fourth
        ' click shows Aus again.
        For Each Text As String In {"Aus", "Ein", "Einstellung nicht ändern", "Aus"}
            f.CBAnim.PerformClick()
            Assert.Equal("MBS Animation: " & Text, f.CBAnim.Text)
        Next
    End Sub

    <Fact>
    Public Sub HilfeOeffnetUndOkSchliesst()
        Dim f As Form1 = Oeffnen()
        ' The help window is reported by its caption alone, because it has no msgbox_text field
        ' for Boxen to read.
        Assert.Equal({"FHelp"}, Boxen(AddressOf f.MSIHilfe.PerformClick, "OK"))
    End Sub

    <Fact>
    Public Sub VerbindenOhneSimulationZeigtDenGrund()
        ' The listener is stopped before the window exists, so the automatic connect and the menu
        ' connect both fail with a socket error.
        Stub.Beenden()
        Dim f As New Form1
        ' Automatisch Verbinden at the start, then the menu.
        For Each Aktion As Action In New Action() {AddressOf f.Show, AddressOf f.MSIConnect.PerformClick}
            ' Each attempt must open exactly one box, answered with OK, whose text ends with the
            ' message of the exception stored in Clients.
            Dim Gesehen As List(Of String) = Boxen(Aktion, "OK")
            Assert.Equal({"Verbindungsfehler: " & Clients.CE_Error.Message}, Gesehen)
            Assert.IsType(Of Net.Sockets.SocketException)(Clients.CE_Error)
            Assert.True(f.MSIConnect.Enabled)
            Assert.False(f.MSIDisconnect.Enabled)
        Next
        Schliessen(f)
    End Sub
End Class

Imports System.IO
Imports System.Reflection
Imports MBSStub

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test opens the program's window in a folder of its own, so that Ini.xml is missing at
''' first, against the stand-in of the simulation with the sample layout, started in this process.
''' </summary>
Public MustInherit Class FensterTest
    Implements IDisposable
    Protected Stub As New Server(Anlage.Laden(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Anlage.txt")))
    Private Fenster As New List(Of Form1)

    Protected Sub New()
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Stub.Starten()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form1 In Fenster.ToList
            Schliessen(f)
        Next
        Stub.Beenden()
    End Sub

    ''' <summary>
    ''' Opens the window as the program does, with no box expected.
    ''' </summary>
    Protected Function Oeffnen() As Form1
        Dim f As New Form1
        Fenster.Add(f)
        Assert.Empty(Boxen(AddressOf f.Show))
        Return f
    End Function

    Protected Sub Schliessen(ByVal f As Form1)
        If f.MSIDisconnect.Enabled Then f.MSIDisconnect.PerformClick()
        f.Close()
        Fenster.Remove(f)
    End Sub

    ''' <summary>
    ''' Runs Aktion and answers each modal window that opens meanwhile with the next of Knoepfe.
    ''' Returns "caption: text" of each; one that finds no answer left is closed and listed too.
    ''' </summary>
    Protected Shared Function Boxen(ByVal Aktion As Action, ParamArray Knoepfe() As String) As List(Of String)
        Dim Offen As New Queue(Of String)(Knoepfe)
        Dim Gesehen As New List(Of String)
        Dim Uhr As New Timer With {.Interval = 20}
        AddHandler Uhr.Tick,
            Sub()
                Dim Box As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal)
                If Box Is Nothing Then Return
                Dim Text As FieldInfo = Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Gesehen.Add(Box.Text & If(Text Is Nothing, "", ": " & CStr(Text.GetValue(Box))))
                If Offen.Count = 0 Then
                    Box.Close()
                Else
                    Dim Knopf As String = Offen.Dequeue()
                    Box.Controls.OfType(Of Button).First(Function(b) b.Text = Knopf).PerformClick()
                End If
            End Sub
        Uhr.Start()
        Try
            Aktion()
        Finally
            Uhr.Dispose()
        End Try
        Return Gesehen
    End Function

    Protected Shared Function Klick(ByVal b As Button, ParamArray Knoepfe() As String) As List(Of String)
        Return Boxen(AddressOf b.PerformClick, Knoepfe)
    End Function

    Protected Shared Sub Warten(ByVal Bis As Func(Of Boolean), Optional ByVal Sekunden As Double = 10)
        Dim Ende As Date = Now.AddSeconds(Sekunden)
        Do Until Bis() Or Now > Ende
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub
End Class

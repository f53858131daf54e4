' Traces a connected run of track objects in a remote model, reached through the client aliased
' MBS, one track per step. BStartGleis_Click checks a single selected track, marks it with
' TexturRichtung and finds the next track by probing around the chosen end. Each BWeiter_Click,
' pressed by hand or by Timer1 in auto mode, checks that the next track touches the previous end
' point, marks it with TexturRot and probes again from its far end. Tracks are listed in Gesetzt
' so BTextur_Click can put a texture back on them. Window and animation options are kept in an XML
' option file that is read at load and written on close.
Imports MBS = Streckenverfolgung03.Clients

Public Class Form1

    Private writer As System.IO.StreamWriter
    Private reader As System.IO.StreamReader
    ''' <summary>
    ''' Copy of CBAnim's state. CBAnim_Click and Form1_Load keep it in step; MSIConnect_Click and
    ''' WriteOptionFile read it.
    ''' </summary>
    Private cs As CheckState


    ''' <summary>
    ''' ID and PNane are replaced with the connected project's values only when MBS.MakeFile is
    ''' True, and then name the data file.
    ''' </summary>
    Dim ID As String = "{A4DF6769-3B61-4F3B-92AS-42152FD0698G}"
    Dim PNane As String = "Dummy_Anlage"
    Dim TexturRichtung As String = "{45EBC111-FA4D-450C-9BEF-A5CC5B456EC0}"
    ''' <summary>
    ''' Texture of the start track as it was before marking. BTextur_Click puts this one value back
    ''' on every listed track.
    ''' </summary>
    Dim TexturAlt As String
    Dim TexturRot As String = "{8653936E-1611-4EE6-8CE4-ED970116D7B5}"

    ''' <summary>
    ''' StartGleis is the track just reached and WeiterGleis the one the last probe found.
    ''' BWeiter_Click moves WeiterGleis into StartGleis.
    ''' </summary>
    Dim StartGleis As String
    Dim WeiterGleis As String


    Dim AnfangAlt As Functions.Coordinates
    Dim AnfangNeu As Functions.Coordinates
    Dim EndeAlt As Functions.Coordinates
    Dim EndeNeu As Functions.Coordinates
    ''' <summary>
    ''' End point of the current track where the next track must join. Matching uses only x and y,
    ''' within a distance of 1.
    ''' </summary>
    Dim StartAlt As Functions.Coordinates
    ''' <summary>
    ''' PA0 is the base probe. Each direction copies it into PA and moves the copy, so the four
    ''' probes never add up.
    ''' </summary>
    Dim PA0 As Functions.PingSet
    Dim PA As Functions.PingSet
    ''' <summary>
    ''' 0 normally. It is 1 only during the nested retry of a type 7 track, where Rail_GetBeginEnd
    ''' is asked for its second track.
    ''' </summary>
    Dim index As Byte = 0
    ''' <summary>
    ''' Names of the tracks whose texture was changed. BWeiter_Click checks it to spot a track that
    ''' was already visited.
    ''' </summary>
    Dim Gesetzt As New List(Of String)
    Dim auto As Boolean = False
    ''' <summary>
    ''' Height added to the probe point, taken from the start track's z size. For example, z =
    ''' 10.871 gives Math.Round(10.871 / 5.4355 * 8, 2) = 16.
    ''' </summary>
    Dim offset As Single
    ''' <summary>
    ''' How many end points of the new track lie more than 1 away from StartAlt: 0, 1 or 2.
    ''' </summary>
    Dim Ueberein As Integer = 0
    ''' <summary>
    ''' Lets MBSEvent hand event text to EventEvaluate on the UI thread.
    ''' </summary>
    Dim SetEventMain As MBS.MBSEDelegate = AddressOf EventEvaluate

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim CurrentCulture As System.Globalization.CultureInfo
        ' Works on a clone, because the current culture object may be read-only. Numbers formatted
        ' on this thread then use "." as the decimal separator.
        CurrentCulture = System.Globalization.CultureInfo.CurrentCulture.Clone
        CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture = CurrentCulture

        MBS.EventDelegat = AddressOf MBSEvent
        MBS.IsPlugin = False
        MBS.MakeFile = False
        MBS.AlsoEvents = False
        MBS.AutoConnect = False

        If MBS.IsPlugin Then MBS.IsPlugin = MBS.ReadData()
        ' The option file name is placed in DataDir only when one is set; otherwise it stays
        ' relative.
        If MBS.DataDir <> "" Then
            MBS.OptionFile = String.Join("\", MBS.DataDir, MBS.OptionFile)
        End If
        ' cs is read before WriteOptionFile, which stores it, so a fresh default file holds the
        ' checkbox's starting state. It is read again after ReadOptionFile, because that method
        ' may change CBAnim.
        cs = CBAnim.CheckState
        If Not My.Computer.FileSystem.FileExists(MBS.OptionFile) Then WriteOptionFile()
        ReadOptionFile()
        cs = CBAnim.CheckState
        MSIDisconnect.Enabled = False
        ' AutoConnect comes from the option file, so a saved "True" connects at once.
        If MBS.AutoConnect Then MSIConnect.PerformClick()

    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        WriteOptionFile()
    End Sub

    Public Sub MBSEvent(EText As String)
        ' Invoke runs EventEvaluate on the form's thread and waits for it, so callbacks from the
        ' client never touch controls from another thread.
        Me.Invoke(SetEventMain, EText)

    End Sub
    Private Sub MSIConnect_Click(sender As Object, e As EventArgs) Handles MSIConnect.Click
        ' A False return from Connect leaves the menu state as it was, so Connect can be tried
        ' again.
        If Not MBS.Connect("127.0.0.1", 31285, 31286) Then
            MessageBox.Show(MBS.CE_Error.Message, "Verbindungsfehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If MBS.MakeFile = True Then
            ID = Functions.Project_GetID()
            PNane = Functions.Project_GetName()
            Me.Text = PNane
            MBS.DataFile = ID & PNane & ".xml"

            If MBS.DataDir <> "" Then
                MBS.DataFile = String.Join("\", MBS.DataDir, MBS.DataFile)
            End If

        End If

        ' Units are set before any coordinates are read. The probe offsets of 3, the join
        ' tolerance of 1 and offset are all read in these units.
        Functions.LengthUnit_Set_mm()
        Functions.AngularUnit_SetDegree()

        ' Only Checked or Unchecked is pushed to the model, and only when it differs from the
        ' current value. Indeterminate leaves the model's animation setting alone.
        If cs = CheckState.Checked Then
            If Not Functions.AnimationMBS_Get_Set Then
                Functions.AnimationMBS_Get_Set = True
            End If
        ElseIf cs = CheckState.Unchecked Then
            If Functions.AnimationMBS_Get_Set Then
                Functions.AnimationMBS_Get_Set = False
            End If
        End If

        MSIConnect.Enabled = False
        MSIDisconnect.Enabled = True
        MBS.Group = False
    End Sub

    Private Sub MSIDisconnect_Click(sender As Object, e As EventArgs) Handles MSIDisconnect.Click

        MBS.Disconnect()
        MSIConnect.Enabled = True
        MSIDisconnect.Enabled = False
        MBS.Group = False
    End Sub

    Private Sub MSIHilfe_Click(sender As Object, e As EventArgs) Handles MSIHilfe.Click
        FHelp.ShowDialog()
    End Sub

    Private Sub MenuStrip1_MouseEnter(sender As Object, e As EventArgs) Handles MenuStrip1.MouseEnter
        MenuStrip1.Focus()
    End Sub

    Private Sub EventEvaluate(EText As String)
        Dim itemText() As String
        itemText = EText.Split(";")
        Dim S0 As String = itemText(0)


    End Sub

    Private Function AppendElement(ndParent As System.Xml.XmlNode, ElName As String) As System.Xml.XmlElement
        Dim xmlElem As System.Xml.XmlElement
        Dim xmlDoc As System.Xml.XmlDocument
        ' A document node has no OwnerDocument, so elements must be created from the document
        ' itself when it is the parent.
        If ndParent.NodeType = System.Xml.XmlNodeType.Document Then
            xmlDoc = CType(ndParent, System.Xml.XmlDocument)
        Else
            xmlDoc = ndParent.OwnerDocument
        End If
        xmlElem = xmlDoc.CreateElement(ElName)
        ndParent.AppendChild(xmlElem)
        Return xmlElem
    End Function

    Private Sub WriteOptionFile()

        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlCommet As System.Xml.XmlComment
        Dim xmlDeklaration As System.Xml.XmlDeclaration
        Dim xmlElem As System.Xml.XmlElement
        Dim xmlElemSub As System.Xml.XmlElement
        Dim xmlElemSub1 As System.Xml.XmlElement

        xmlDeklaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "")
        xmlDoc.AppendChild(xmlDeklaration)

        ' Format "G" gives the general date and time in the current culture.
        xmlCommet = xmlDoc.CreateComment("LastClosingTime: " & Format(Date.Now, "G"))
        xmlDoc.AppendChild(xmlCommet)

        xmlElem = AppendElement(xmlDoc, "Einstellungen")
        xmlElemSub = AppendElement(xmlElem, "AutomatischVerbinden")
        ' Booleans are written as "True" or "False", matching the case-sensitive compare in
        ' ReadOptionFile.
        xmlElemSub.SetAttribute("Wert", (CBConnect.Checked.ToString))
        xmlElemSub = AppendElement(xmlElem, "ImmerVorgergrund")
        xmlElemSub.SetAttribute("Wert", (CBTop.Checked.ToString))
        xmlElemSub = AppendElement(xmlElem, "FensterpositionMerken")
        xmlElemSub.SetAttribute("Wert", (CBPos.Checked.ToString))
        ' A minimized or maximized window keeps its normal position in RestoreBounds.
        Dim Pos As Drawing.Point = If(Me.WindowState = FormWindowState.Normal, Me.Location, Me.RestoreBounds.Location)
        ' PosX and PosY sit inside FensterpositionMerken, matching the nested paths ReadOptionFile
        ' queries.
        xmlElemSub1 = AppendElement(xmlElemSub, "PosX")
        xmlElemSub1.SetAttribute("Wert", Pos.X.ToString)
        xmlElemSub1 = AppendElement(xmlElemSub, "PosY")
        xmlElemSub1.SetAttribute("Wert", Pos.Y.ToString)
        xmlElemSub = AppendElement(xmlElem, "MinimiertStarten")
        xmlElemSub.SetAttribute("Wert", (CBMin.Checked.ToString))
        xmlElemSub = AppendElement(xmlElem, "MBSAnimation")
        ' CheckState.ToString gives "Checked", "Unchecked" or "Indeterminate". ReadOptionFile maps
        ' any other text to Indeterminate.
        xmlElemSub.SetAttribute("Wert", (cs.ToString))

        xmlDoc.Save(MBS.OptionFile)

    End Sub

    Private Sub ReadOptionFile()
        If Not My.Computer.FileSystem.FileExists(MBS.OptionFile) Then
            MessageBox.Show("Keine Datei vorhanden", "File not found", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim xDoc As System.Xml.XmlDocument
        Dim CPoint As Drawing.Point
        Dim xroot As System.Xml.XmlElement
        Dim nodePath As String
        Dim nd As System.Xml.XmlNode

        Try
            xDoc = New System.Xml.XmlDocument
            xDoc.Load(MBS.OptionFile)

            xroot = xDoc.DocumentElement
            ' Paths are built from whatever the root is named, so only the child element names
            ' must match.
            nodePath = xroot.Name

            ' Only the first attribute of each element is read. A missing element makes nd
            ' Nothing, and the Catch then reports it; settings applied before that point stay
            ' applied.
            nd = xDoc.SelectSingleNode(nodePath & "/AutomatischVerbinden")
            CBConnect.Checked = String.Equals("True", nd.Attributes.Item(0).Value)
            MBS.AutoConnect = CBConnect.Checked

            nd = xDoc.SelectSingleNode(nodePath & "/ImmerVorgergrund")
            CBTop.Checked = String.Equals("True", nd.Attributes.Item(0).Value)
            Me.TopMost = CBTop.Checked

            nd = xDoc.SelectSingleNode(nodePath & "/FensterpositionMerken")
            CBPos.Checked = String.Equals("True", nd.Attributes.Item(0).Value)
            ' The saved position is used only when remembering the position is switched on.
            If CBPos.Checked = True Then
                CPoint = New Drawing.Point
                nd = xDoc.SelectSingleNode(nodePath & "/FensterpositionMerken/PosX")
                CPoint.X = CInt(nd.Attributes.Item(0).Value)
                nd = xDoc.SelectSingleNode(nodePath & "/FensterpositionMerken/PosY")
                CPoint.Y = CInt(nd.Attributes.Item(0).Value)
                Me.Location = CPoint
            End If

            nd = xDoc.SelectSingleNode(nodePath & "/MinimiertStarten")
            CBMin.Checked = String.Equals("True", nd.Attributes.Item(0).Value)
            If CBMin.Checked = False Then
                Me.WindowState = FormWindowState.Normal
            Else
                Me.WindowState = FormWindowState.Minimized
            End If
            nd = xDoc.SelectSingleNode(nodePath & "/MBSAnimation")
            If nd.Attributes.Item(0).Value = "Checked" Then
                CBAnim.CheckState = CheckState.Checked
                CBAnim.Text = "MBS Animation: Ein"
            ElseIf nd.Attributes.Item(0).Value = "Unchecked" Then
                CBAnim.CheckState = CheckState.Unchecked
                CBAnim.Text = "MBS Animation: Aus"
            Else
                CBAnim.CheckState = CheckState.Indeterminate
                CBAnim.Text = "MBS Animation: Einstellung nicht ändern"
            End If

        Catch ex As Exception
            MessageBox.Show("Fehler beim Lesen der xml-Datei", "Lesefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub CBAnim_Click(sender As Object, e As EventArgs) Handles CBAnim.Click
        ' cs still holds the state from before this click. Coming from Checked, the box always
        ' goes to Indeterminate, so a click moves Checked to "do not change".
        If cs = CheckState.Checked Then
            CBAnim.CheckState = CheckState.Indeterminate
        End If
        cs = CBAnim.CheckState

        If cs = CheckState.Checked Then
            CBAnim.Text = "MBS Animation: Ein"
        ElseIf cs = CheckState.Unchecked Then
            CBAnim.Text = "MBS Animation: Aus"
        Else
            CBAnim.Text = "MBS Animation: Einstellung nicht ändern"
        End If

    End Sub

    Private Sub BStartGleis_Click(sender As Object, e As EventArgs) Handles BStartGleis.Click


        ' A new trace forgets the old list, so tracks marked earlier can no longer be restored by
        ' BTextur_Click.
        Gesetzt.Clear()

        StartGleis = ""

        Label1.Text = "=========="
        Label2.Text = "=========="
        Label3.Text = ""
        BWeiter.Enabled = False

        ' After the call, result and ObjectList are checked: no selection or more than one
        ' selected object ends the step. Both buttons of the message box just leave.
        Functions.Object_GetSelectedList()
        If Not result Then
            MessageBox.Show("Kein Objekte ausgewählt", "Falsche Auswahl", MessageBoxButtons.OKCancel, MessageBoxIcon.Stop)
            Exit Sub
        ElseIf ObjectList.Count > 1 Then
            MessageBox.Show("Mehrere Objekte ausgewählt", "Falsche Auswahl", MessageBoxButtons.OKCancel, MessageBoxIcon.Stop)
            Exit Sub
        End If

        StartGleis = ObjectList(0)
        ' Only objects of type 1 are accepted as tracks, and the same test filters every probe
        ' hit.
        If Functions.Object_GetTyp(StartGleis) <> 1 Then
            MessageBox.Show("Kein Gleis ausgewählt", "Falsche Auswahl", MessageBoxButtons.OKCancel, MessageBoxIcon.Stop)
            Exit Sub
        End If

        ' A False return ends the step, with the labels left in their cleared state.
        If Not Functions.Object_Once(StartGleis, True, "Fehler Objekt") Then
            Exit Sub
        End If
        Functions.Object_GetSize(StartGleis)
        offset = Math.Round(ObjectSize.z / 5.4355 * 8, 2)

        Label1.Text = StartGleis
        TexturAlt = Functions.Rail_Get_Set_Texture(StartGleis)
        Functions.Rail_Get_Set_Texture(StartGleis) = TexturRichtung
        ' Listed as soon as its texture is changed, so BTextur restores it on every later exit.
        Gesetzt.Add(StartGleis)
        Functions.Rail_GetBeginEnd(StartGleis, 0)
        AnfangAlt = TrackCoordinates(0)
        EndeAlt = TrackCoordinates(1)
        ' Yes starts probing from the track's end point; No starts it from its beginning point.
        ' That point becomes StartAlt, which the next track must touch.
        If MessageBox.Show("Weiter in Pfeilrichtung?", "Richtung festlegen", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            PA0.PingPoint = EndeAlt
        Else
            PA0.PingPoint = AnfangAlt
        End If
        StartAlt = PA0.PingPoint

        ' The probe is raised by offset with direction (0, 0, -1), then tried 3 units off in +x,
        ' -x, +y and -y in that order. The first hit on a type 1 object other than StartGleis
        ' wins.
        PA0.PingPoint.z += offset
        PA0.inX = 0
        PA0.inY = 0
        PA0.inZ = -1
        PA0.SendTo = ""
        Dim GotFrom As String
        GotFrom = ""
        WeiterGleis = ""

        PA = PA0
        PA.PingPoint.x += 3
        If Functions.SendPing(PA) Then
            GotFrom = GetPing.GotFrom
            If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
        End If

        If WeiterGleis = "" Then
            PA = PA0
            PA.PingPoint.x -= 3
            If Functions.SendPing(PA) Then
                GotFrom = GetPing.GotFrom
                If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
            End If
        End If

        If WeiterGleis = "" Then
            PA = PA0
            PA.PingPoint.y += 3
            If Functions.SendPing(PA) Then
                GotFrom = GetPing.GotFrom
                If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
            End If
        End If

        If WeiterGleis = "" Then
            PA = PA0
            PA.PingPoint.y -= 3
            If Functions.SendPing(PA) Then
                GotFrom = GetPing.GotFrom
                If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
            End If
        End If

        ' If no probe hit a different track, the trace ends here with BWeiter still disabled.
        If WeiterGleis = "" Then
            MessageBox.Show("Kein weiteres Gleis", "Streckenende", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If Not Object_Once(WeiterGleis, True, "Fehler Objekt") Then
            Label1.Text = "=========="
            Label2.Text = "=========="
            Label3.Text = ""
            Exit Sub
        End If

        Label2.Text = WeiterGleis
        BWeiter.Enabled = True
        BStop.Enabled = True

    End Sub

    ''' <summary>
    ''' Moves one step: the found track becomes current, is checked against StartAlt, is marked red,
    ''' and becomes the point from which the next track is probed.
    ''' </summary>
    Private Sub BWeiter_Click(sender As Object, e As EventArgs) Handles BWeiter.Click
        StartGleis = WeiterGleis
        Label1.Text = StartGleis
        Label2.Text = "=========="
        Label3.Text = ""
        BWeiter.Enabled = False
        ' True in the retry of a crossing on its second track.
        Dim ZweitesGleis As Boolean = (index = 1)
        ' A nonzero index is used once and then reset, so later steps read the first track again.
        Functions.Rail_GetBeginEnd(StartGleis, index)
        If index = 1 Then
            index = 0
            Label3.Text = ""
        End If

        AnfangNeu = TrackCoordinates(0)
        EndeNeu = TrackCoordinates(1)

        Ueberein = 0
        ' Worked example: StartAlt (100, 0), AnfangNeu (100.4, 0.3) is 0.5 away and does not
        ' count, and EndeNeu (250, 0) is 150 away and counts. So Ueberein = 1 and the trace goes
        ' on from EndeNeu.
        If Math.Sqrt((StartAlt.x - AnfangNeu.x) ^ 2 + (StartAlt.y - AnfangNeu.y) ^ 2) > 1 Then
            Ueberein = 1
        End If
        If Math.Sqrt((StartAlt.x - EndeNeu.x) ^ 2 + (StartAlt.y - EndeNeu.y) ^ 2) > 1 Then
            Ueberein += 1
        End If

        ' 0 means both ends are within 1 of StartAlt. The step stops and auto mode is switched
        ' off.
        If Ueberein = 0 Then

            MessageBox.Show(Me, "Noch zu untersuchender Fehler", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            BWeiter.Enabled = False
            Label3.Text = ""
            Timer1.Stop()
            auto = False
            AutoWeiter.Text = "Auto Weiter"
            Exit Sub

        ElseIf Ueberein = 2 Then
            ' Type 7 is retried once with index 1. BWeiter is enabled first because PerformClick
            ' only raises Click on an enabled button. The nested call reads the same WeiterGleis
            ' and resets index after using it; if neither track joins, it stops as below.
            If Functions.Rail_GetTyp(StartGleis) = 7 And Not ZweitesGleis Then
                index = 1
                BWeiter.Enabled = True
                Label3.Text = "Stop an Kreuzung"
                BWeiter.PerformClick()
                Exit Sub
            Else
                ' A track whose ends both miss StartAlt is handled as a switch that is not set.
                ' Yes leaves BWeiter enabled so the step can be repeated by hand after the switch
                ' is set; No ends the trace. Either way auto mode is switched off.
                Functions.Object_SelectOne(False, StartGleis)
                If MessageBox.Show(Me, "Weiche ist nicht freigeschalten" & vbCrLf & vbCrLf &
                                    "Manuell freischalten?",
                                    "Stop an Weiche",
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    BWeiter.Enabled = True
                    Label3.Text = "Stop an Weiche"
                    Timer1.Stop()
                    auto = False
                    AutoWeiter.Text = "Auto Weiter"
                    Exit Sub
                Else
                    BWeiter.Enabled = False
                    Label3.Text = ""
                    Timer1.Stop()
                    auto = False
                    AutoWeiter.Text = "Auto Weiter"
                    Exit Sub
                End If
            End If
        End If


        ' The end that touches StartAlt is the entry, so probing continues from the other end.
        If Math.Sqrt((StartAlt.x - AnfangNeu.x) ^ 2 + (StartAlt.y - AnfangNeu.y) ^ 2) < 1 Then
            PA0.PingPoint = EndeNeu
        Else
            PA0.PingPoint = AnfangNeu
        End If
        Functions.Rail_Get_Set_Texture(StartGleis) = TexturRot
        Functions.Object_SelectOne(False, StartGleis)

        ' A track already listed may be a crossing or switch passed again, or a loop or track end.
        ' Yes continues the trace but leaves auto mode; No ends it. In either case StartGleis is
        ' not added in this step.
        If Gesetzt.Contains(WeiterGleis) Then
            Dim Text As String = """" & WeiterGleis & """" & vbCrLf & "ist schon in Liste vorhanden" & vbCrLf & vbCrLf
            Text += "Ja -> Weiter (Kreuzung oder Weiche)" & vbCrLf
            Text += "Nein -> Streckenende oder Schleife"
            If MessageBox.Show(Me, Text,
                                "Weiter suchen ?",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                BWeiter.Enabled = False
                Label1.Text = "=========="
                Label2.Text = "=========="
                Label3.Text = ""
                Timer1.Stop()
                auto = False
                AutoWeiter.Text = "Auto Weiter"
                Exit Sub
            Else
                Label3.Text = ""
                Timer1.Stop()
                auto = False
                AutoWeiter.Text = "Auto Weiter"
            End If
        Else
            Gesetzt.Add(StartGleis)
        End If
        StartAlt = PA0.PingPoint

        ' Same four-way probe as in BStartGleis_Click, now from the far end of the current track.
        PA0.PingPoint.z += offset
        PA0.inX = 0
        PA0.inY = 0
        PA0.inZ = -1
        PA0.SendTo = ""
        Dim GotFrom As String
        GotFrom = ""
        WeiterGleis = ""

        PA = PA0
        PA.PingPoint.x += 3
        If Functions.SendPing(PA) Then
            GotFrom = GetPing.GotFrom
            If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
        End If

        If WeiterGleis = "" Then
            PA = PA0
            PA.PingPoint.x -= 3
            If Functions.SendPing(PA) Then
                GotFrom = GetPing.GotFrom
                If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
            End If
        End If

        If WeiterGleis = "" Then
            PA = PA0
            PA.PingPoint.y += 3
            If Functions.SendPing(PA) Then
                GotFrom = GetPing.GotFrom
                If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
            End If
        End If

        If WeiterGleis = "" Then
            PA = PA0
            PA.PingPoint.y -= 3
            If Functions.SendPing(PA) Then
                GotFrom = GetPing.GotFrom
                If GotFrom <> StartGleis And Functions.Object_GetTyp(GotFrom) = 1 Then WeiterGleis = GotFrom
            End If
        End If

        If WeiterGleis = "" Then
            MessageBox.Show(Me, "Kein weiteres Gleis", "Streckenende", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Timer1.Stop()
            auto = False
            AutoWeiter.Text = "Auto Weiter"
            Exit Sub
        End If
        If Not Functions.Object_Once(WeiterGleis, True, "Fehler Objekt") Then
            BWeiter.Enabled = False
            Label1.Text = "=========="
            Label2.Text = "=========="
            Label3.Text = ""
            Timer1.Stop()
            auto = False
            AutoWeiter.Text = "Auto Weiter"
            Exit Sub
        End If
        Label2.Text = WeiterGleis
        BWeiter.Enabled = True
        ' Auto mode restarts Timer1 only after a full step; every exit above stops it.
        If auto Then Timer1.Start()

    End Sub

    ''' <summary>
    ''' Stops the trace and auto mode only. Textures and Gesetzt stay as they are, so BTextur_Click
    ''' still works afterwards.
    ''' </summary>
    Private Sub BStop_Click(sender As Object, e As EventArgs) Handles BStop.Click
        BWeiter.Enabled = False
        Label1.Text = "=========="
        Label2.Text = "=========="
        Label3.Text = ""
        Timer1.Stop()
        auto = False
        AutoWeiter.Text = "Auto Weiter"
    End Sub


    Private Sub BTextur_Click(sender As Object, e As EventArgs) Handles BTextur.Click

        ' Every listed track, the start track included, gets TexturAlt, the start track's original
        ' texture. The list is not cleared, so pressing again repeats the restore.
        If Gesetzt.Count > 0 Then

            Dim GS As String
            For Each GS In Gesetzt
                Functions.Rail_Get_Set_Texture(GS) = TexturAlt
            Next
        End If
    End Sub

    Private Sub AutoWeiter_Click(sender As Object, e As EventArgs) Handles AutoWeiter.Click

        ' Auto mode starts only while a next track is waiting; the button text doubles as the
        ' on/off state.
        If AutoWeiter.Text = "Auto Weiter" And BWeiter.Enabled = True Then
            Timer1.Interval = 25
            Timer1.Start()
            auto = True
            AutoWeiter.Text = "Auto Stop"
        Else
            Timer1.Stop()
            auto = False
            AutoWeiter.Text = "Auto Weiter"
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' The timer is stopped before the click, so message boxes shown during the step cannot
        ' trigger overlapping steps. PerformClick does nothing while BWeiter is disabled, which
        ' leaves the timer stopped.
        Timer1.Stop()
        BWeiter.PerformClick()
    End Sub
End Class

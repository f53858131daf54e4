' Wraps the numbered text commands of a connected program for rails, vehicles, signals, controls,
' texts, cameras and general scene objects. Each method joins a command number and its fields with
' semicolons. It then passes the string either to Send_Command, which returns success and leaves
' reply fields in C_Parameter alongside ResultLength, or, while Group is set, to
' Send_CommandGroup; in that case getters return placeholder values because no reply is read.
' Outcomes travel through the shared result flag and through module-level fields such as
' ObjectPos, TrackParameter, the name lists and the Follow/DriveTo structures, so callers read
' those right after the call that fills them. The helper region at the end combines several
' commands into distance, heading and copy-naming calculations.
Option Explicit On
Option Infer Off 'Faule Sau, nimmt automatisch irgendwas

Imports System
Imports System.IO
Imports System.Drawing

Module Functions
    ''' <summary>
    ''' Success flag of the last command; most methods overwrite it. Getters return sentinel or
    ''' placeholder values on failure, so callers should test it right after each call before using
    ''' the returned value.
    ''' </summary>
    Public result As Boolean
    ''' <summary>
    ''' Filled by Variable_GetVariableList with name/value pairs; cleared at the start of every call
    ''' to it, including in group mode.
    ''' </summary>
    Public VariableList As New List(Of Variables)
    ''' <summary>
    ''' Filled by Rail_GetCoordinates and Rail_GetBeginEnd; each clears it before asking, so a
    ''' failed call leaves it empty.
    ''' </summary>
    Public TrackCoordinates As New List(Of Coordinates)

#Region "Structure"
#Region "Coordinates"
    ''' <summary>
    ''' Plain x/y/z triple used both for positions and for angles; being a structure it is copied on
    ''' assignment, so values returned from the shared fields below are snapshots.
    ''' </summary>
    Public Structure Coordinates
        Dim x As Single
        Dim y As Single
        Dim z As Single
    End Structure
    ''' <summary>
    ''' Shared scratch values: the object getters zero and then overwrite these on each call.
    ''' Get_Distance_x_y_z leaves its two positions in ObjectStartPos and ObjectEndPos for
    ''' Object_DriveTo to read afterwards.
    ''' </summary>
    Public ObjectPos, ObjectAngel, ObjectSize, ObjectDeltaPos, ObjectDeltaAngel As Coordinates
    Public ObjectEndPos, ObjectStartPos, ObjectEndAngel, ObjectStartAngel As Coordinates
    ''' <summary>
    ''' Offset last applied by Object_Follow_Orientation: plus or minus a quarter turn in the
    ''' current angular unit, or 0.
    ''' </summary>
    Public OffsetAngel As Single
#End Region
#Region "Track"
    ''' <summary>
    ''' Holds the seven values of a track in reply order, filled by Rail_GetParameter from
    ''' C_Parameter(0) to C_Parameter(6); all fields are zeroed first, so a failed call leaves
    ''' zeros.
    ''' </summary>
    Public Structure Track ' 304 / 9
        Dim lg As Single 'Gesamtlänge
        Dim start As Single 'Startposition
        Dim l1 As Single    'Länge links
        Dim r As Single 'Radius
        Dim angel As Single     'Winkel
        Dim l2 As Single    'Länge rechts
        Dim c_angel As Single   'Wölbung
    End Structure
    Public TrackParameter As Track
#End Region
#Region "IsOn"
    ''' <summary>
    ''' Result of RailVehicle_GetIsOn; its reset values (empty name, index 0, position -1, direction
    ''' True) remain when the vehicle stands on nothing or the call fails.
    ''' </summary>
    Public Structure IsOn
        Dim name As String
        Dim index As Byte
        Dim position As Single
        Dim direction As Boolean
    End Structure
    Public RailVehicleIsOn As IsOn
#End Region
#Region "Text"
    ''' <summary>
    ''' Buffer shared by Text_GetText, which fills it from a reply, and Text_SetText, which sends
    ''' all its fields back; the three Byte fields are sent as decimal text and the colours as hex
    ''' text.
    ''' </summary>
    Public Structure Text
        Dim name As String
        Dim a As String
        Dim Font As String
        Dim Textcolor As String
        Dim Textstyle As Byte
        Dim Textposition As Byte
        Dim Background As Byte
        Dim Backgroundcolor As String
    End Structure
    Public Textobject As Text
#End Region
#Region "Variables"
    ''' <summary>
    ''' Element type of VariableList; name and value stay as the raw reply text, so numeric values
    ''' still need converting.
    ''' </summary>
    Public Structure Variables
        Dim name As String
        Dim value As String
    End Structure
#End Region
#Region "One Variable"
    Public Structure OneVariable
        Dim name As String
        Dim value As String
    End Structure
    Public Variable As OneVariable
#End Region
#Region "FollowAngel"
    ''' <summary>
    ''' Output of Object_Follow_Orientation and Object_RotateTo. DeltaAngel is the start z angle
    ''' minus the target z angle, folded into at most half a turn either way; Direction is -1 when
    ''' the fold subtracted a full turn, otherwise 1.
    ''' </summary>
    Public Structure FollowAngel
        Public StartAngel, EndAngel As Coordinates
        Dim DeltaAngel, Direction As Single
    End Structure
    Public FollowOrentation, RotateTo As FollowAngel
#End Region
#Region "FollowPos"
    ''' <summary>
    ''' Output of Object_DriveTo: start and end positions, the heading of the XY line between them,
    ''' its XY length, and the Z difference with its sign.
    ''' </summary>
    Public Structure FollowPos
        Dim StartPos, EndPos As Coordinates
        Dim DeltaAngel As Single
        Dim DistanceXY As Single
        Dim DistanceZ As Single
        Dim DirectionZ As Single
        Dim AlsoInZ As Boolean
        Dim FirstXY As Boolean
    End Structure
    Public DriveTo As FollowPos
#End Region
#Region "Copy"
    ''' <summary>
    ''' Filled by Object_FindCopyIndex: the two prefixes with the sign appended, the highest found
    ''' numbers plus one, and the full names built from them.
    ''' </summary>
    Public Structure copyname
        Dim NameSetz, NameCopy, NameCopyStart As String
        Dim NameGroup, NameGroupStart As String
        Dim NrCopy, NrGroup As Integer
    End Structure
    Public MakeCopy As copyname
#End Region
#Region "Ping"
    ''' <summary>
    ''' Input of SendPing: a point, three further values sent as-is after it, and a target name that
    ''' goes last in the command.
    ''' </summary>
    Public Structure PingSet
        Dim PingPoint As Coordinates
        Dim inX, inY, inZ As Single
        Dim SendTo As String
    End Structure
    Public SetPing As PingSet
    ''' <summary>
    ''' Output of SendPing: PReturn tells whether a reply arrived, with the name and point reported
    ''' back.
    ''' </summary>
    Public Structure PingGet
        Dim PReturn As Boolean
        Dim GotFrom As String
        Dim PingPoint As Coordinates
    End Structure
    Public GetPing As PingGet
#End Region
#End Region

#Region "Command API"
    ''' <summary>
    ''' Pattern shared by most getters here: result is preset to True. Group mode only queues the
    ''' command and returns an empty string; direct mode returns the first reply field, or "Error"
    ''' with result set to False.
    ''' </summary>
    Public Function Programm_GetVersion() As String 'Nr.: 1 Befehlsparameter 0 - VersionsBezeichnung
        result = True
        If Group Then
            Send_CommandGroup("1")
            Return ""
        End If
        If Send_Command("1") Then
            Return C_Parameter(0)
        Else
            result = False
            Return "Error"
        End If
    End Function
    ''' <summary>
    ''' Same pattern as Programm_GetVersion with command 2.
    ''' </summary>
    Public Function Programm_GetDir() As String 'Nr.: 2 Befehlsparameter 0 - AusführungsOrdner
        result = True
        If Group Then
            Send_CommandGroup("2")
            Return ""
        End If
        If Send_Command("2") Then
            Return C_Parameter(0)
        Else
            result = False
            Return "Error"
        End If
    End Function

    ''' <summary>
    ''' Goes through Send_CommandGroup whatever Group holds, storing its Boolean in result; the
    ''' Group flag itself is not changed here.
    ''' </summary>
    Public Sub BeginnCommandGroup() 'Nr.: 10 Befehlsparameter 0 -
        result = Send_CommandGroup("10")
    End Sub
    Public Sub EndCommandGroup() 'Nr.: 11 Befehlsparameter 0 -
        result = Send_CommandGroup("11")
    End Sub

    ''' <summary>
    ''' Command 20 in the Programm_GetVersion pattern; the ID comes back as the first reply field.
    ''' </summary>
    Public Function Project_GetID() As String 'Nr.: 20 Befehlsparameter 0 - MBS-ID
        result = True
        If Group Then
            Send_CommandGroup("20")
            Return ""
        End If
        If Send_Command("20") Then
            Return C_Parameter(0)
        Else
            result = False
            Return "Error"
        End If
    End Function
    Public Function Project_GetName() As String 'Nr.: 21 Befehlsparameter 0 - MBS-Name
        result = True
        If Group Then
            Send_CommandGroup("21")
            Return ""
        End If
        If Send_Command("21") Then
            Return C_Parameter(0)
        Else
            result = False
            Return "Error"
        End If
    End Function

    ''' <summary>
    ''' Maps the unit code in the first reply field to a name, e.g. "3" gives "m". A failed send or
    ''' any code outside "0" to "4" falls through to result False and "Error".
    ''' </summary>
    Public Function LengthUnit_GetUnit() As String 'Nr.: 40 Befehlsparameter 0 - Einheit (0-mm usw.)
        Dim unit As String
        result = True
        If Group Then
            Send_CommandGroup("40")
            Return ""
        End If
        If Send_Command("40") Then
            unit = C_Parameter(0)
            Select Case unit
                Case "0"
                    Return "mm"
                Case "1"
                    Return "cm"
                Case "2"
                    Return "dm"
                Case "3"
                    Return "m"
                Case "4"
                    Return "Zoll"
            End Select
        End If
        result = False
        Return "Error"
    End Function
    ''' <summary>
    ''' The five setters send 41 with a code that mirrors the table in LengthUnit_GetUnit, so mm is
    ''' 0 and Zoll is 4; in group mode result keeps its previous value.
    ''' </summary>
    Public Sub LengthUnit_Set_mm() 'Nr.: 41 Befehlsparameter 0 - mm
        If Group Then
            Send_CommandGroup("41;0")
            Exit Sub
        End If
        result = Send_Command("41;0")
    End Sub
    Public Sub LengthUnit_Set_cm() 'Nr.: 41 Befehlsparameter 0 - cm
        If Group Then
            Send_CommandGroup("41;1")
            Exit Sub
        End If
        result = Send_Command("41;1")
    End Sub
    Public Sub LengthUnit_Set_dm() 'Nr.: 41 Befehlsparameter 0 - dm
        If Group Then
            Send_CommandGroup("41;2")
            Exit Sub
        End If
        result = Send_Command("41;2")
    End Sub
    Public Sub LengthUnit_Set_m() 'Nr.: 41 Befehlsparameter 0 - m
        If Group Then
            Send_CommandGroup("41;3")
            Exit Sub
        End If
        result = Send_Command("41;3")
    End Sub
    Public Sub LengthUnit_Set_Zoll() 'Nr.: 41 Befehlsparameter 0 - Zoll
        If Group Then
            Send_CommandGroup("41;4")
            Exit Sub
        End If
        result = Send_Command("41;4")
    End Sub

    ''' <summary>
    ''' Only "0" and "1" are recognised; anything else, including a failed send, gives "Error" with
    ''' result False. Object_Follow_Orientation and Object_RotateTo compare this return with
    ''' "Degree".
    ''' </summary>
    Public Function AngularUnit_GetUnit() As String 'Nr.: 42 Befehlsparameter 0 - Einheit (0-Degree 1-Rad)
        Dim unit As String
        result = True
        If Group Then
            Send_CommandGroup("42")
            Return ""
        End If
        If Send_Command("42") Then
            unit = C_Parameter(0)
            Select Case unit
                Case "0"
                    Return "Degree"
                Case "1"
                    Return "Rad"
            End Select
        End If
        result = False
        Return "Error"
    End Function
    ''' <summary>
    ''' Code 0 is degrees and 1 radians, matching the table in AngularUnit_GetUnit.
    ''' </summary>
    Public Sub AngularUnit_SetDegree() 'Nr.: 43 Befehlsparameter 0 - Degree
        If Group Then
            Send_CommandGroup("43;0")
            Exit Sub
        End If
        result = Send_Command("43;0")
    End Sub
    Public Sub AngularUnit_SetRad() 'Nr.: 43 Befehlsparameter 0 - Rad
        If Group Then
            Send_CommandGroup("43;1")
            Exit Sub
        End If
        result = Send_Command("43;1")
    End Sub

    ''' <summary>
    ''' In group mode the getter returns True as a placeholder. Otherwise only a first reply field
    ''' of exactly "1" gives True, and it is read without checking result, so test result
    ''' afterwards. The setter sends 51 with 1 or 0.
    ''' </summary>
    Public Property AnimationMBS_Get_Set() As Boolean 'Nr.: 50/51 Befehlsparameter 0, bzw 1 - true/false
        Get
            If Group Then
                Send_CommandGroup("50")
                Return True
            End If
            result = Send_Command("50")
            Return (C_Parameter(0) = "1")
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value Then
                    Send_CommandGroup("51;1")
                Else
                    Send_CommandGroup("51;0")
                End If
                Exit Property
            End If
            If value Then
                result = Send_Command("51;1")
            Else
                result = Send_Command("51;0")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same scheme as AnimationMBS_Get_Set with commands 52 and 53.
    ''' </summary>
    Public Property SoundMBS_Get_Set() As Boolean 'Nr.: 52/53 Befehlsparameter 0, bzw 1 - true/false
        Get
            If Group Then
                Send_CommandGroup("52")
                Return True
            End If
            result = Send_Command("52")
            Return (C_Parameter(0) = "1")
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value Then
                    Send_CommandGroup("53;1")
                Else
                    Send_CommandGroup("53;0")
                End If
                Exit Property
            End If
            If value Then
                result = Send_Command("53;1")
            Else
                result = Send_Command("53;0")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same scheme as AnimationMBS_Get_Set with commands 54 and 55.
    ''' </summary>
    Public Property SimulationMBS_Get_Set() As Boolean 'Nr.: 54/55 Befehlsparameter 0, bzw 1 - true/false
        Get
            If Group Then
                Send_CommandGroup("54")
                Return True
            End If
            result = Send_Command("54")
            Return (C_Parameter(0) = "1")
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value Then
                    Send_CommandGroup("55;1")
                Else
                    Send_CommandGroup("55;0")
                End If
                Exit Property
            End If
            If value Then
                result = Send_Command("55;1")
            Else
                result = Send_Command("55;0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reply fields alternate name, value, name, value; e.g. {"Speed","12","Mode","A"} yields two
    ''' entries, Speed=12 and Mode=A, so the reply must hold an even number of fields.
    ''' </summary>
    Public Sub Variable_GetVariableList() 'Nr.: 60 Befehlsparameter 0,2,4 - VariableName, 1,3,5 - Variablevalue
        Dim V As Variables
        Dim i As Integer
        VariableList.Clear()
        If Group Then
            Send_CommandGroup("60")
            Exit Sub
        End If
        result = Send_Command("60")
        ' A reply with ResultLength of 1 or less counts as empty and turns result False, leaving
        ' VariableList empty.
        If result And ResultLength > 1 Then
            For i = 0 To C_Parameter.Count - 1 Step 2
                ' V is a structure, so each Add stores its own copy and reusing V in the next pass
                ' does not alter earlier entries.
                V.name = C_Parameter(i)
                V.value = C_Parameter(i + 1)
                VariableList.Add(V)
            Next
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' The getter returns -999.999 when the send fails or the reply is too short, and 0.0 in group
    ''' mode. The setter sends the number as text in the current culture's format, and CSng reads
    ''' replies back the same way.
    ''' </summary>
    Public Property Variable_Get_Set_Number(ByVal name As String) As Single 'Nr.: 61/62 Befehlsparameter 0 - VariablenName, 1-Value)
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"61", name}))
                Return 0.0
            End If
            result = Send_Command(String.Join(";", {"61", name}))
            If result And ResultLength > 1 Then
                Return CSng(C_Parameter(0))
            Else
                Return -999.999
            End If
        End Get
        Set(ByVal value As Single)
            If Group Then
                Send_CommandGroup(String.Join(";", {"62", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"62", name, value}))
        End Set
    End Property
    ''' <summary>
    ''' Text twin of Variable_Get_Set_Number using the same commands 61 and 62; failure returns
    ''' "Error" and group mode an empty string.
    ''' </summary>
    Public Property Variable_Get_Set_Text(ByVal name As String) As String 'Nr.: 61/62 Befehlsparameter 0 - VariablenName, 1-Value)
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"61", name}))
                Return ""
            End If
            result = Send_Command(String.Join(";", {"61", name}))
            If result And ResultLength > 1 Then
                Return C_Parameter(0)
            Else
                Return "Error"
            End If
        End Get
        Set(ByVal value As String)
            If Group Then
                Send_CommandGroup(String.Join(";", {"62", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"62", name, value}))
        End Set
    End Property

    ''' <summary>
    ''' CountdownList holds the names from Countdows_Get, sorted; CountdownValue holds one display
    ''' string per name in the same order, built by CountdownListRest_Get.
    ''' </summary>
    Private CountdownList, CountdownValue As New List(Of String)
    ''' <summary>
    ''' onlyactive sends 1 as the filter field, otherwise 0. The list is filled whenever
    ''' ResultLength exceeds 1, independent of result, and sorted by name, so CountdownListRest_Get
    ''' walks it alphabetically.
    ''' </summary>
    Public Sub Countdows_Get(Optional ByVal onlyactive As Boolean = True) 'Nr.: 70 Befehlsparameter 0 Name , 1 Insgesamt in sec, 2 Restzeit in sec
        Dim s As String
        CountdownList.Clear()
        If Group Then
            If onlyactive Then
                Send_CommandGroup(String.Join(";", {"70", "1"}))
            Else
                Send_CommandGroup(String.Join(";", {"70", "0"}))
            End If
            Exit Sub
        End If
        If onlyactive Then
            result = Send_Command(String.Join(";", {"70", "1"}))
        Else
            result = Send_Command(String.Join(";", {"70", "0"}))
        End If
        If ResultLength > 1 Then
            For Each s In C_Parameter
                CountdownList.Add(s)
            Next
            CountdownList.Sort()
        End If
    End Sub
    Public Sub CountdownRest_Get(ByVal name As String) 'Nr.: 71 Befehlsparameter 0 - Anzahl der Countdowns, 1-Name, 2 - Value, ...
    End Sub
    ''' <summary>
    ''' Needs Countdows_Get first; with an empty list it returns without clearing CountdownValue.
    ''' For each name it sends 71 and formats the reply, e.g. fields "30","60","1" give " Rest=30s
    ''' von 60s Autostart". A failed query records the expired text instead, so both lists stay
    ''' index-aligned.
    ''' </summary>
    Public Sub CountdownListRest_Get() 'Nr.: 71;s Befehlsparameter 0 - Rest, 1-Gesamt, 2 Autorestart
        Dim s, d As String
        If CountdownList.Count <= 0 Then Exit Sub
        CountdownValue.Clear()
        For Each s In CountdownList
            result = Send_Command(String.Join(";", {"71", s}))
            If result Then
                d = " Rest=" + C_Parameter(0) + "s von " + C_Parameter(1) + "s"
                If C_Parameter(2) = "1" Then
                    d = d + " Autostart"
                End If
                CountdownValue.Add(d)
            Else
                CountdownValue.Add(" Countdown ist abgelaufen")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Seconds are sent as text of the Single in the current culture's format.
    ''' </summary>
    Public Sub AnimationMBS_Start(ByVal seconds As Single) 'Nr:80 Befehlsparameter 0 - Seconds an, StandardAnimation
        If Group Then
            Send_CommandGroup(String.Join(";", {"80", seconds}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"80", seconds}))
    End Sub

    ''' <summary>
    ''' Shared by Object_GetList, Object_GetSelectedList, Object_FindCopyIndex, Object_Count and
    ''' Object_Once; each list call replaces its contents, so read it before the next such call.
    ''' </summary>
    Public ObjectList As New List(Of String)
    ''' <summary>
    ''' On success ObjectList takes the reply fields from C_Parameter; a reply with ResultLength 1
    ''' or less, or a failed send, leaves it cleared with result False.
    ''' </summary>
    Public Sub Object_GetList(ByVal typ As Byte) 'Nr.: 100 Befehlsparameter 0 - (byte) Typ (Bedeutung)
        ObjectList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"100", typ}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"100", typ}))
        If result And ResultLength > 1 Then
            ObjectList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Returns the type number from the first reply field, -1 on failure, and 1 as a placeholder in
    ''' group mode; Object_Count and Object_Once treat -1 as a missing object.
    ''' </summary>
    Public Function Object_GetTyp(ByVal name As String) As Integer
        If Group Then
            Send_CommandGroup(String.Join(";", {"101", name}))
            Return 1
        End If
        result = Send_Command(String.Join(";", {"101", name}))
        If result Then
            Return CInt(C_Parameter(0))
        Else
            Return -1
        End If
    End Function

    'Nr.:102-108 Befehlsparameter 0 - ObjektName; 1 extra oder nicht 's'
    Public Property Object_Position_Get_Set(ByVal name As String) As Coordinates 'Nr.: 102/103 Befehlsparameter 0 - ObjektName, 1 - new Position x, 2 - y, 3 - z
        Get       'mehrere Parameter
            ' ObjectPos is zeroed first, so both a failed read and group mode return (0,0,0);
            ' check result to tell a failure from an object at the origin. The setter sends x, y
            ' and z as three fields after the name.
            ObjectPos.x = 0.0
            ObjectPos.y = 0.0
            ObjectPos.z = 0.0
            If Group Then
                Send_CommandGroup(String.Join(";", {"102", name}))
                Return ObjectPos
            End If
            result = Send_Command(String.Join(";", {"102", name}))
            If result Then
                ObjectPos.x = CSng(C_Parameter(0))
                ObjectPos.y = CSng(C_Parameter(1))
                ObjectPos.z = CSng(C_Parameter(2))
                Return ObjectPos
            Else
                Return ObjectPos
            End If
        End Get
        Set(ByVal value As Coordinates)
            If Group Then
                Send_CommandGroup(String.Join(";", {"103", name, value.x, value.y, value.z}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"103", name, value.x, value.y, value.z}))
        End Set
    End Property
    Public Property Object_Angel_Get_Set(ByVal name As String) As Coordinates 'Nr.:104/105 Befehlsparameter 0 - ObjektName, 1 - new Angel x, 2 - y, 3 - z
        Get       'mehrere Parameter
            ' Same scheme as the position property with commands 104/105; a failure returns zero
            ' angles.
            ObjectAngel.x = 0.0
            ObjectAngel.y = 0.0
            ObjectAngel.z = 0.0
            If Group Then
                Send_CommandGroup(String.Join(";", {"104", name}))
                Return ObjectAngel
            End If
            result = Send_Command(String.Join(";", {"104", name}))
            If result Then
                ObjectAngel.x = CSng(C_Parameter(0))
                ObjectAngel.y = CSng(C_Parameter(1))
                ObjectAngel.z = CSng(C_Parameter(2))
                Return ObjectAngel
            Else
                Return ObjectAngel
            End If
        End Get
        Set(ByVal value As Coordinates)
            If Group Then
                Send_CommandGroup(String.Join(";", {"105", name, value.x, value.y, value.z}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"105", name, value.x, value.y, value.z}))
        End Set
    End Property
    ''' <summary>
    ''' -1.0 marks both failure and group mode; the setter sends a single factor after the name.
    ''' </summary>
    Public Property Object_Scale_Get_Set(ByVal name As String) As Single 'Nr.: 106/107 Befehlsparameter 0 - ObjektName, 1 - new Scale  (Als Faktor, in beide Richtungen gleich)
        Get       'mehrere Parameter
            If Group Then
                Send_CommandGroup(String.Join(";", {"106", name}))
                Return -1.0
            End If
            result = Send_Command(String.Join(";", {"106", name}))
            If result Then
                Return CSng(C_Parameter(0))
            Else
                Return -1.0
            End If
        End Get
        Set(ByVal value As Single)
            If Group Then
                Send_CommandGroup(String.Join(";", {"107", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"107", name, value}))
        End Set
    End Property
    ''' <summary>
    ''' Fills ObjectSize instead of returning a value; it stays zero on failure or in group mode.
    ''' </summary>
    Public Sub Object_GetSize(ByVal name As String) 'Nr.: 108 Befehlsparameter 0 - ObjektName, 1 - Size x, 2 - y, 3 - z
        ObjectSize.x = 0
        ObjectSize.y = 0
        ObjectSize.z = 0
        If Group Then
            Send_CommandGroup(String.Join(";", {"108", name}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"108", name}))
        If result Then
            ObjectSize.x = CSng(C_Parameter(0))
            ObjectSize.y = CSng(C_Parameter(1))
            ObjectSize.z = CSng(C_Parameter(2))
        End If
    End Sub

    ''' <summary>
    ''' Like Object_GetList but for the current selection via 130; an empty reply gives an empty
    ''' ObjectList and result False.
    ''' </summary>
    Public Sub Object_GetSelectedList() 'Nr.: 130 Befehlsparameter 0 - alle ausgewählten Namen
        ObjectList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"130"}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"130"}))
        If result And ResultLength > 1 Then
            ObjectList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Sends 131 with the add field 0 and no names.
    ''' </summary>
    Public Sub Object_SelectNothing() 'Nr.: 131;0 Befehlsparameter 0 - nix
        If Group Then
            Send_CommandGroup("131;0")
            Exit Sub
        End If
        result = Send_Command("131;0")
    End Sub
    ''' <summary>
    ''' The field after 131 is 1 when add is set, else 0, followed by the single name, e.g.
    ''' "131;1;Lok".
    ''' </summary>
    Public Sub Object_SelectOne(ByVal add As Boolean, ByVal name As String) 'Nr.: 131;1 Befehlsparameter 0 - Addiere ausgewähltes; 1 - name
        Dim c As String = "131;"
        If add Then
            c = c + "1"
        Else
            c = c + "0"
        End If
        If Group Then
            Send_CommandGroup(String.Join(";", {c, name}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {c, name}))
    End Sub
    ''' <summary>
    ''' Appends every name to the same command, e.g. add False and {"A","B"} gives "131;0;A;B". An
    ''' empty list sends nothing and leaves result as it was.
    ''' </summary>
    Public Sub Object_SelectList(ByVal add As Boolean, ByVal list As List(Of String)) 'Nr.: 131;nxtNames Befehlsparameter 0 - nxt_Name;...
        Dim c, d As String
        c = "131;"
        If add Then
            c = c + "1"
        Else
            c = c + "0"
        End If
        If list.Count > 0 Then
            For Each d In list
                c = String.Join(";", {c, d})
            Next
            If Group Then
                Send_CommandGroup(c)
            Else
                result = Send_Command(c)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends 132 with seven fields: the point's x, y and z, then inX, inY and inZ, then SendTo; the
    ''' numbers use ToString in the current culture.
    ''' </summary>
    Public Function SendPing(ByVal Ping As PingSet) As Boolean 'Nr.:132 Befehlsparameter 0 - X global, 1 - Y global, 2 - Z global (eventuell) 3 - Maske, 4 - GraphikObjektName, 5 - NamePinger, 6 - min 3, max 6
        Dim c As String = "132"
        c = String.Join(";", {c, Ping.PingPoint.x.ToString, Ping.PingPoint.y.ToString, Ping.PingPoint.z.ToString, Ping.inX.ToString, Ping.inY.ToString, Ping.inZ.ToString, Ping.SendTo})
        If Group Then
            Send_CommandGroup(c)
            Return True
        End If
        result = Send_Command(c)
        ' A ResultLength of 1 counts as no answer. Otherwise the reply holds the sender name
        ' followed by x, y and z, which are copied into GetPing. Group mode returns True without
        ' touching GetPing.
        If Not result Or ResultLength = 1 Then
            GetPing.PReturn = False
            Return False
        End If
        GetPing.GotFrom = (C_Parameter(0))
        GetPing.PingPoint.x = CSng(C_Parameter(1))
        GetPing.PingPoint.y = CSng(C_Parameter(2))
        GetPing.PingPoint.z = CSng(C_Parameter(3))
        GetPing.PReturn = True
        Return True
    End Function

    Public Sub Object_AddFromCataog(ByVal GUI As String, ByVal name As String) 'Nr.: 134 Befehlsparameter 0 - Catog-GUI, 1 - GraphikObjektName (ohne Angabe wird der letzte, oder erste ausgewählt/oder erzeugt)
        If Group Then
            Send_CommandGroup(String.Join(";", {"134", GUI, name}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"134", GUI, name}))
    End Sub
    ''' <summary>
    ''' Sends the source name and the new name; command 137 for renaming uses the same two-name
    ''' shape.
    ''' </summary>
    Public Sub Object_Clone(ByVal objectname As String, ByVal clonename As String) 'Nr.: 135 Befehlsparameter 0 - Object Name, 1 - new Name
        If Group Then
            Send_CommandGroup(String.Join(";", {"135", objectname, clonename}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"135", objectname, clonename}))
    End Sub
    Public Sub Object_Delete(ByVal objectname As String) 'Nr.: 136 Befehlsparameter 0 - Object Name
        If Group Then
            Send_CommandGroup(String.Join(";", {"136", objectname}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"136", objectname}))
    End Sub
    Public Sub Object_Rename(ByVal oldname As String, ByVal newname As String) 'Nr.: 137 Befehlsparameter 0 - Old Name, 1 - new Name
        If Group Then
            Send_CommandGroup(String.Join(";", {"137", oldname, newname}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"137", oldname, newname}))
    End Sub

    Public Sub Object_GroupSelected(ByVal groupname As String) 'Nr.: 138 Befehlsparameter 0 - Grouname
        If Group Then
            Send_CommandGroup(String.Join(";", {"138", groupname}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"138", groupname}))
    End Sub 'Gruppiere ausgewählte
    ''' <summary>
    ''' Builds "138;group;name1;name2", e.g. "Zug" with {"A","B"} gives "138;Zug;A;B". An empty list
    ''' sends nothing, unlike Object_GroupSelected, which always sends.
    ''' </summary>
    Public Sub Object_GroupList(ByVal groupname As String, ByVal list As List(Of String)) 'Nr.: 138 Befehlsparameter 0 - Grouname; 1 - name; ....
        Dim c, d As String
        c = String.Join(";", {"138", groupname}) 'Gruppiere Liste
        If list.Count > 0 Then
            For Each d In list
                c = String.Join(";", {c, d})
            Next
            If Group Then
                Send_CommandGroup(c)
            Else
                result = Send_Command(c)
            End If
        End If
    End Sub
    Public Sub Object_Unguoup(ByVal name As String) 'Nr.: 139 Befehlsparameter 0 - Grouname
        If Group Then
            Send_CommandGroup(String.Join(";", {"139", name}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"139", name}))
    End Sub

    ''' <summary>
    ''' The first name is sent as the follower and the second as the object it follows;
    ''' Object_UnlinkObject takes only the follower.
    ''' </summary>
    Public Sub Object_LinkObject(ByVal follower As String, ByVal followme As String) 'Nr.: 140 Befehlsparameter 0 - FollowObject, 1 - FollowMeObject
        If Group Then
            Send_CommandGroup(String.Join(";", {"140", follower, followme}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"140", follower, followme}))
    End Sub
    Public Sub Object_UnlinkObject(ByVal name As String) 'Nr.: 141 Befehlsparameter 0 - FollowObjectName
        If Group Then
            Send_CommandGroup(String.Join(";", {"141", name}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"141", name}))
    End Sub
    ''' <summary>
    ''' Returns the first reply field when ResultLength exceeds 1, else "NoLink", without checking
    ''' result; group mode returns an empty string.
    ''' </summary>
    Public Function Object_GetLinkedObject(ByVal name As String) As String 'Nr.: 142 Befehlsparameter 0 - Grouname 'Nachsehen was Gefunden wurde
        If Group Then
            Send_CommandGroup(String.Join(";", {"142", name}))
            Return ""
        End If
        result = Send_Command(String.Join(";", {"142", name}))
        If ResultLength > 1 Then
            Return C_Parameter(0)
        End If
        Return "NoLink"
    End Function

    ''' <summary>
    ''' Only a first reply field of "1" reads as True; failure gives False and group mode True. The
    ''' setter sends 1 or 0 after the name.
    ''' </summary>
    Public Property Object_Visible_Get_Set(ByVal name As String) As Boolean 'Nr.: 143/144 Befehlsparameter 0 - ObjektName, 1 Value - true/false (1/0)
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"143", name}))
                Return True
            End If
            result = Send_Command(String.Join(";", {"143", name}))
            If result Then
                Return (C_Parameter(0) = "1")
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value Then
                    Send_CommandGroup(String.Join(";", {"144", name, "1"}))
                Else
                    Send_CommandGroup(String.Join(";", {"144", name, "0"}))
                End If
                Exit Property
            End If
            If value Then
                result = Send_Command(String.Join(";", {"144", name, "1"}))
            Else
                result = Send_Command(String.Join(";", {"144", name, "0"}))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled by Object_GetAnimatedObjectsList from command 150; cleared on every call.
    ''' </summary>
    Public AnimatedList As New List(Of String)
    Public Sub Object_GetAnimatedObjectsList() 'Nr.: 150 Befehlsparameter 0 - all animated names in project
        AnimatedList.Clear()
        If Group Then
            Send_CommandGroup("150")
            Exit Sub
        End If
        result = Send_Command("150")
        If result And ResultLength > 1 Then
            AnimatedList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' An empty AnimationName leaves an empty field, e.g. ("Lok", True, False) gives
    ''' "151;Lok;;1;0". forward maps to 1 or -1 and restart to 1 or 0.
    ''' </summary>
    Public Sub Object_AnimationStart(ByVal ObjectName As String, ByVal forward As Boolean, ByVal restart As Boolean, Optional ByVal AnimationName As String = "") 'Nr.: 151 Befehlsparameter 0 - ObjectName; 1 - AnimationName; 2 - forward; 3 - restart
        Dim c As String
        c = String.Join(";", {"151", ObjectName})
        If AnimationName = "" Then c = c + ";" Else c = String.Join(";", {c, AnimationName})
        If forward Then c = String.Join(";", {c, "1"}) Else c = String.Join(";", {c, "-1"})
        If restart Then c = String.Join(";", {c, "1"}) Else c = String.Join(";", {c, "0"})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    ''' <summary>
    ''' Unlike start and reset, an empty AnimationName is left out entirely, giving just "152;Lok".
    ''' </summary>
    Public Sub Object_AnimationStop(ByVal ObjectName As String, Optional ByVal AnimationName As String = "") 'Nr.: 152 Befehlsparameter 0 - ObjectName; 1 - AnimationName
        Dim c As String
        c = String.Join(";", {"152", ObjectName})
        If Not (AnimationName = "") Then c = String.Join(";", {c, AnimationName})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    ''' <summary>
    ''' An empty AnimationName again leaves an empty field; tobeginn sends 0 and otherwise 1, e.g.
    ''' "153;Lok;;0".
    ''' </summary>
    Public Sub Object_AnimationReset(ByVal Objectname As String, ByVal tobeginn As Boolean, Optional ByVal AnimationName As String = "") 'Nr.: 153 Befehlsparameter 0 - ObjectName; 1 - AnimationName; tobeginn
        Dim c As String
        c = String.Join(";", {"153", Objectname})
        If AnimationName = "" Then c = c + ";" Else c = String.Join(";", {c, AnimationName})
        If tobeginn Then c = String.Join(";", {c, "0"}) Else c = String.Join(";", {c, "1"})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    ''' <summary>
    ''' Sends 153 with the target point as its last field in place of the 0/1 flag, e.g. ToPoint 2.5
    ''' gives "153;Lok;;2.5" under a culture with a dot separator.
    ''' </summary>
    Public Sub Object_AnimationSet(ByVal Objectname As String, ByVal ToPoint As Single, Optional ByVal AnimationName As String = "") 'Nr.: 153 Befehlsparameter 0 - ObjectName; 1 - AnimationName; ToPoint
        Dim c As String
        c = String.Join(";", {"153", Objectname})
        If AnimationName = "" Then c = c + ";" Else c = String.Join(";", {c, AnimationName})
        c = String.Join(";", {c, ToPoint.ToString})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    ''' <summary>
    ''' Same empty-field rule as Object_AnimationStart; restart maps to 1 or 0.
    ''' </summary>
    Public Sub Object_SoundStart(ByVal ObjectName As String, ByVal restart As Boolean, Optional ByVal SoundName As String = "") 'Nr.: 161 Befehlsparameter 0 - ObjectName; 1 - SoundName; 2 - restart
        Dim c As String
        c = String.Join(";", {"161", ObjectName})
        If SoundName = "" Then c = c + ";" Else c = String.Join(";", {c, SoundName})
        If restart Then c = String.Join(";", {c, "1"}) Else c = String.Join(";", {c, "0"})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    ''' <summary>
    ''' An empty SoundName is dropped rather than sent as an empty field.
    ''' </summary>
    Public Sub Object_SoundPause(ByVal ObjectName As String, Optional ByVal SoundName As String = "") 'Nr.: 162 Befehlsparameter 0 - ObjectName; 1 - SoundName
        Dim c As String
        c = String.Join(";", {"162", ObjectName})
        If Not (SoundName = "") Then c = String.Join(";", {c, SoundName})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    Public Sub Object_SoundStop(ByVal ObjectName As String, Optional ByVal SoundName As String = "") 'Nr.: 163 Befehlsparameter 0 - ObjectName; 1 - SoundName
        Dim c As String
        c = String.Join(";", {"163", ObjectName})
        If Not (SoundName = "") Then c = String.Join(";", {c, SoundName})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub

    ''' <summary>
    ''' Each colour triple becomes six hex digits through HexFromRGB, e.g. 255,128,0 gives "FF8000".
    ''' The command thus reads "201;sky;ambient;diffuse;1", with lighton as the last field.
    ''' </summary>
    Public Sub Light_SetByRGB(ByVal skyR As Byte, ByVal skyG As Byte, ByVal skyB As Byte, ByVal ambR As Byte, ByVal ambG As Byte, ByVal ambB As Byte, ByVal difR As Byte, ByVal difG As Byte, ByVal difB As Byte, ByVal lighton As Boolean) 'Nr.: 201 Befehlsparameter 0 - SkyColor; 1 - AmbientColor; 2 - DiffuseColor; 3 - LightOff
        Dim c As String
        c = "201"
        c = String.Join(";", {c, HexFromRGB(skyR, skyG, skyB)})
        c = String.Join(";", {c, HexFromRGB(ambR, ambG, ambB)})
        c = String.Join(";", {c, HexFromRGB(difR, difG, difB)})
        If lighton Then c = String.Join(";", {c, "1"}) Else c = String.Join(";", {c, "0"})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
    ''' <summary>
    ''' Same command 201, but the three colours are passed through unchanged, so they are expected
    ''' in the hex form HexFromRGB produces.
    ''' </summary>
    Public Sub Light_SetByValue(ByVal sky As String, ByVal ambient As String, ByVal diffus As String, ByVal lighton As Boolean) 'Nr.: 201 Befehlsparameter 0 - SkyColor; 1 - AmbientColor; 2 - DiffuseColor; 3 - LightOff
        Dim c As String
        c = "201"
        c = String.Join(";", {c, sky})
        c = String.Join(";", {c, ambient})
        c = String.Join(";", {c, diffus})
        If lighton Then c = String.Join(";", {c, "1"}) Else c = String.Join(";", {c, "0"})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
#End Region

#Region "Camera"
    ''' <summary>
    ''' Filled by Camera_GetList from command 250; cleared on every call.
    ''' </summary>
    Public CameraList As New List(Of String)
    Public Sub Camera_GetList() 'Nr.: 250 Befehlsparameter 0 - all camera names in project
        CameraList.Clear()
        If Group Then
            Send_CommandGroup("250")
            Exit Sub
        End If
        result = Send_Command("250")
        If result And ResultLength > 1 Then
            CameraList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Sends 260 directly with no group branch and reads the reply. The first reply field is Base64
    ''' image data, which is put on the clipboard through Base64ToImage.
    ''' </summary>
    Public Sub Screeshot_ToClipboard(ByVal camera As String, ByVal width As Integer, ByVal hight As Integer, ByVal compress As Integer)
        '260 Befehlsparameter 0 - Kameraname (ohne Angabe, dann aktive); 1 - breite in Pixel; 2 - höhe in Pixel; 3 - comprimieren (0-100) (hier wird als Bild an MBS zurück gegeben
        result = Send_Command(String.Join(";", {"260", camera, width, hight, compress}))
        If result Then Clipboard.SetImage(Base64ToImage(C_Parameter(0)))
    End Sub
    ''' <summary>
    ''' Same request as Screeshot_ToClipboard; the decoded image is written to Name in JPEG format
    ''' whatever extension Name has, and is disposed after saving.
    ''' </summary>
    Public Sub Screenshot_Save(ByVal camera As String, ByVal width As Integer, ByVal hight As Integer, ByVal compress As Integer, ByVal Name As String)
        '260 Befehlsparameter 0 - Kameraname (ohne Angabe, dann aktive); 1 - breite in Pixel; 2 - höhe in Pixel; 3 - comprimieren (0-100) (hier wird als Bild an MBS zurück gegeben
        result = Send_Command(String.Join(";", {"260", camera, width, hight, compress}))
        If result Then
            Using img As Image = Base64ToImage(C_Parameter(0))
                img.Save(Name, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Decodes Base64 into a byte array and builds the image over a MemoryStream; invalid Base64
    ''' throws FormatException from Convert.FromBase64String. The stream is not closed here because
    ''' an Image made by Image.FromStream needs its stream for its lifetime.
    ''' </summary>
    Public Function Base64ToImage(ByVal base64Code As String) As Image
        Dim strm As MemoryStream
        Dim bytes As Byte() = Convert.FromBase64String(base64Code)
        strm = New MemoryStream(bytes, 0, bytes.Length)
        Return Image.FromStream(strm, True)
    End Function
    ''' <summary>
    ''' The getter turns a 2D camera in drawing mode into "2D-Kamera (technische Zeichnung)" and
    ''' reads the reply without checking result. The setter adds the drawing-mode field only for
    ''' "2D-Kamera", taking it from Set_technicview.
    ''' </summary>
    Public Property Camera_Active_Get_Set(Optional ByVal Set_technicview As Boolean = False) As String
        'Nr.: 270 Befehlsparameter 0 - CameraName; 1 - 0-unText / 1-andereText (Ist nur für 2D-Kamera)     Set: 271 Befehlsparameter 0 - neue aktive Kamera; 1 - (ohne Angabe kein Wechsel der textuelle Ansicht unverändert)
        Get
            If Group Then
                Send_CommandGroup("270")
                Return ""
            End If
            result = Send_Command("270")
            If C_Parameter(0) = "2D-Kamera" Then
                If C_Parameter(1) = "1" Then
                    Return C_Parameter(0) + " (technische Zeichnung)"
                End If
            End If
            Return C_Parameter(0)
        End Get
        Set(ByVal value As String)
            If Group Then
                If value = "2D-Kamera" Then
                    If Set_technicview Then
                        Send_CommandGroup(String.Join(";", {"271", value, "1"}))
                    Else
                        Send_CommandGroup(String.Join(";", {"271", value, "0"}))
                    End If
                Else
                    Send_CommandGroup(String.Join(";", {"271", value}))
                End If
                Exit Property
            End If
            If value = "2D-Kamera" Then
                If Set_technicview Then
                    result = Send_Command(String.Join(";", {"271", value, "1"}))
                Else
                    result = Send_Command(String.Join(";", {"271", value, "0"}))
                End If
            Else
                result = Send_Command(String.Join(";", {"271", value}))
            End If
        End Set
    End Property
#End Region

#Region "Rail"
    ''' <summary>
    ''' Filled by Rail_GetList from command 300; replaced on each call.
    ''' </summary>
    Public RailList As New List(Of String)
    Public Sub Rail_GetList(ByVal typ As Byte) 'Nr.: 300 Befehlsparameter 0 - Typ (typ)
        RailList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"300", typ}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"300", typ}))
        If result And ResultLength > 1 Then 'Nr.: 301 Befehlsparameter 0 - Track-Typ (typ)
            RailList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Rail_GetParameter, Rail_GetCoordinates and Rail_GetBeginEnd call this first and stop with -1
    ''' when it fails; the call also overwrites result.
    ''' </summary>
    Public Function Rail_GetTyp(ByVal name As String) As Integer 'Nr. 301 Befehlsparameter 0 - RailName
        If Group Then
            Send_CommandGroup(String.Join(";", {"301", name}))
            Return -1
        End If
        result = Send_Command(String.Join(";", {"301", name}))
        If result Then
            Return CInt(C_Parameter(0))
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the first reply field as an Integer, or -1 on failure and in group mode.
    ''' </summary>
    Public Function Rail_GetTracks(ByVal name As String) As Integer 'Nr. 302 Befehlsparameter 0 - Tracklänge
        If Group Then
            Send_CommandGroup(String.Join(";", {"302", name}))
            Return -1
        End If
        result = Send_Command(String.Join(";", {"302", name}))
        If result Then
            Return CInt(C_Parameter(0))
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Zeroes TrackParameter, checks through Rail_GetTyp that the rail exists, then sends 303 with
    ''' coordinate set 0 and copies seven fields in order. Returns the rail type, or -1; the passed
    ''' index is sent unchanged.
    ''' </summary>
    Public Function Rail_GetParameter(ByVal name As String, ByVal index As Byte) As Integer
        Dim typ As Integer
        TrackParameter.lg = 0
        TrackParameter.start = 0
        TrackParameter.l1 = 0
        TrackParameter.r = 0
        TrackParameter.angel = 0
        TrackParameter.l2 = 0
        TrackParameter.c_angel = 0
        If Group Then
            Send_CommandGroup(String.Join(";", {"303", name, index, "0"}))
            Return -1
        End If
        typ = Rail_GetTyp(name)
        If typ = -1 Then Return -1 'nicht vorhanden
        result = Send_Command(String.Join(";", {"303", name, index, "0"}))
        If Not result Then Return -1
        TrackParameter.lg = CSng(C_Parameter(0))
        TrackParameter.start = CSng(C_Parameter(1))
        TrackParameter.l1 = CSng(C_Parameter(2))
        TrackParameter.r = CSng(C_Parameter(3))
        TrackParameter.angel = CSng(C_Parameter(4))
        TrackParameter.l2 = CSng(C_Parameter(5))
        TrackParameter.c_angel = CSng(C_Parameter(6))
        Return typ
    End Function
    ''' <summary>
    ''' Returns the rail type or -1, and fills TrackCoordinates with the points of one track; group
    ''' mode queues the command with the caller's index and returns -1.
    ''' </summary>
    Public Function Rail_GetCoordinates(ByVal name As String, ByVal index As Byte) As Integer 'Nr.: 303 Befehlsparameter 0 - RailName; 1 - TrackIndex; 2 - Coordinateset
        Dim typ, i As Integer
        Dim co As Coordinates
        TrackCoordinates.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"303", name, index, "1"}))
            Return -1
        End If
        typ = Rail_GetTyp(name)
        If typ = -1 Then Return -1 'nicht vorhanden
        ' The index actually sent depends on the type. For types 4, 5, 6 and 9 the caller's index
        ' is replaced by the current one from Rail_TrackIndex_Get_Set; type 7 keeps it, and every
        ' other type uses 0.
        If typ = 4 Or typ = 5 Or typ = 6 Or typ = 9 Then 'Es ist ein Standartschienensystem
            index = Rail_TrackIndex_Get_Set(name)
        ElseIf typ = 7 Then 'Es ist eine Parallele Schiene
            index = index
        Else
            index = 0
        End If
        result = Send_Command(String.Join(";", {"303", name, index, "1"}))
        If Not result Then Return -1
        ' Fields 0 to 6 precede the points, which follow as x, y, z triples from field 7; e.g. 13
        ' fields give points at 7-9 and 10-12. The field count after 7 must be a multiple of
        ' three.
        For i = 7 To C_Parameter.Count - 1 Step 3
            co.x = CSng(C_Parameter(i))
            co.y = CSng(C_Parameter(i + 1))
            co.z = CSng(C_Parameter(i + 2))
            TrackCoordinates.Add(co)
        Next
        Return typ
    End Function
    ''' <summary>
    ''' Same request as Rail_GetCoordinates, but keeps only the first and last point, so
    ''' TrackCoordinates ends with exactly two entries on success.
    ''' </summary>
    Public Function Rail_GetBeginEnd(ByVal name As String, ByVal index As Byte) As Integer 'Nr.: 303 Befehlsparameter 0 - RailName; 1 - TrackIndex; 2 - Coordinateset
        Dim typ, i As Integer
        Dim co As Coordinates
        TrackCoordinates.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"303", name, index, "1"}))
            Return -1
        End If
        typ = Rail_GetTyp(name)
        If typ = -1 Then Return -1 'nicht vorhanden
        If typ = 4 Or typ = 5 Or typ = 6 Or typ = 9 Then 'Es ist ein Standartschienensystem
            index = Rail_TrackIndex_Get_Set(name)
        ElseIf typ = 7 Then 'Es ist eine Parallele Schiene
            index = index
        Else
            index = 0
        End If
        result = Send_Command(String.Join(";", {"303", name, index, "1"}))
        If Not result Then Return -1
        ' The first point starts at field 7, right after the seven leading values.
        i = 7
        co.x = CSng(C_Parameter(i))
        co.y = CSng(C_Parameter(i + 1))
        co.z = CSng(C_Parameter(i + 2))
        TrackCoordinates.Add(co)

        ' The last point is the final triple; e.g. 16 fields put it at 13-15. With only one point,
        ' both entries are equal.
        i = C_Parameter.Count - 3
        co.x = CSng(C_Parameter(i))
        co.y = CSng(C_Parameter(i + 1))
        co.z = CSng(C_Parameter(i + 2))
        TrackCoordinates.Add(co)
        Return typ
    End Function

    ''' <summary>
    ''' The getter converts the first reply field with CByte without checking result; non-numeric
    ''' text or a value outside 0 to 255 throws. Group mode returns 0.
    ''' </summary>
    Public Property Rail_TrackIndex_Get_Set(ByVal name As String) As Byte 'Nr.: 304/305 Befehlsparameter 0 - RailName...    2 - TrackIndex
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"304", name}))
                Return 0
            End If
            result = Send_Command(String.Join(";", {"304", name}))
            Return CByte(C_Parameter(0))
        End Get
        Set(ByVal value As Byte)
            If Group Then
                Send_CommandGroup(String.Join(";", {"305", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"305", name, value}))
        End Set
    End Property
    ''' <summary>
    ''' Anything other than a first field of "0" reads as True; group mode returns True.
    ''' </summary>
    Public Property Rail_Uncouple_Get_Set(ByVal name As String) As Boolean 'Nr.: 306/307 Befehlsparameter 0 - RailName..., 1 - 0/1(false/true)
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"306", name}))
                Return True
            End If
            result = Send_Command(String.Join(";", {"306", name}))
            If C_Parameter(0) = "0" Then
                Return False
            End If
            Return True
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value = False Then
                    Send_CommandGroup(String.Join(";", {"307", name, "0"}))
                Else
                    Send_CommandGroup(String.Join(";", {"307", name, "1"}))
                End If
                Exit Property
            End If
            If value = False Then
                result = Send_Command(String.Join(";", {"307", name, "0"}))
            Else
                result = Send_Command(String.Join(";", {"307", name, "1"}))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string both on failure and in group mode.
    ''' </summary>
    Public Property Rail_Get_Set_Texture(ByVal name As String) As String 'Nr.: 308/309; Befehlsparameter 0 - RailName..., 1 - 1-Texture
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"308", name}))
                Return ""
            End If
            result = Send_Command(String.Join(";", {"308", name}))
            If result Then
                Return C_Parameter(0)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Group Then
                Send_CommandGroup(String.Join(";", {"309", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"309", name, value}))
        End Set
    End Property
#End Region

#Region "RailVehicle"
    ''' <summary>
    ''' Filled by RailVehicle_GetList and RailVehicle_OnTrack_GetList; both clear it first.
    ''' </summary>
    Public RailVehicleList As New List(Of String)
    Public Sub RailVehicle_GetList(ByVal typ As Byte) 'Nr.: 350 Befehlsparameter 0 - Typ (typ)
        RailVehicleList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"350", typ}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"350", typ}))
        If result And ResultLength > 1 Then 'Nr.: 350 Befehlsparameter 0 - VehicleName nach Typ, 1 - nach Typ und Schienenindex, 2,3 - nach Typ, Schienenname, Schienenindex
            RailVehicleList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Adds the rail name and track index to the 350 filter, e.g. "350;typ;Gleis1;0" with the
    ''' default index.
    ''' </summary>
    Public Sub RailVehicle_OnTrack_GetList(ByVal typ As Byte, ByVal rail As String, Optional ByVal trackindex As Byte = 0) 'Nr.: 350 Befehlsparameter 0 - Typ (typ), 1 - RailName, 2 - Rail-Index
        RailVehicleList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"350", typ, rail, trackindex}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"350", typ, rail, trackindex}))
        If result And ResultLength > 1 Then 'Nr.: 350 Befehlsparameter 0 - VehicleName nach Typ, 1 - nach Typ und Schienenindex, 2,3 - nach Typ, Schienenname, Schienenindex
            RailVehicleList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Group mode returns 0 here, while failure returns -1.
    ''' </summary>
    Public Function RailVehicle_GetTyp(ByVal name As String) As Integer 'Nr. 351 Befehlsparameter 0 - RailVehicleName
        If Group Then
            Send_CommandGroup(String.Join(";", {"351", name}))
            Return 0
        End If
        result = Send_Command(String.Join(";", {"351", name}))
        If result Then
            Return CInt(C_Parameter(0))
        Else
            Return -1
        End If
    End Function
    Public Sub RailVehicle_GetIsOn(ByVal name As String) 'Nr.: 360 Befehlsparameter 0 - Name, 1 - Rail-Name; 2 - Rail-Index; 3 - position; 5 -  direction
        'Hat Name, dann erster Parameter = Rail-Name... Position der Name des Gleises, auf den er steht. Index Gleisindex, position absolute Gleisposition, direction true/false, wenn auf Wagen usw
        'Hier wird nur das ausgegeben, auf das der Wagen steht. Wagen auf Lok, wir die Lok ausgewertet
        RailVehicleIsOn.name = ""
        ' These defaults stay when the vehicle is on nothing or the call fails; a reply with
        ' ResultLength 1 counts as on nothing and sets result False.
        RailVehicleIsOn.index = 0
        RailVehicleIsOn.position = -1
        RailVehicleIsOn.direction = True
        If Group Then
            Send_CommandGroup(String.Join(";", {"360", name}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"360", name}))
        If ResultLength = 1 Then result = False
        If result Then
            ' Reply fields in order are rail name, track index, position, and direction as "1" or
            ' other; CByte on the index throws for values above 255.
            RailVehicleIsOn.name = C_Parameter(0)
            RailVehicleIsOn.index = CByte(C_Parameter(1))
            RailVehicleIsOn.position = CSng(C_Parameter(2))
            RailVehicleIsOn.direction = (C_Parameter(3) = "1")
        End If
    End Sub
    ''' <summary>
    ''' ActualOrSet 0 selects the current speed and any other value the prescribed one; the setter
    ''' uses the same field to pick between its two modes. The getter returns -999.0 on failure and
    ''' 0.0 in group mode.
    ''' </summary>
    Public Property Locomotive_Speed_Get_Set(ByVal name As String, Optional ByVal ActualOrSet As Byte = 0) As Single
        'Nr.: 370 Befehlsparameter 0 - RailVehicleName; 1: 0-AktuelleGeschwindigkeit/1-VorgeschriebeneGeschwindigkeit
        'Nr.: 371 Befehlsparameter 0 - RailVehicleName; 1: 0-v = 0/1-V=Max; 2 - Value fB. v = V * 0.1
        Get
            If Group Then
                If ActualOrSet = 0 Then
                    Send_CommandGroup(String.Join(";", {"370", name, "0"}))
                Else
                    Send_CommandGroup(String.Join(";", {"370", name, "1"}))
                End If
                Return 0.0
            End If
            If ActualOrSet = 0 Then
                result = Send_Command(String.Join(";", {"370", name, "0"}))
            Else
                result = Send_Command(String.Join(";", {"370", name, "1"}))
            End If
            If result Then Return CSng(C_Parameter(0))
            Return -999.0
        End Get
        Set(ByVal value As Single)
            If Group Then
                If ActualOrSet = 0 Then
                    Send_CommandGroup(String.Join(";", {"371", name, "0", value}))
                Else
                    Send_CommandGroup(String.Join(";", {"371", name, "1", value}))
                End If
                Exit Property
            End If
            If ActualOrSet = 0 Then
                result = Send_Command(String.Join(";", {"371", name, "0", value}))
            Else
                result = Send_Command(String.Join(";", {"371", name, "1", value}))
            End If
        End Set
    End Property
    ''' <summary>
    ''' The get field is 0 for the front coupling and 1 for the back one. The set field is two
    ''' characters, side then state, so "01" sends state 1 to the front and "00" sends state 0.
    ''' </summary>
    Public Property Coupling_Front_Get_Set(ByVal name As String) As Boolean 'Nr.: 374/375 Befehlsparameter 0 - Name; 1 - 0
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"374", name, "0"}))
                Return True
            End If
            result = Send_Command(String.Join(";", {"374", name, "0"}))
            If result Then
                Return (C_Parameter(0) = "1")
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If Group Then
                    Send_CommandGroup(String.Join(";", {"375", name, "01"}))
                Else
                    result = Send_Command(String.Join(";", {"375", name, "01"}))
                End If
            Else
                If Group Then
                    Send_CommandGroup(String.Join(";", {"375", name, "00"}))
                Else
                    result = Send_Command(String.Join(";", {"375", name, "00"}))
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same as the front property with side 1: "11" and "10" set the back coupling's state.
    ''' </summary>
    Public Property Coupling_Back_Get_Set(ByVal name As String) As Boolean 'Nr.: 374/375 Befehlsparameter 0 - Name; 1 - 1
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"374", name, "1"}))
                Return True
            End If
            result = Send_Command(String.Join(";", {"374", name, "1"}))
            If result Then
                Return (C_Parameter(0) = "1")
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If Group Then
                    Send_CommandGroup(String.Join(";", {"375", name, "11"}))
                Else
                    result = Send_Command(String.Join(";", {"375", name, "11"}))
                End If
            Else
                If Group Then
                    Send_CommandGroup(String.Join(";", {"375", name, "10"}))
                Else
                    result = Send_Command(String.Join(";", {"375", name, "10"}))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the first field, with "1" meaning on, without checking result; group mode
    ''' returns True.
    ''' </summary>
    Public Property Locomotive_LightState_Get_Set(ByVal name As String) As Boolean 'Nr.: 380/381 Befehlsparameter 0 - Name; 1 - Ein(1)/Aus(0)
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"380", name}))
                Return True
            End If
            result = Send_Command(String.Join(";", {"380", name}))
            Return (C_Parameter(0) = "1")
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value Then
                    Send_CommandGroup(String.Join(";", {"381", name, "1"}))
                Else
                    Send_CommandGroup(String.Join(";", {"381", name, "0"}))
                End If
                Exit Property
            End If
            If value Then
                result = Send_Command(String.Join(";", {"381", name, "1"}))
            Else
                result = Send_Command(String.Join(";", {"381", name, "0"}))
            End If
        End Set
    End Property
#End Region

#Region "Signal"
    ''' <summary>
    ''' Filled by Signal_GetList from command 400; replaced on each call.
    ''' </summary>
    Public SignalList As New List(Of String)
    Public Sub Signal_GetList(ByVal typ As Byte) 'Nr.: 400 Befehlsparameter 0 - Typ (typ) / Nr.: 401 Befehlsparameter 0 - SignalName
        SignalList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"400", typ}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"400", typ}))
        If result And ResultLength > 1 Then
            SignalList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Failure and group mode both return 0, which is also a possible state, so check result.
    ''' Convert.ToByte throws on text outside 0 to 255.
    ''' </summary>
    Public Property Signal_State_Get_Set(ByVal name As String) As Byte 'Nr.: 401/402 Befehlsparameter 0 - SignalName;  1 - Value
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"401", name}))
                Return 0
            End If
            result = Send_Command(String.Join(";", {"401", name}))
            If result Then
                Return Convert.ToByte(C_Parameter(0))
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Byte)
            If Group Then
                Send_CommandGroup(String.Join(";", {"402", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"402", name, value}))
        End Set
    End Property
#End Region

#Region "Control"
    ''' <summary>
    ''' Filled by Control_GetList from command 450; replaced on each call.
    ''' </summary>
    Public ControlList As New List(Of String)
    Public Sub Control_GetList(ByVal typ As Byte) 'Nr.: 450 Befehlsparameter 0 - Typ (typ)
        ControlList.Clear()
        If Group Then
            Send_CommandGroup(String.Join(";", {"450", typ}))
            Exit Sub
        End If
        result = Send_Command(String.Join(";", {"450", typ}))
        If result And ResultLength > 1 Then
            ControlList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' -1 covers both failure and group mode.
    ''' </summary>
    Public Function Control_GetTyp(ByVal name As String) As Integer 'Nr. 451 Befehlsparameter 0 - RailVehicleName
        If Group Then
            Send_CommandGroup(String.Join(";", {"451", name}))
            Return -1
        End If
        result = Send_Command(String.Join(";", {"451", name}))
        If result Then
            Return CInt(C_Parameter(0))
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Digital and analog controls share commands 452/453; this one treats "1" as True and sends 1
    ''' or 0.
    ''' </summary>
    Public Property Control_Digital_Get_Set(ByVal name As String) As Boolean 'Nr.: 452/453 Befehlsparameter 0 - Name; Befehlsparameter 1 - Value  (true = 1/false = 0)
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"452", name}))
                Return True
            End If
            result = Send_Command(String.Join(";", {"452", name}))
            If result Then
                Return (C_Parameter(0) = "1")
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Group Then
                If value Then
                    Send_CommandGroup(String.Join(";", {"453", name, "1"}))
                Else
                    Send_CommandGroup(String.Join(";", {"453", name, "0"}))
                End If
            Else
                If value Then
                    result = Send_Command(String.Join(";", {"453", name, "1"}))
                Else
                    result = Send_Command(String.Join(";", {"453", name, "0"}))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Analog view of the same commands: returns the number, -99.0 on failure and 0.0 in group
    ''' mode, and sends the value as current-culture text.
    ''' </summary>
    Public Property Control_Analog_Get_Set(ByVal name As String) As Single 'Nr.: 452/453 Befehlsparameter 0 - Name; Befehlsparameter 1 - Value
        Get
            If Group Then
                Send_CommandGroup(String.Join(";", {"452", name}))
                Return 0.0
            End If
            result = Send_Command(String.Join(";", {"452", name}))
            If result Then
                Return CSng(C_Parameter(0))
            Else
                Return -99.0
            End If
        End Get
        Set(ByVal value As Single)
            If Group Then
                Send_CommandGroup(String.Join(";", {"453", name, value}))
                Exit Property
            End If
            result = Send_Command(String.Join(";", {"453", name, value}))
        End Set
    End Property
#End Region

#Region "Text"
    ''' <summary>
    ''' Filled by Text_GetList from command 500; replaced on each call.
    ''' </summary>
    Public TextList As New List(Of String)
    Public Sub Text_GetList() 'Nr.: 500 Befehlsparameter 0 - Textname #0, ...
        TextList.Clear()
        If Group Then
            Send_CommandGroup("500")
            Exit Sub
        End If
        result = Send_Command("500")
        If result And ResultLength > 1 Then
            TextList = C_Parameter
        Else
            result = False
        End If
    End Sub
    ''' <summary>
    ''' Reads seven fields into Textobject in the same order that 502 sends them, and stores the
    ''' requested name. On failure Textobject keeps its old contents; group mode only sends.
    ''' </summary>
    Public Sub Text_GetText(ByVal name As String) 'Nr.: 501 Befehlsparameter 0 - TextName
        Dim c As String
        c = String.Join(";", {"501", name})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
            If result Then
                Textobject.name = name
                Textobject.a = C_Parameter(0)     'User Parameter a
                Textobject.Font = C_Parameter(1)  'Font = Windows-Schriftart
                Textobject.Textcolor = C_Parameter(2)   'Textcolor = in HEX
                Textobject.Textstyle = CByte(C_Parameter(3)) 'Text = Wert = Normal/Kursiv/Fett
                Textobject.Textposition = CByte(C_Parameter(4))    'Position = Wert = (2D): Zentriert-Links-Rechts / (3D): Zentriert-Oben-Unten-Rechts-Links
                Textobject.Background = CByte(C_Parameter(5))   'Hintergrund = Wert = Transparent-Normal-2D-3D
                Textobject.Backgroundcolor = C_Parameter(6)  'Hintergrundfarbe = in HEX
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends all eight fields of Textobject in the order Text_GetText reads them, so the usual flow
    ''' is Text_GetText, change fields, then Text_SetText.
    ''' </summary>
    Public Sub Text_SetText() 'Nr.: 502 Befehlsparameter 0 - TextName; 1 - Text-"A-Parameter"; 2 - FontName; 3 - ColorHex; 4 - FontStyle(Value); 5 - Position(Value); 6 - Hintergrund(Value); 7 - BackgroundColor(HEX)
        Dim c As String
        c = String.Join(";", {"502", Textobject.name})
        c = String.Join(";", {c, Textobject.a, Textobject.Font, Textobject.Textcolor, Textobject.Textstyle.ToString})
        c = String.Join(";", {c, Textobject.Textposition.ToString, Textobject.Background.ToString, Textobject.Backgroundcolor})
        If Group Then
            Send_CommandGroup(c)
        Else
            result = Send_Command(c)
        End If
    End Sub
#End Region

#Region "Allgemein"
    ''' <summary>
    ''' Formats each byte as two upper-case hex digits, e.g. 255, 128, 0 gives "FF8000".
    ''' </summary>
    Public Function HexFromRGB(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte) As String
        Return String.Format("{0:X2}{1:X2}{2:X2}", R, G, B)
    End Function
    ''' <summary>
    ''' Reverse of HexFromRGB, returning the decimal parts joined by semicolons, e.g. "FF8000" gives
    ''' "255;128;0"; the "#" is prefixed so ColorTranslator.FromHtml reads the text as a hex colour.
    ''' </summary>
    Public Function RGBFromHex(ByVal Hex As String) As String
        Dim strings(2) As String
        strings(0) = ColorTranslator.FromHtml("#" + Hex).R.ToString
        strings(1) = ColorTranslator.FromHtml("#" + Hex).G.ToString
        strings(2) = ColorTranslator.FromHtml("#" + Hex).B.ToString
        Return String.Join(";", strings)
    End Function
    ''' <summary>
    ''' Adds one full turn only to negative input: -90 gives 270, but -450 gives -90 and 400 stays
    ''' 400.
    ''' </summary>
    Public Function Grad360(ByVal w As Single) As Single
        If w < 0.0 Then
            w = 360.0 + w
        End If
        Return w
    End Function
    ''' <summary>
    ''' Radian counterpart of Grad360: -π/2 becomes 3π/2, about 4.712.
    ''' </summary>
    Public Function Rad2pi(ByVal w As Single) As Single
        If w < 0.0 Then
            w = CSng(2.0 * Math.PI + w)
        End If
        Return w
    End Function
    ''' <summary>
    ''' Normalises through Grad360 first, so -90 degrees becomes 270 and then about 4.712 radians.
    ''' </summary>
    Public Function RadFromGrad(ByVal w As Single) As Single
        Return CSng(Math.PI / 180.0 * Grad360(w))
    End Function
    ''' <summary>
    ''' Normalises through Rad2pi first, so -π/2 gives 270 degrees.
    ''' </summary>
    Public Function GradFromRad(ByVal w As Single) As Single
        Return CSng(180.0 / Math.PI * Rad2pi(w))
    End Function
    ''' <summary>
    ''' Arguments are ordered x0, x1, y0, y1 rather than as point pairs; (0, 3, 0, 4) gives 5.
    ''' </summary>
    Public Function Get_Distance_x_y(ByVal x0 As Single, ByVal x1 As Single, ByVal y0 As Single, ByVal y1 As Single) As Single
        Return CSng(Math.Sqrt((x1 - x0) ^ 2.0 + (y1 - y0) ^ 2.0))
    End Function
    ''' <summary>
    ''' Returns the target's position minus the source's, or zero when either read fails; result is
    ''' true only if both reads succeeded. Both positions are left in ObjectStartPos and
    ''' ObjectEndPos, which Object_DriveTo reads right after calling it.
    ''' </summary>
    Public Function Get_Distance_x_y_z(ByVal object1 As String, ByVal object2 As String) As Coordinates
        Dim firstResult As Boolean
        ObjectStartPos = Object_Position_Get_Set(object1)
        ' The second position read overwrites result, so the first outcome is saved here and
        ' combined afterwards.
        firstResult = result
        ObjectEndPos = Object_Position_Get_Set(object2)
        result = firstResult And result
        If Not result Then
            ObjectDeltaPos.x = 0
            ObjectDeltaPos.y = 0
            ObjectDeltaPos.z = 0
            Return ObjectDeltaPos
        End If
        ObjectDeltaPos.x = ObjectEndPos.x - ObjectStartPos.x
        ObjectDeltaPos.y = ObjectEndPos.y - ObjectStartPos.y
        ObjectDeltaPos.z = ObjectEndPos.z - ObjectStartPos.z
        Return ObjectDeltaPos
    End Function
    ''' <summary>
    ''' Computes how far the follower's z angle must turn to match followme's. The unit is fetched
    ''' first so the quarter-turn and full-turn constants match degrees or radians. On a failed read
    ''' it exits with a zeroed FollowAngel and result False.
    ''' </summary>
    Public Function Object_Follow_Orientation(ByVal follower As String, ByRef x1_0Grad As Boolean, ByVal followme As String, ByVal x2_0Grad As Boolean) As FollowAngel
        Dim Offset_90Angel, Max_360Angel As Single
        Dim firstResult As Boolean
        If AngularUnit_GetUnit() = "Degree" Then
            Offset_90Angel = 90.0
            Max_360Angel = 360.0
        Else
            Offset_90Angel = CSng(Math.PI / 2)
            Max_360Angel = CSng(Math.PI * 2)
        End If
        FollowOrentation.StartAngel = Object_Angel_Get_Set(follower)
        ' Saves the first read's outcome, because the second angle read overwrites result.
        firstResult = result
        FollowOrentation.EndAngel = Object_Angel_Get_Set(followme)
        result = firstResult And result
        If Not result Then Exit Function
        ' When exactly one of the two objects has its zero direction along x, the follower's angle
        ' is shifted by a quarter turn: plus when it is the follower, minus when it is followme.
        If (x1_0Grad = True) And (x2_0Grad = False) Then
            OffsetAngel = Offset_90Angel
        ElseIf x2_0Grad = True And x1_0Grad = False Then
            OffsetAngel = -Offset_90Angel
        Else
            OffsetAngel = 0.0
        End If
        FollowOrentation.StartAngel.z = FollowOrentation.StartAngel.z + OffsetAngel

        ' Example in degrees with no offset: start 350, end 10 gives 340, which exceeds 180 and
        ' becomes -20 with Direction -1; start 10, end 350 gives -340, then +360 = 20 with
        ' Direction 1.
        FollowOrentation.DeltaAngel = FollowOrentation.StartAngel.z - FollowOrentation.EndAngel.z
        'Auf Wertebereich bringen
        If FollowOrentation.DeltaAngel < 0.0 Then
            FollowOrentation.DeltaAngel = FollowOrentation.DeltaAngel + Max_360Angel
        End If
        'und nun auf Bereich von -180 bis 180 bringen
        If FollowOrentation.DeltaAngel > (Max_360Angel / 2) Then
            FollowOrentation.DeltaAngel = FollowOrentation.DeltaAngel - Max_360Angel
            FollowOrentation.Direction = -1.0
        Else
            FollowOrentation.Direction = 1.0
        End If

        ' Undoes the offset so the returned StartAngel is the value read from the object.
        FollowOrentation.StartAngel.z = FollowOrentation.StartAngel.z - OffsetAngel
        Return FollowOrentation
    End Function
    ''' <summary>
    ''' Computes the z angle the follower must face to point at followme in the XY plane, and the
    ''' difference from its current angle, folded as in Object_Follow_Orientation. Fails with result
    ''' False when the two objects share an XY position.
    ''' </summary>
    Public Function Object_RotateTo(ByVal follower As String, ByRef x1_0Grad As Boolean, ByVal followme As String) As FollowAngel
        Dim Offset_90Angel, Max_360Angel, Distance As Single
        Dim ff As Boolean
        Dim firstResult As Boolean
        If AngularUnit_GetUnit() = "Degree" Then
            Offset_90Angel = 90.0
            Max_360Angel = 360.0
            ff = True   'Components-Unit ist Degree, es muss in Degree zurück gegeben werden
        Else
            Offset_90Angel = CSng(Math.PI / 2)
            Max_360Angel = CSng(Math.PI * 2)
            ff = False  'Components-Unit ist Radiant, es muss in Radiant zurück gegeben werden
        End If

        ' The follower's angle is read before Get_Distance_x_y_z, which reads the follower's
        ' position again along with followme's.
        RotateTo.StartAngel = Object_Angel_Get_Set(follower)
        firstResult = result
        'Strecke berechnen Ziel - Neu Begin
        ObjectDeltaPos = Get_Distance_x_y_z(follower, followme)
        result = firstResult And result
        If Not result Then Exit Function
        ' Only XY matters here; a Z difference does not change the heading.
        Distance = CSng(Math.Sqrt(ObjectDeltaPos.x ^ 2.0 + ObjectDeltaPos.y ^ 2.0))
        ' Acos gives NaN if rounding pushes the ratio past ±1, so that case is treated as a
        ' failure too.
        If Distance = 0.0 Or Double.IsNaN(Math.Acos(ObjectDeltaPos.x / Distance)) Then result = False : Exit Function
        ' Acos yields 0 to π, and the sign is flipped when the target lies at positive y; e.g. dx
        ' 0, dy -5 gives +π/2, and dx 0, dy 5 gives -π/2.
        If (ObjectDeltaPos.y / Distance) <= 0.0 Then
            RotateTo.EndAngel.z = CSng(Math.Acos(ObjectDeltaPos.x / Distance))
        Else
            RotateTo.EndAngel.z = CSng(-Math.Acos(ObjectDeltaPos.x / Distance))
        End If

        ' Acos works in radians, so the angle is converted only when the program reports degrees.
        If ff Then 'Angel in Grad umwandeln
            RotateTo.EndAngel.z = CSng(180.0 / Math.PI * RotateTo.EndAngel.z)
        End If

        ' A follower whose zero direction is not along x gets a quarter turn added, e.g. -90
        ' degrees becomes 0.
        If Not x1_0Grad Then
            RotateTo.EndAngel.z = RotateTo.EndAngel.z + Offset_90Angel
        End If

        ' Same folding as Object_Follow_Orientation: start 30, end 90 gives -60, +360 = 300, which
        ' exceeds 180 and becomes -60 with Direction -1.
        RotateTo.DeltaAngel = RotateTo.StartAngel.z - RotateTo.EndAngel.z
        'Auf Wertebereich bringen
        If RotateTo.DeltaAngel < 0.0 Then
            RotateTo.DeltaAngel = RotateTo.DeltaAngel + Max_360Angel
        End If
        'und nun auf Bereich von -180 bis 180 bringen
        If RotateTo.DeltaAngel > (Max_360Angel / 2) Then
            RotateTo.DeltaAngel = RotateTo.DeltaAngel - Max_360Angel
            RotateTo.Direction = -1.0
        Else
            RotateTo.Direction = 1.0
        End If
        Return RotateTo
    End Function
    ''' <summary>
    ''' Reads both positions through Get_Distance_x_y_z and takes the start and end from the
    ''' ObjectStartPos/ObjectEndPos it leaves behind. A failed read exits with a zeroed FollowPos.
    ''' The heading is in radians whatever the angular unit.
    ''' </summary>
    Public Function Object_DriveTo(ByVal follower As String, ByVal followme As String, ByVal AlsoInZ As Boolean, ByVal FirstXY As Boolean) As FollowPos
        ObjectDeltaPos = Get_Distance_x_y_z(follower, followme)
        If Not result Then Exit Function
        DriveTo.DistanceXY = CSng(Math.Sqrt(ObjectDeltaPos.x ^ 2.0 + ObjectDeltaPos.y ^ 2.0))
        DriveTo.DeltaAngel = 0.0
        ' The heading stays 0 when the XY distance is zero; otherwise it follows the same sign
        ' rule as Object_RotateTo.
        If DriveTo.DistanceXY > 0.0 And Not Double.IsNaN(Math.Acos(ObjectDeltaPos.x / DriveTo.DistanceXY)) Then
            If (ObjectDeltaPos.y / DriveTo.DistanceXY) <= 0.0 Then
                DriveTo.DeltaAngel = CSng(Math.Acos(ObjectDeltaPos.x / DriveTo.DistanceXY))
            Else
                DriveTo.DeltaAngel = CSng(-Math.Acos(ObjectDeltaPos.x / DriveTo.DistanceXY))
            End If
        End If
        DriveTo.StartPos = ObjectStartPos
        DriveTo.EndPos = ObjectEndPos
        DriveTo.AlsoInZ = AlsoInZ
        DriveTo.FirstXY = FirstXY
        ' With AlsoInZ False, DistanceZ and DirectionZ are 0; otherwise z going from 2 to 5, for
        ' example, gives DistanceZ 3 and DirectionZ 1.
        If DriveTo.AlsoInZ Then
            DriveTo.DistanceZ = DriveTo.EndPos.z - DriveTo.StartPos.z
        Else
            DriveTo.DistanceZ = 0
        End If
        DriveTo.DirectionZ = Math.Sign(DriveTo.DistanceZ)
        Return DriveTo
    End Function
    ''' <summary>
    ''' Finds the next free copy number and group number and builds their names in MakeCopy. Shows a
    ''' message box and sets result False when no object of Typ exists, or when OriginName is
    ''' missing or not unique.
    ''' </summary>
    Public Sub Object_FindCopyIndex(ByVal OriginName As String, ByVal Typ As Byte, ByVal CopyNameStart As String, ByVal GroupNameStart As String, Optional ByVal Sign As String = "#") 'Such den ersten freien Index von 0-9999 für Gruppe und einzelnes Object
        Dim i, p As Integer
        Dim s, cix, gix As String
        MakeCopy.NrCopy = -1
        MakeCopy.NrGroup = -1
        MakeCopy.NameSetz = OriginName
        MakeCopy.NameCopyStart = CopyNameStart + Sign
        MakeCopy.NameGroupStart = GroupNameStart + Sign
        i = 0
        Object_GetList(Typ) 'Liste für Kopie-Setzling aufbauen
        If Not result Then
            MessageBox.Show("Kein Objekt von Typ """ + Typ.ToString + """ im MBS-Projekt vorhanden", "Objekt nicht vorhanden!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
            Exit Sub
        End If
        ' Names containing the copy prefix contribute the number after their last Sign, e.g.
        ' "Wagen#0003" and "Wagen#0007" give 7. The text after the last Sign must be numeric,
        ' since CInt throws otherwise; an empty suffix is skipped.
        For Each s In ObjectList
            If s.Contains(MakeCopy.NameCopyStart) Then
                p = s.LastIndexOf(Sign)
                If Not p = -1 Then
                    cix = s.Substring(p + 1, s.Length - p - 1)
                    If Not cix = "" Then
                        If CInt(cix) > MakeCopy.NrCopy Then MakeCopy.NrCopy = CInt(cix)
                    End If
                End If
            End If
            ' Counts exact matches of the origin name in the same pass; exactly one is required.
            If s = MakeCopy.NameSetz Then i = i + 1
        Next
        If i = 0 Then
            MessageBox.Show("Objekt mit Namen """ + MakeCopy.NameSetz + """ ist nicht vorhanden", "Objekt nicht vorhanden!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        ElseIf i > 1 Then
            MessageBox.Show("Objekt mit Namen """ + MakeCopy.NameSetz + """ ist mehrfach vorhanden", "Objekt mehrfach vorhanden!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        Else
            ' The next number is the highest plus one, padded to four digits: 7 gives
            ' "Wagen#0008", and no earlier copy (-1) gives "Wagen#0000".
            MakeCopy.NrCopy = MakeCopy.NrCopy + 1
            MakeCopy.NameCopy = MakeCopy.NameCopyStart + Format((MakeCopy.NrCopy), "0000")
            ' Replaces ObjectList with the objects of type 12 and scans them for the group prefix
            ' the same way; if that list call fails, NrGroup stays -1 and the group name ends in
            ' 0000.
            Object_GetList(12)
            If result Then
                For Each s In ObjectList
                    If s.Contains(MakeCopy.NameGroupStart) Then
                        p = s.LastIndexOf(Sign)
                        If Not p = -1 Then
                            gix = s.Substring(p + 1, s.Length - p - 1)
                            If Not gix = "" Then
                                If CInt(gix) > MakeCopy.NrGroup Then MakeCopy.NrGroup = CInt(gix)
                            End If
                        End If
                    End If
                Next
            End If
            MakeCopy.NrGroup = MakeCopy.NrGroup + 1
            MakeCopy.NameGroup = MakeCopy.NameGroupStart + Format((MakeCopy.NrGroup), "0000")
            ' result is set True here, since the type-12 list call may have set it False.
            result = True
        End If
    End Sub
    ''' <summary>
    ''' Counts exact matches of name in the list of its own type; a missing type returns 0, as does
    ''' a failed list call.
    ''' </summary>
    Public Function Object_Count(ByVal name As String) As Integer
        Dim s As String
        Dim i, tix As Integer
        i = 0
        tix = Object_GetTyp(name)
        If tix = -1 Then Return i
        Object_GetList(CByte(tix))
        If result Then
            For Each s In ObjectList
                If s = name Then i = i + 1
            Next
        End If
        Return i
    End Function
    ''' <summary>
    ''' True only when the name occurs exactly once in its type's list. A missing type shows the
    ''' "nicht vorhanden" message and any other count shows the "mehrfach vorhanden" one, each only
    ''' when message is True.
    ''' </summary>
    Public Function Object_Once(ByVal name As String, ByVal message As Boolean, Optional ByVal caption As String = "Fehler Objekt") As Boolean
        Dim s As String
        Dim i, tix As Integer
        i = 0
        tix = Object_GetTyp(name)
        If tix = -1 Then
            If message Then
                MessageBox.Show("Objekt mit Namen """ + name + """ ist nicht vorhanden", caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If
        Object_GetList(CByte(tix))
        If result Then
            For Each s In ObjectList
                If s = name Then i = i + 1
            Next
        End If
        If i = 1 Then
            Return True
        Else
            If message Then
                MessageBox.Show("Objekt mit Namen """ + name + """ ist mehrfach vorhanden", caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If
    End Function

#End Region


End Module

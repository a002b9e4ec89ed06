Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Constants "
    Private Const Pi As Single = PiThird * 3
    Private Const PiHalf As Single = PiThird * 1.5
    Private Const PiThird As Single = 1.047197551196598
    Private Const PiFourth As Single = PiThird * 75 / 100
    Private Const PiFifth As Single = PiThird * 6 / 10
    Private Const PiSixth As Single = PiThird / 2
    Private Const RootTwo As Single = 1.414213562373095
    Private Const RootThree As Single = 1.732050807568877
    Private Const IRThree As Single = 1 / RootThree

    Private Const dTX As Single = 1 / 128
    Private Const dTY As Single = 1 / 64
    Private Const dAnimTY As Single = dTY * 32

    Private Const ANIMFRAMECT As Integer = 4

    Private Const MX As Integer = 39
    Private Const MY As Integer = 29
    Private Const MM As Integer = 255

    Private Const TLSZ As Integer = 20
    Private Const GX As Integer = 16
    Private Const GY As Integer = 16

    Private Const NUMVERTICESFORMAP As Integer = 28380
    Private Const NUMPRIMITIVESFORMAP As Integer = NUMVERTICESFORMAP / 3
    Private Const NUMVERTICESFORSPRITES As Integer = 90
    Private Const NUMPRIMITIVESFORSPRITES As Integer = NUMVERTICESFORSPRITES / 3

    Private Const MOVEMENTRESOLUTION As Integer = 1
    Private Const LOWRESOLUTION As Integer = 4
    Private Const RAPIDSRESOLUTION As Integer = 2

    Private Const MOVEMENTSIZE As Integer = 4

    Private Const SELFSIZE As Integer = 16

    Private Const TELEPORTCOOLDOWNMAX As Integer = 8
    Private Const TURNCOOLDOWNMAX As Integer = 4
    Private Const BEASTSIZE As Integer = 20

    Private Const TOGGLEXYRATE As Integer = 128

    Private Const FULLSFLAGS As Integer = 2 ^ 0 + 2 ^ 1 + 2 ^ 2 + 2 ^ 3 + 2 ^ 4 + 2 ^ 5 + 2 ^ 6 + 2 ^ 7 + 2 ^ 8 + 2 ^ 9 + 2 ^ 10 + 2 ^ 11

    Private Const CHARACTERCOUNT As Integer = 55
    Private Const CHARLINECOUNT As Integer = 35

    Private Const LIFTSMAX As Integer = 4
    Private Const BEASTSMAX As Integer = 4
    Private Const WINDSMAX As Integer = 3
    Private Const STARSMAX As Integer = 8

    Private Const LIGHTHEIGHT As Single = 248

    Private Const MAXIMUMSCORE As Integer = 16600

    Private Const Chr24 As String = ChrW(24)
    Private Const Chr25 As String = ChrW(25)
    Private Const Chr23 As String = ChrW(23)
    Private Const Chr18 As String = ChrW(18)
    Private Const Chr19 As String = ChrW(19)
    Private Const Chr20 As String = ChrW(20)
    Private Const Chr21 As String = ChrW(21)
    Private Const Chr141 As String = ChrW(141)
    Private Const Chr127 As String = ChrW(127)


    'Block Characters:
    Private Const ChrBelts As String = "" '181 to 186 inclusive, water characters... and double harpoon below prime.
    Private Const NotHyphen As String = "–" '150
    Private Const NotSpace As String = ChrW(160) '160

    Private Const SrcBLeftWll As String = "BEHIKLMbehiklm" 'Left side of walls, Wall on its left side.
    Private Const SrcBUpWll As String = "AEFGKLNaefgkln" 'Top side of walls, Wall on its top side.
    Private Const SrcBRightWll As String = "DFHJKMNdfhjkmn" 'Right side of walls, Wall on its right side.
    Private Const SrcBDownWll As String = "CGIJLMNcgijlmn" 'Bottom side of walls, Wall on its bottom side.
    Private Const PlainWaters As String = "ñòóôõö÷øùúûüýþÿ"
    Private Const WaterChars As String = PlainWaters & "vwxy"
    Private Const AquaBasedChars As String = WaterChars & "[\]=" & Chr23 & Chr24 & Chr25
    Private Const DirtyChars As String = "âãäåæçèéêëìíîïð"
    Private Const StreetChars As String = Chr127 & "€" & ChrW(129) & "‚ƒ„…†‡ˆ‰" '509 to 518.
    Private Const SustWall As String = "1+$,()*PRT`ŠŒ‘Ÿ¡¨¥¦³" & ChrW(148) 'Undestructible, incl boss and fort surrounding walls.
    Private Const SustChars As String = "-.<>‹" & ChrW(143) & "™" & NotSpace & "¢§©ª«¬" & ChrW(173) & "®¯°±²" & SustWall & ChrW(147)

    Private Const NoJetChars As String = "/?""#’º›œ"
    Private Const GeneralWall As String = "3/?""#_‹Ž’ºš›œ" & ChrW(157) & "ž´–" & SustWall

    'In the Hydro Keep, the Right & Aero Keep Left.
    Private Const DesBLeftWll As String = "5" & SrcBRightWll & "t" & GeneralWall
    Private Const DesBLeftUpCrnWll As String = SrcBRightWll & GeneralWall & "5CGILcgilt"
    Private Const DesBLeftDnCrnWll As String = SrcBRightWll & GeneralWall & "5AEILaeilt"

    'Jetpack usage will be disabled inside the Main Keep.
    Private Const DesBUpWll As String = "5" & SrcBDownWll & "u" & GeneralWall
    Private Const DesBUpLfCrnWll As String = SrcBDownWll & GeneralWall & "5DFHKdfhku"
    Private Const DesBUpRtCrnWll As String = SrcBDownWll & GeneralWall & "5BEHKbehku"

    'The Maynard Tubes will have no walls on their east side. This is why Plain Waters should be everywhere.
    'In the Hydro Keep, the Left & Aero Keep Right.
    Private Const DesBRightWll As String = "5" & SrcBLeftWll & "r" & GeneralWall
    Private Const DesBRightUpCrnWll As String = SrcBLeftWll & GeneralWall & "5CGJNcgjnr"
    Private Const DesBRightDnCrnWll As String = SrcBLeftWll & GeneralWall & "5AFGNafgnr"

    'The Maynard Tubes will have no walls on their east side. This is why Plain Waters should be everywhere.
    'In the Pyro Keep, the Left & Geo Keep Right.
    Private Const DesBDownWll As String = SrcBUpWll & "s" & GeneralWall
    Private Const DesBDownLfCrnWll As String = SrcBUpWll & GeneralWall & "DHJMdjhms"
    Private Const DesBDownRtCrnWll As String = SrcBUpWll & GeneralWall & "BHIMbhims"
    Private Const Crevices As String = ";{|}"
    Private Const Unfreezables As String = "$?!/OQSUVWopqrstuz " & "ABCDEFGHIJKLMN" & "abcdefghijklmn" & """#" & "9:3" & "5•—³º" & ";{|}" & ChrBelts & NotHyphen & Chr18 & Chr127 & "€" & ChrW(129) & "‚ƒ„…†‡ˆ‰" & Chr19 & Chr20

    'Let there be movable walls or destructible ones. Let walkable ones become burnable or not.
    Private Const Burnables As String = "0246789ABCDEFGHIJKLMNOQS=" & "abcdefghijklmn" & "#"",.-+"

    'Unsuitable for Repetitive Teroriation.
    Private Const UnsuitableRep As String = "135<>" & "ABCDEFGHIJKLMN" & "abcdefghijklmn" & "UVWXY" & "opqrstuvwxy" & "*()+-" & """#" & "!?,/" & "`Š‹ŒŽ" & "‘’š" & "Ÿ›" & "_¦–" & WaterChars & ChrW(148)

    Private Const Anapalmic As String = ":ZzOQSUVWopqrstu ?!/;{|}" & Chr18 & "3/?""#_‹Ž’ºš›œ" & ChrW(157) & "ž´–1+$,()*PRT`ŠŒ‘Ÿ¡¨¥¦³" & ChrW(148) & Chr127 & "€" & ChrW(129) & "‚ƒ„…†‡ˆ‰" 'Anapalmic by nature.

    'One-Picture-Plus (OPP) means a one-way passage, that is going through a wall to the next block without first going through a wall.
    Private Const OPPChars As String = "5ABCDEFGHIJKLMNabcdefghijklmn$³" & WaterChars & ";{|}–" & GeneralWall
    Private Const HookableChars As String = "1$,()*PRT’ŒŽŸ¡¦–" & ChrW(148)
    Private Const WaveBlocker As String = "`+Y^š›œ" & ChrW(157) & "ž´" & Chr141 & HookableChars

    Private Const WalkingFishChars As String = WaterChars & "9!" & Chr23 & Chr24 & Chr25
    Private Const FireyChars As String = "^~" & Chr141

    Private Const Unbombable As String = "’º;{|}" & WaterChars

#End Region

#Region " Declarations "

#Region " Screen And Timer "

    Dim Running As Boolean
    Dim Paused As Boolean

    Dim GoLeft As Boolean
    Dim GoUp As Boolean
    Dim GoRight As Boolean
    Dim GoDown As Boolean

    Dim Tick As Integer
    'NO LONGER COMPLETELY SYNCHRONISED.
    Dim SecTick As Integer 'SecTick increases at 30 per sec. It tickcycles every minute.

    Dim VertexCount As Integer

#End Region

#Region " Camera "

    Dim Camera As Vector3
    Dim FocusPt As Vector3
    Dim CamNormal As Vector3 'Perpendicular Normal

    Dim Dispmode As DispModes

#End Region

#Region " Lighting "

    Dim Wlppr As Material
    Dim Skin As Material

#End Region

#Region " Graphics "

    Dim D9 As Device
    Dim PsPms As PresentParameters

    Dim MapVxB As VertexBuffer
    Dim SpriVxB As VertexBuffer
    Dim TextBfr As VertexBuffer
    Dim TimerBfr As VertexBuffer 'As Screen is not the same as Centre.
    Dim DownVxB As VertexBuffer 'Will become obsolete after Development.

    Dim PrT As PrimitiveType

    '---------------------
    Dim MapTx(0 To 3) As Texture
    Dim SpriTx As Texture
    Dim FontTx As Texture

#End Region

#Region " Pictures "

    '6 Bits for Gifs
    '2 Bits for Block Animations. 1 Bit for Group A. 1 Bit for Group B. 
    '4 Bits for Sprite Animations. 2 Bits Facing 2 Bits Turning.
    Dim Music As Sonic3

#End Region

#Region " Game "

#Region " Indications "

    Dim ScrollDir As Integer

    Dim CusText(0 To 160) As String
    Dim CusLines As Integer
    Dim TextTimer As Integer

#End Region

#Region " Arrays "

    '25 won't do.
    Dim Map(0 To MX, 0 To MY, 0 To MM) As String
    Dim WorldMapIndex(0 To GX, 0 To GY) As Integer

#End Region

#Region " Spawning "

    Dim MapID As Integer

#End Region

#Region " Characters "

    Dim Self As Point
    Dim SDir As Integer
    Dim SHigh As Single
    Dim SGV As Point

    Dim SavePointSelf As Point
    Dim SavePointSGV As Point

    Dim LandResolve As Integer

    Dim Skilift(0 To LIFTSMAX) As Point 'These Coordinates are in SixBlocks.
    Dim SkiHigh(0 To LIFTSMAX) As Single
    Dim SelfLift As Byte
    Dim MvmtIdx As Byte

    Dim Beasts(0 To BEASTSMAX) As Point
    Dim BeastHigh(0 To BEASTSMAX) As Single

    Dim WindLeft(0 To WINDSMAX) As Integer
    Dim WindsEnabled As Boolean

#End Region

#Region " Data "

    'Acquired.
    Dim HasRaft As Boolean
    Dim RedKeys As Integer
    Dim GreenKeys As Integer
    Dim BlueKeys As Integer

    Dim Passes As Integer

    Dim RunioCount As Integer

    Dim CarModels As Integer

    Dim SFlagFlags As Integer 'Gates, Clockwises, Mirrors...
    Dim Score As Integer

    Dim TeleportCooldown As Integer

    Dim Ts As Single 'Ts.
    Dim DepthMark As Integer
    Dim HasDepth As Boolean
    Dim AreaName As String
    Dim TurnCooldown As Integer
    Dim ZenithMode As Boolean
    Dim BeastSet As Integer
    Dim Resolute As Integer
    Dim TimeSplits(0 To 11) As Integer
    Dim ExitCooldown As Integer
    Dim Cursorloc As Integer
    Dim ControlCursorloc As Integer
    Dim Filename As String
    Dim StarSplash(0 To STARSMAX) As PointF
    Dim StarVelocity(0 To STARSMAX) As PointF
    Dim SAng(0 To STARSMAX) As Single
    Dim ShowStars As Boolean

    'No Changes are required for these KeyNames in frmConfigKeys.
    Dim UpKey As Keys
    Dim DownKey As Keys
    Dim LeftKey As Keys
    Dim RightKey As Keys
    Dim InteractKey As Keys
    Dim ClearKey As Keys
    Dim WalkKey As Keys
    Dim RetryKey As Keys
    Dim DisplayKey As Keys
    Dim CameraKey As Keys
    Dim ModifyKey As Boolean

    Dim OnRed(0 To MM) As Byte
    Dim OnGreen(0 To MM) As Byte
    Dim OnBlue(0 To MM) As Byte

#End Region

#End Region

#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class

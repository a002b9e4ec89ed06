Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the game as the program does, with Application.Run on a new Form1 whose Shown handler
''' runs the loop. A script runs beside it on another thread; each of its steps is handed to the
''' loop through Invoke, so it runs between two passes as a window message would.
''' </summary>
Public Class Game
    Public Shared ReadOnly Folder As String = Application.StartupPath
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Public ReadOnly Form As Form1

    Private Sub New(ByVal f As Form1)
        Form = f
    End Sub

    ''' <summary>Writes the world (every screen on map 0 unless given), 256 plain maps and then the maps given, and the default keys; removes the save slots.</summary>
    Public Shared Sub Prepare(Optional ByVal World As Integer(,) = Nothing, Optional ByVal Maps As Dictionary(Of Integer, String()) = Nothing)
        Directory.CreateDirectory(Path.Combine(Folder, "files"))
        Dim Lines As New List(Of String)
        For y As Integer = 0 To 16
            Dim Row As New List(Of String)
            For x As Integer = 0 To 16
                Row.Add(If(World Is Nothing, 0, World(x, y)).ToString)
            Next
            Lines.Add(String.Join(" ", Row))
        Next
        File.WriteAllLines(Path.Combine(Folder, "files", "globedat.txt"), Lines)
        For i As Integer = 0 To 255
            File.WriteAllLines(Path.Combine(Folder, "files", i & ".txt"), If(Maps IsNot Nothing AndAlso Maps.ContainsKey(i), Maps(i), PlainMap()))
        Next
        File.WriteAllLines(Path.Combine(Folder, "ctrls.txt"), {"Up", "Down", "Left", "Right", "E", "C", "Z", "R", "Q", "V"})
        For Each f As String In Directory.GetFiles(Folder, "*.qls")
            File.Delete(f)
        Next
    End Sub

    ''' <summary>A floor of "0" ringed by wall "1": 30 rows of 40 cells.</summary>
    Public Shared Function PlainMap() As String()
        Dim Rows(29) As String
        For y As Integer = 0 To 29
            Rows(y) = If(y = 0 OrElse y = 29, New String("1"c, 40), "1" & New String("0"c, 38) & "1")
        Next
        Return Rows
    End Function

    ''' <summary>A plain map with Cells(x, y) written over it; a cell longer than one character ends with "@".</summary>
    Public Shared Function MapWith(ByVal ParamArray Cells() As Object) As String()
        Dim Grid(39, 29) As String
        Dim Plain() As String = PlainMap()
        For y As Integer = 0 To 29
            For x As Integer = 0 To 39
                Grid(x, y) = Plain(y)(x)
            Next
        Next
        For i As Integer = 0 To Cells.Length - 1 Step 3
            Grid(CInt(Cells(i)), CInt(Cells(i + 1))) = CStr(Cells(i + 2)) & If(CStr(Cells(i + 2)).Length > 1, "@", "")
        Next
        Dim Rows(29) As String
        For y As Integer = 0 To 29
            For x As Integer = 0 To 39
                Rows(y) &= Grid(x, y)
            Next
        Next
        Return Rows
    End Function

    ''' <summary>Runs the game until it ends by itself; fails if the script throws or the game does not end.</summary>
    Public Shared Sub Play(ByVal Script As Action(Of Game))
        Dim g As New Game(New Form1())
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Ended As Boolean
        Dim Runner As New Thread(
            Sub()
                Try
                    SpinWait.SpinUntil(Function() g.Form.IsHandleCreated)
                    g.WaitFor(Function() CBool(g.Get("Running")))
                    Script(g)
                Catch ex As Exception
                    Failure = ExceptionDispatchInfo.Capture(ex)
                End Try
                Ended = SpinWait.SpinUntil(Function() g.Form.IsDisposed, 10000)
                If Not Ended Then
                    g.Do(Sub() g.Set("Running", False))
                End If
            End Sub)
        Runner.Start()
        Application.Run(g.Form)
        Runner.Join()
        If Failure IsNot Nothing Then Failure.Throw()
        Assert.True(Ended, "the game did not end")
    End Sub

    ''' <summary>Plays on a thread of its own, so that a game whose Application.Run never returns fails instead of hanging.</summary>
    Public Shared Sub PlayAlone(ByVal Script As Action(Of Game))
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Player As New Thread(
            Sub()
                Try
                    Play(Script)
                Catch ex As Exception
                    Failure = ExceptionDispatchInfo.Capture(ex)
                End Try
            End Sub)
        Player.IsBackground = True
        Player.Start()
        Assert.True(Player.Join(20000), "Application.Run did not return")
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    ''' <summary>A Form1 that is not shown, with map 0 loaded by its own LoadMap from the rows given.</summary>
    Public Shared Function Unshown(ByVal Map0() As String) As Game
        Dim g As New Game(New Form1())
        Dim FN As String = Path.Combine(Folder, "files", "rules.txt")
        File.WriteAllLines(FN, Map0)
        g.Call("LoadMap", FN, 0)
        Return g
    End Function

    ''' <summary>Runs a step in the loop's thread, between two passes (at once on a form not shown).</summary>
    Public Sub [Do](ByVal Stepping As Action)
        If Form.InvokeRequired Then Form.Invoke(Stepping) Else Stepping()
    End Sub

    Public Function [Get](ByVal Name As String) As Object
        Dim Value As Object = Nothing
        [Do](Sub() Value = Field(Name).GetValue(Form))
        Return Value
    End Function

    Public Sub [Set](ByVal Name As String, ByVal Value As Object)
        Field(Name).SetValue(Form, Value)
    End Sub

    ''' <summary>Calls one of Form1's own methods; on a shown form, use inside Do.</summary>
    Public Function [Call](ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return Form.GetType().GetMethod(Name, Members).Invoke(Form, Args)
    End Function

    Private Function Field(ByVal Name As String) As FieldInfo
        Return Form.GetType().GetField(Name, Members)
    End Function

    Public Function Text(ByVal Row As Integer) As String
        Return CType([Get]("CusText"), String())(Row)
    End Function

    Public Function Cell(ByVal X As Integer, ByVal Y As Integer, ByVal M As Integer) As String
        Return CType([Get]("Map"), String(,,))(X, Y, M)
    End Function

    Public Function Self() As Point
        Return CType([Get]("Self"), Point)
    End Function

    Public Function Mode() As Form1.DispModes
        Return CType([Get]("Dispmode"), Form1.DispModes)
    End Function

    ''' <summary>Presses and releases a key through the form's own key events.</summary>
    Public Sub Key(ByVal K As Keys)
        Down(K)
        Up(K)
    End Sub

    Public Sub Down(ByVal K As Keys)
        [Do](Sub() Raise("OnKeyDown", K))
    End Sub

    Public Sub Up(ByVal K As Keys)
        [Do](Sub() Raise("OnKeyUp", K))
    End Sub

    Private Sub Raise(ByVal Handler As String, ByVal K As Keys)
        GetType(Control).GetMethod(Handler, Members).Invoke(Form, New Object() {New KeyEventArgs(K)})
    End Sub

    ''' <summary>Picks TEST RUN from the main menu and pauses before the loop's next pass, so that Steps alone move the game.</summary>
    Public Sub TestRunPaused()
        WaitFor(Function() Mode() = Form1.DispModes.MainMenu, "the main menu")
        [Do](Sub()
                 Raise("OnKeyDown", Keys.Enter)
                 Raise("OnKeyUp", Keys.Enter)
                 Raise("OnKeyDown", Keys.Pause)
             End Sub)
    End Sub

    ''' <summary>Takes N of the loop's play steps (Movement, SkiPsn, BeastPsn) at Ticks From, From + 1, ...; stops when play leaves Regular.</summary>
    Public Sub Steps(ByVal N As Integer, Optional ByVal From As Integer = 0)
        [Do](Sub()
                 For i As Integer = 0 To N - 1
                     If Mode() <> Form1.DispModes.Regular Then Exit For
                     [Set]("Tick", From + i)
                     [Call]("Movement")
                     [Call]("SkiPsn")
                     [Call]("BeastPsn")
                 Next
             End Sub)
    End Sub

    ''' <summary>Sets GoLeft, GoUp, GoRight or GoDown as a held key does, while the loop is paused.</summary>
    Public Sub Hold(ByVal Go As String, Optional ByVal Held As Boolean = True)
        [Do](Sub() [Set](Go, Held))
    End Sub

    Public Sub Place(ByVal X As Integer, ByVal Y As Integer, Optional ByVal Facing As Integer = 2)
        [Do](Sub()
                 [Set]("Self", New Point(X, Y))
                 [Set]("SDir", Facing)
             End Sub)
    End Sub

    Public Sub SetCell(ByVal X As Integer, ByVal Y As Integer, ByVal Code As String)
        [Do](Sub() CType([Get]("Map"), String(,,))(X, Y, CInt([Get]("MapID"))) = Code)
    End Sub

    ''' <summary>Escape twice, the game's own way out; the second press ends the game as it goes down, and the form may be gone before it would come up.</summary>
    Public Sub Quit()
        Key(Keys.Escape)
        Down(Keys.Escape)
    End Sub

    ''' <summary>Waits, up to five seconds of loop passes, for a condition read between passes.</summary>
    Public Sub WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal What As String = "condition")
        Dim Limit As DateTime = DateTime.Now.AddSeconds(5)
        Do Until CBool(Form.Invoke(Condition))
            If DateTime.Now > Limit Then Throw New TimeoutException("waited in vain for " & What)
            Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>Lets the loop run for about N passes.</summary>
    Public Sub Passes(ByVal N As Integer)
        Thread.Sleep(N * 1000 \ 60 + 20)
    End Sub
End Class

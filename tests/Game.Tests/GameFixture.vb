''' <summary>
''' Starts the game once for the whole run as Game.exe does: MainForm on its own UI thread, whose
''' Load reads the data, images and sounds and shows the title menu. Tests run their steps on that
''' thread through Run, and answer the game's blocking dialogs as a player would, by clicking the
''' label that the dialog shows.
''' </summary>
Public Class GameFixture
    Implements IDisposable

    Public Form As MainForm
    Private ReadOnly uiThread As Thread

    Public Sub New()
        Dim shown As New ManualResetEvent(False)
        uiThread = New Thread(Sub()
                                  Application.AddMessageFilter(New NoPointer())
                                  Form = New MainForm()
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  Application.Run(Form)
                              End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        If Not shown.WaitOne(180000) Then Throw New TimeoutException("MainForm did not show")
    End Sub

    Public Sub Run(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    Public Function [Get](Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public ReadOnly Property Town As TownScreen
        Get
            Return CType(Field(Form, "cMain"), TownScreen)
        End Get
    End Property

    Public ReadOnly Property Title As TitleMenu
        Get
            Return CType(Field(Form, "fTitle"), TitleMenu)
        End Get
    End Property

    ''' <summary>A private field of the game's object (a WithEvents field by its own name).</summary>
    Public Shared Function Field(ByVal target As Object, ByVal name As String) As Object
        Dim t As Type = target.GetType()
        Do While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            If f Is Nothing Then f = t.GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance)
            If f IsNot Nothing Then Return f.GetValue(target)
            t = t.BaseType
        Loop
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    ''' <summary>Calls a private method of the game's object.</summary>
    Public Shared Function Invoke(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Dim t As Type = target.GetType()
        Do While t IsNot Nothing
            Dim m As MethodInfo = t.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            If m IsNot Nothing Then Return m.Invoke(target, args)
            t = t.BaseType
        Loop
        Throw New MissingMethodException(target.GetType().Name, name)
    End Function

    ''' <summary>
    ''' The near-white pixels of a picture box's image within the area: text that a panel drew there,
    ''' since a panel dims what lies under it.
    ''' </summary>
    Public Shared Function WhitePixels(ByVal picture As Object, ByVal area As Rectangle) As Integer
        Return CountPixels(CType(CType(picture, PictureBox).Image, Bitmap), area, Function(c) c.R > 230 AndAlso c.G > 230 AndAlso c.B > 230)
    End Function

    ''' <summary>The pixels of the bitmap within the area that pass the test.</summary>
    Public Shared Function CountPixels(ByVal bmp As Bitmap, ByVal area As Rectangle, ByVal test As Func(Of Color, Boolean)) As Integer
        Dim n As Integer = 0
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If test(bmp.GetPixel(x, y)) Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>The visible labels of the window whose text is the given one.</summary>
    Public Function VisibleLabels(ByVal text As String) As List(Of Label)
        Dim found As New List(Of Label)
        Dim walk As Action(Of Control) = Nothing
        walk = Sub(c As Control)
                   For Each child As Control In c.Controls
                       If child.Visible Then
                           If TypeOf child Is Label AndAlso child.Text = text Then found.Add(CType(child, Label))
                           walk(child)
                       End If
                   Next
               End Sub
        walk(Form)
        Return found
    End Function

    ''' <summary>A left click on a control, as the mouse gives it.</summary>
    Public Shared Sub Click(ByVal c As Control)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)
        Invoke(c, "OnMouseDown", e)
        Invoke(c, "OnClick", EventArgs.Empty)
        Invoke(c, "OnMouseClick", e)
        Invoke(c, "OnMouseUp", e)
    End Sub

    ''' <summary>
    ''' Runs a step that opens blocking dialogs, and answers each by clicking the visible label
    ''' with the answer given, in turn (the last answer repeats); a scene that plays meanwhile is
    ''' clicked through. Returns the number of dialogs answered.
    ''' </summary>
    Public Function RunAnswering(ByVal action As Action, ParamArray answers() As String) As Integer
        Dim answered As Integer = 0
        RunLooking(action, 300, Sub()
                                    Dim text As String = answers(Math.Min(answered, answers.Length - 1))
                                    Dim labels = VisibleLabels(text)
                                    Dim scene = CType(Field(Field(Town, "fScene"), "Disp"), PictureBox)
                                    If labels.Count > 0 Then
                                        answered += 1
                                        Click(labels(0))
                                    ElseIf scene.Visible Then
                                        ' A scene is playing: a click shows its next line.
                                        Invoke(scene, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                                    End If
                                End Sub)
        Return answered
    End Function

    ''' <summary>
    ''' Runs a step on the UI thread while a thread-pool timer posts the look to that thread every
    ''' interval (ms), where the waits of the game's dialogs and scenes run it; a look is skipped
    ''' while the last one runs. The thread-pool timer counts on the steady clock; a Windows Forms
    ''' timer under Mono ticks from the UI thread's timer list by the wall clock, and one run stalled
    ''' there, a scene waiting for a click that no tick gave.
    ''' </summary>
    Public Sub RunLooking(ByVal action As Action, ByVal interval As Integer, ByVal look As Action)
        Dim busy As Boolean = False
        Dim done As Boolean = False
        Dim once As Action = Sub()
                                 If done OrElse busy Then Return
                                 busy = True
                                 Try
                                     look()
                                 Finally
                                     busy = False
                                 End Try
                             End Sub
        Using poll As New Threading.Timer(Sub()
                                               Try
                                                   If Not done Then Form.BeginInvoke(once)
                                               Catch ex As InvalidOperationException
                                               End Try
                                           End Sub, Nothing, interval, interval)
            Run(Sub()
                    Try
                        action()
                    Finally
                        done = True
                    End Try
                End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' A new game as 始めから gives it (TownScreen.BeginSession): the prompt answered はい and the
    ''' opening scene clicked through, back in the town.
    ''' </summary>
    Public Sub NewGame()
        RunAnswering(Sub() Town.BeginSession(), "はい")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Form.Invoke(Sub() Form.Close())
        Catch
        End Try
        uiThread.Join(30000)
    End Sub

    ''' <summary>
    ''' Drops the X server's mouse messages: the fixture gives its input through the controls'
    ''' handlers, and under Xvfb the pointer moves only where the game itself sets Cursor.Position.
    ''' Those moves would run the game's hover code on the UI thread while a test reads the game's
    ''' state on its own thread, and both draw on MiscTools' one Random, which is not thread-safe:
    ''' once two threads met in it, a test's FindUnit and the area's hover both spun for ever in
    ''' BoundedCounter.SetValue, waiting for a free slot.
    ''' </summary>
    Private Class NoPointer
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' Non-client and client mouse messages, hover and leave, and Mono's mouse enter.
            Return (m.Msg >= &HA0 AndAlso m.Msg <= &HAD) OrElse (m.Msg >= &H200 AndAlso m.Msg <= &H20E) OrElse
                (m.Msg >= &H2A1 AndAlso m.Msg <= &H2A3) OrElse m.Msg = &H401
        End Function
    End Class
End Class

<CollectionDefinition("game")>
Public Class GameCollection
    Implements ICollectionFixture(Of GameFixture)
End Class

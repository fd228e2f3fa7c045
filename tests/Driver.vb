Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports SweepController

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives FormUI as a user does: it shows the form, raises its controls' events, answers its dialogs
''' and pumps messages while a transfer thread runs. Private members are reached by reflection.
''' </summary>
Public Module Driver

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Function Member(ByVal target As Object, ByVal name As String) As Object
        Dim t As Type = target.GetType()
        While t IsNot Nothing
            Dim p As PropertyInfo = t.GetProperty(name, Flags Or BindingFlags.DeclaredOnly)
            If p IsNot Nothing Then Return p.GetValue(target)
            Dim f As FieldInfo = t.GetField(name, Flags Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f.GetValue(target)
            t = t.BaseType
        End While
        Throw New MissingMemberException(name)
    End Function

    Public Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Public Function CallMember(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    ''' <summary>Raises a control's event through its protected On... method.</summary>
    Public Sub Raise(ByVal control As Control, ByVal onEvent As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(onEvent, Flags, Nothing, New Type() {e.GetType()}, Nothing).Invoke(control, New Object() {e})
    End Sub

    Public Function Text(ByVal form As FormUI, ByVal control As String) As String
        Return CType(Member(form, control), Control).Text
    End Function

    Public Function Points(ByVal form As FormUI) As String
        Dim xs() As Integer = Member(form, "g_intPointsX"), ys() As Integer = Member(form, "g_intPointsY")
        Return String.Join(" ", Enumerable.Range(0, Member(form, "g_intPointsMax")).Select(Function(i) xs(i) & "," & ys(i)))
    End Function

    ''' <summary>The port saved in My.Settings, as the editor's assembly holds it.</summary>
    Public Property SavedPort As String
        Get
            Return MySettings()("cbbToolStripCOMport")
        End Get
        Set(ByVal value As String)
            MySettings()("cbbToolStripCOMport") = value
        End Set
    End Property

    Public Function MySettings() As Configuration.ApplicationSettingsBase
        Return GetType(FormUI).Assembly.GetType("STMprogrammableSweepEditor.My.MySettings").GetProperty("Default").GetValue(Nothing)
    End Function

    ''' <summary>Moves the mouse to pocket coordinates x, y and clicks there unless button is None.</summary>
    Public Sub MoveAndClick(ByVal form As FormUI, ByVal x As Integer, ByVal y As Integer, ByVal button As MouseButtons)
        Dim pocket As Control = Member(form, "lblPocketScreen")
        Raise(pocket, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 201 + x, 201 - y, 0))
        If button <> MouseButtons.None Then Raise(pocket, "OnMouseClick", New MouseEventArgs(button, 1, 201 + x, 201 - y, 0))
    End Sub

    ''' <summary>Draws 50,20 -30,40 0,-100 with left clicks; named, it also names the shape "Tri" with Constant Dwell.</summary>
    Public Function Triangle(ByVal form As FormUI, Optional ByVal named As Boolean = False) As FormUI
        MoveAndClick(form, 50, 20, MouseButtons.Left)
        MoveAndClick(form, -30, 40, MouseButtons.Left)
        MoveAndClick(form, 0, -100, MouseButtons.Left)
        If named Then
            CType(Member(form, "txtbShapeName"), TextBox).Text = "Tri"
            CType(Member(form, "RBdwell"), RadioButton).Checked = True
        End If
        Return form
    End Function

    Public Function ShowForm() As FormUI
        Dim form As New FormUI()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Sub PumpUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 120)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < limit
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Assert.True(done(), "timed out")
    End Sub

    ''' <summary>Clicks a menu item that starts a transfer thread, and pumps until that thread ends.</summary>
    Public Sub RunTransfer(ByVal form As FormUI, ByVal item As String, ByVal thread As String)
        CType(Member(form, item), ToolStripItem).PerformClick()
        Dim worker As Thread = Member(form, thread)
        PumpUntil(Function() Not worker.IsAlive)
        Application.DoEvents()
    End Sub

    Private Sub WhileModal(ByVal act As Action, ByVal answer As Func(Of Boolean))
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub() If answer() Then timer.Stop()
        timer.Start()
        act()
        timer.Stop()
        timer.Dispose()
    End Sub

    ''' <summary>Runs act, answering the file dialog it opens with path.</summary>
    Public Sub ChooseFile(ByVal form As FormUI, ByVal dialog As String, ByVal path As String, ByVal act As Action)
        Dim fileDialog As Object = Member(form, dialog)
        WhileModal(act, Function()
                            Dim shown As Form = Member(fileDialog, "form")
                            If shown Is Nothing OrElse Not shown.Visible Then Return False
                            CType(Member(fileDialog, "fileNameComboBox"), ComboBox).Text = path
                            CType(Member(fileDialog, "openSaveButton"), Button).PerformClick()
                            Return True
                        End Function)
    End Sub

    ''' <summary>Save Shape to File, answering its dialog with path.</summary>
    Public Sub Save(ByVal form As FormUI, ByVal path As String)
        ChooseFile(form, "sfdSaveShapeFileName", path, Sub() CType(Member(form, "SaveShapeToDiskToolStripMenuItem"), ToolStripItem).PerformClick())
    End Sub

    ''' <summary>Load Shape from File with the slot chosen in its list, answering its dialog with path.</summary>
    Public Sub Load(ByVal form As FormUI, ByVal path As String)
        ChooseFile(form, "ofdShapeFileName", path, Sub() CType(Member(form, "LoadShapeFromFileOk"), ToolStripItem).PerformClick())
    End Sub

    ''' <summary>Runs act and returns the text of the message box it shows, closing it.</summary>
    Public Function MessageOf(ByVal act As Action) As String
        Dim text As String = Nothing
        WhileModal(act, Function()
                            Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                            If box Is Nothing Then Return False
                            text = Member(box, "msgbox_text")
                            box.Close()
                            Return True
                        End Function)
        Return text
    End Function

    Public Function TempFile(ByVal extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
    End Function

End Module

''' <summary>
''' A pty pair made by socat, one end linked as /dev/ttyUSB9 so that Find Ports lists it, and the
''' controller stand-in answering on the other end, in this process so that tests can read its memory.
''' </summary>
Public Class Sweep
    Implements IDisposable

    Public Const Port As String = "/dev/ttyUSB9"
    Public ReadOnly Controller As New Controller()
    Private ReadOnly socat As Process
    Private ReadOnly device As String = TempFile(".pty")

    Public Sub New()
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & Port & " pty,raw,echo=0,link=" & device)
        Dim limit As DateTime = DateTime.Now.AddSeconds(10)
        While Not (File.Exists(Port) AndAlso File.Exists(device)) AndAlso DateTime.Now < limit
            Thread.Sleep(20)
        End While
        Dim serve As New Thread(Sub()
                                    Try
                                        Controller.Serve(device)
                                    Catch ex As Exception
                                    End Try
                                End Sub)
        serve.IsBackground = True
        serve.Start()
    End Sub

    ''' <summary>Shows the form and connects it from the Connection menu.</summary>
    Public Function Connect() As FormUI
        Dim form As FormUI = ShowForm()
        CType(Member(form, "FindPortsToolStripMenuItem"), ToolStripItem).PerformClick()
        CType(Member(form, "cbbToolStripCOMports"), ToolStripComboBox).Text = Port
        CType(Member(form, "ConnectToolStripMenuItem"), ToolStripItem).PerformClick()
        Return form
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socat.Kill()
        socat.WaitForExit()
        File.Delete(Port)
        File.Delete(device)
    End Sub

End Class

Imports System.Drawing
Imports System.IO

''' <summary>The shape editor's jobs, each through FormUI as the program makes and shows it.</summary>
Public Class EditorJobTests

    ''' <summary>
    ''' Setting Value raises ValueChanged, which selects that point step just as typing in the box
    ''' would.
    ''' </summary>
    Private Shared Sub SetStep(ByVal form As FormUI, ByVal value As Integer)
        CType(Member(form, "nudStep"), NumericUpDown).Value = value
    End Sub

    <Fact>
    Public Sub StartDrawsThePocketListsThePortsAndReportsTheSavedPort()
        ' The Sweep exists only so that /dev/ttyUSB9 is present when the form lists the ports at
        ' start.
        Using sweep As New Sweep()
            SavedPort = ""
            Using form As FormUI = ShowForm()
                Dim pocket As Control = Member(form, "lblPocketScreen")
                Using picture As New Bitmap(pocket.Width, pocket.Height)
                    pocket.DrawToBitmap(picture, New Rectangle(0, 0, pocket.Width, pocket.Height))
                    ' Pixel 201, 201 is the pocket origin, matching the 201 + x, 201 - y mapping
                    ' in MoveAndClick.
                    Assert.Equal(Color.Black.ToArgb(), picture.GetPixel(201, 201).ToArgb())
                End Using
                Assert.Contains(Sweep.Port, CType(Member(form, "cbbToolStripCOMports"), ToolStripComboBox).Items.Cast(Of String))
                Assert.Equal("COM port not selected.", Text(form, "lblComMessage"))
            End Using
            ' COM99 is not among the listed ports, so the form reports it as invalid instead of
            ' not selected.
            SavedPort = "COM99"
            Using form As FormUI = ShowForm()
                Assert.Equal("Invalid COM port.", Text(form, "lblComMessage"))
            End Using
            ' The saved port is reset so that later tests do not start with COM99.
            SavedPort = ""
        End Using
    End Sub

    <Fact>
    Public Sub DrawingMovesTheLabelsInsideThePocketInsertsWithLeftClickAndMovesWithRightClick()
        Using form As FormUI = ShowForm()
            MoveAndClick(form, 50, 20, MouseButtons.None)
            Assert.Equal("50 20", Text(form, "lblXmouse") & " " & Text(form, "lblYmouse"))
            ' 199, 199 maps to control point 400, 2. The labels keep 50 20, so the form does not
            ' follow a move to that point.
            MoveAndClick(form, 199, 199, MouseButtons.None)
            Assert.Equal("50 20", Text(form, "lblXmouse") & " " & Text(form, "lblYmouse"))

            MoveAndClick(form, 50, 20, MouseButtons.Left)
            MoveAndClick(form, -30, 40, MouseButtons.Left)
            SetStep(form, 1)
            ' With step 1 selected, a left click inserts after point 1 instead of appending, and
            ' the step moves to the new point 2.
            MoveAndClick(form, 10, 10, MouseButtons.Left)
            Assert.Equal("50,20 10,10 -30,40", Points(form))
            Assert.Equal(2, Member(form, "g_intPointStep"))

            ' A right click replaces the point at the current step (2) and leaves the step where
            ' it is.
            MoveAndClick(form, 0, -100, MouseButtons.Right)
            Assert.Equal("50,20 0,-100 -30,40", Points(form))
            Assert.Equal(2, Member(form, "g_intPointStep"))
        End Using
    End Sub

    <Fact>
    Public Sub StepBoxAndUpDownKeysSelectPointsAndWrap()
        Using form As FormUI = Triangle(ShowForm())
            SetStep(form, 2)
            ' Step 2 loads the second point, -30, 40, into the Lat and Long boxes.
            Assert.Equal("-30 40", Text(form, "nudX") & " " & Text(form, "nudY"))
            form.ActiveControl = Member(form, "nudStep")
            SetStep(form, 3)
            ' Up with the step box focused goes past the last point (3) and wraps to 1. Down from
            ' 1 wraps back to 3, and the box follows.
            CallMember(form, "ProcessCmdKey", New Message(), Keys.Up)
            Assert.Equal(1, Member(form, "g_intPointStep"))
            CallMember(form, "ProcessCmdKey", New Message(), Keys.Down)
            Assert.Equal(3, Member(form, "g_intPointStep"))
            Assert.Equal(3D, CType(Member(form, "nudStep"), NumericUpDown).Value)
        End Using
        Using form As FormUI = ShowForm()
            form.ActiveControl = Member(form, "nudStep")
            ' With no points there is nothing to wrap to, so the step stays 0.
            CallMember(form, "ProcessCmdKey", New Message(), Keys.Up)
            Assert.Equal(0, Member(form, "g_intPointStep"))
        End Using
    End Sub

    <Fact>
    Public Sub LatAndLongEditTheCurrentStep()
        Using form As FormUI = Triangle(ShowForm())
            SetStep(form, 2)
            ' Editing X and Y writes straight into the point at the current step.
            CType(Member(form, "nudX"), NumericUpDown).Value = 123
            CType(Member(form, "nudY"), NumericUpDown).Value = -45
            Assert.Equal("50,20 123,-45 0,-100", Points(form))
        End Using
    End Sub

    <Fact>
    Public Sub AddStepAfterDeleteStepAndClearShape()
        Using form As FormUI = Triangle(ShowForm())
            SetStep(form, 1)
            ' Add Step After copies point 1 in behind it and selects the copy as step 2.
            CType(Member(form, "btnAddStepAfter"), Button).PerformClick()
            Assert.Equal("50,20 50,20 -30,40 0,-100", Points(form))
            Assert.Equal(2, Member(form, "g_intPointStep"))
            SetStep(form, 3)
            ' Deleting step 3 removes -30, 40, the original second point.
            CType(Member(form, "btnDeleteStep"), Button).PerformClick()
            Assert.Equal("50,20 50,20 0,-100", Points(form))
            CType(Member(form, "btnClearShape"), Button).PerformClick()
            Assert.Equal("", Points(form))
            Assert.Equal(0, Member(form, "g_intPointStep"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveShapeWritesIntelHexOrCsv()
        Using form As FormUI = ShowForm()
            Assert.Equal("No Shape present", MessageOf(Sub() CType(Member(form, "SaveShapeToDiskToolStripMenuItem"), ToolStripItem).PerformClick()))
        End Using
        Using form As FormUI = Triangle(ShowForm(), True)
            Dim shape As String = TempFile(".shape"), csv As String = TempFile(".csv")
            Save(form, shape)
            Save(form, csv)

            Dim lines() As String = File.ReadAllLines(shape)
            ' The lines are a memory-type record, a segment record, 8 name lines (8 * 16 = 128
            ' bytes), a segment record, 128 point lines (128 * 16 = 2048 bytes) and an end record.
            ' That makes 140 lines, so index 139 is the end record.
            Assert.Equal(1 + 1 + 8 + 1 + 128 + 1, lines.Length)
            Assert.Equal(":01000080027D", lines(0))
            Assert.Equal(":020000020000FC", lines(1))
            Assert.StartsWith(":10100000547269FFFF", lines(2))
            Assert.Equal(":020000020000FC", lines(10))
            ' This data line holds the same bytes the download test finds in the controller's
            ' points area.
            Assert.StartsWith(":10200000" & "0003000100000000" & "00320014FFE20028", lines(11))
            Assert.Equal(":00000001FF", lines(139))

            ' The CSV holds the quoted name, the mode between slashes, and then one "x, y" line
            ' per point.
            Assert.Equal({"""Tri""", "/ConstantDwell/", "50, 20", "-30, 40", "0, -100"}, File.ReadAllLines(csv))
        End Using
    End Sub

    <Fact>
    Public Sub LoadShapeReadsShapeAndCsvFilesBackAndAbortsOnBadOnes()
        ' Each format is saved from one form and loaded into a fresh one, so nothing carries over
        ' except the file.
        For Each extension In {".shape", ".csv"}
            Dim path As String = TempFile(extension)
            Using form As FormUI = Triangle(ShowForm(), True)
                Save(form, path)
            End Using
            Using form As FormUI = ShowForm()
                Load(form, path)
                Assert.Equal("Tri", Text(form, "txtbShapeName"))
                Assert.Equal("50,20 -30,40 0,-100", Points(form))
                Assert.True(CType(Member(form, "RBdwell"), RadioButton).Checked)
            End Using
        Next

        Dim badHex As String = TempFile(".shape"), badCsv As String = TempFile(".csv"), empty As String = TempFile(".shape")
        File.WriteAllLines(badHex, {":01000080027D", ":020000020000FD"})
        ' "12 34" has no comma, which the CSV loader reports.
        File.WriteAllLines(badCsv, {"""Tri""", "12 34"})
        File.WriteAllLines(empty, {":01000080027D", ":00000001FF"})
        Using form As FormUI = Triangle(ShowForm())
            ' Loading a file with no data clears the triangle. The click afterwards therefore
            ' gives a single point at step 1.
            Load(form, empty)
            Assert.Equal("No points", Text(form, "lblInfoMessage"))
            MoveAndClick(form, 10, 10, MouseButtons.Left)
            Assert.Equal("10,10", Points(form))
            Assert.Equal(1, Member(form, "g_intPointStep"))
            Load(form, badHex)
            Assert.Equal("Aborted - Invalid HEX record :020000020000FD", Text(form, "lblInfoMessage"))
            Load(form, badCsv)
            Assert.Equal("Aborted - Comma seperator not found.", Text(form, "lblInfoMessage"))
        End Using
    End Sub

    <Fact>
    Public Sub ExitSavesTheChosenPortForTheNextStart()
        SavedPort = ""
        Using form As FormUI = ShowForm()
            CType(Member(form, "cbbToolStripCOMports"), ToolStripComboBox).Text = "COM42"
            CType(Member(form, "ExitToolStripMenuItem"), ToolStripItem).PerformClick()
        End Using
        ' Reload rereads the settings from disk, so the check proves Exit saved the port and did
        ' not just keep it in memory.
        MySettings().Reload()
        Assert.Equal("COM42", SavedPort)
        Using form As FormUI = ShowForm()
            Assert.Equal("COM42", CType(Member(form, "cbbToolStripCOMports"), ToolStripComboBox).Text)
        End Using
        ' The port is cleared and saved so that later starts do not pick up COM42.
        SavedPort = ""
        MySettings().Save()
    End Sub

End Class

Imports System.IO

''' <summary>The jobs that talk to the sweep controller, against its stand-in on a pty, and About.</summary>
Public Class ControllerJobTests

    Private Shared Sub Choose(ByVal form As FormUI, ByVal list As String, ByVal index As Integer)
        CType(Member(form, list), ToolStripComboBox).SelectedIndex = index
    End Sub

    Private Shared Function Region(ByVal memory() As Byte, ByVal start As Integer, ByVal length As Integer) As Byte()
        Return memory.Skip(start).Take(length).ToArray()
    End Function

    <Fact>
    Public Sub ConnectOpensTheChosenPort()
        Using sweep As New Sweep(), form As FormUI = sweep.Connect()
            Assert.Equal(Sweep.Port & " ready.", Text(form, "lblComMessage"))
        End Using
    End Sub

    ''' <summary>
    ''' Slot 2 is chosen in the download list. The name area is expected at &amp;H8000 + 2 * 128 =
    ''' &amp;H8100 and the points area at &amp;H10000 + 2 * 2048 = &amp;H11000.
    ''' </summary>
    <Fact>
    Public Sub DownloadThenUploadShapeMovesASlotBothWays()
        Using sweep As New Sweep(), form As FormUI = Triangle(sweep.Connect(), True)
            Choose(form, "cbbDownloadShape", 2)
            RunTransfer(form, "DownloadShapeToSweepOk", "DownloadShape")
            Assert.Equal("Complete.", Text(form, "lblInfoMessage"))
            Dim eeprom() As Byte = sweep.Controller.Eeprom
            Assert.Equal({&H54, &H72, &H69, &HFF}, Region(eeprom, &H8000 + 2 * 128, 4))
            ' The last 12 of these 20 bytes are the triangle's points as big-endian 16-bit
            ' two's-complement pairs. For example, -30 is 65536 - 30 = 65506 = &HFFE2, and -100 is
            ' &HFF9C.
            Assert.Equal({0, 3, 0, 1, 0, 0, 0, 0, 0, 50, 0, 20, &HFF, &HE2, 0, 40, 0, 0, &HFF, &H9C},
                         Region(eeprom, &H10000 + 2 * 2048, 20))

            ' Clearing the shape and picking Velocity means the name, points and Dwell seen
            ' afterwards can only have come from the controller.
            CType(Member(form, "btnClearShape"), Button).PerformClick()
            CType(Member(form, "RBvelocity"), RadioButton).Checked = True
            Choose(form, "cbbUploadShape", 2)
            ' With this set, a control touched from the upload thread throws
            ' InvalidOperationException. It is turned off again in Finally so that the other tests
            ' run as before.
            Control.CheckForIllegalCrossThreadCalls = True
            Try
                RunTransfer(form, "UploadShapeFromSweepOk", "UploadShape")
            Finally
                Control.CheckForIllegalCrossThreadCalls = False
            End Try
            Assert.Equal("Complete.", Text(form, "lblInfoMessage"))
            Assert.Equal("Tri", Text(form, "txtbShapeName"))
            Assert.Equal("50,20 -30,40 0,-100", Points(form))
            Assert.True(CType(Member(form, "RBdwell"), RadioButton).Checked)

            ' Slot 5 was never written, so the controller still holds &HFF there. The upload then
            ' reports no points and leaves the step at 0.
            Choose(form, "cbbUploadShape", 5)
            RunTransfer(form, "UploadShapeFromSweepOk", "UploadShape")
            Assert.Equal("No points", Text(form, "lblInfoMessage"))
            Assert.Equal(0, Member(form, "g_intPointStep"))
        End Using
    End Sub

    <Fact>
    Public Sub FullBackupIsReadBackByLoadShapeAndByEveryRestore()
        Dim backup As String = TempFile(".backup")
        Dim original() As Byte
        Using sweep As New Sweep(), form As FormUI = Triangle(sweep.Connect(), True)
            ' Values of address Mod 251 run from 0 to 250 and never reach &HFF. A filled byte can
            ' therefore be told apart from an erased one when the restores are compared.
            For address = &HC To &H1FFFF
                sweep.Controller.Eeprom(address) = CByte(address Mod 251)
            Next
            Choose(form, "cbbDownloadShape", 4)
            RunTransfer(form, "DownloadShapeToSweepOk", "DownloadShape")
            ' The clone is taken after the download into slot 4, so the backup and the restores
            ' are checked against that slot as well.
            original = CType(sweep.Controller.Eeprom.Clone(), Byte())
            ' While the backup waits on the UI thread, no other transfer, save or load may start.
            Dim shape As String = TempFile(".shape"), empty As String = TempFile(".shape")
            File.WriteAllLines(empty, {":01000080027D", ":00000001FF"})
            ChooseFile(form, "sfdBackupFileName", backup, Sub() CType(Member(form, "FullBackupToolStripMenuItem"), ToolStripItem).PerformClick())
            Threading.Thread.Sleep(300)
            CType(Member(form, "UploadShapeFromSweepOk"), ToolStripItem).PerformClick()
            ' The upload was refused while the backup was running, so its thread never started or
            ' has already ended.
            Assert.False(CType(Member(form, "UploadShape"), Threading.Thread).IsAlive)
            Save(form, shape)
            Load(form, empty)
            ' The save was refused too, so no file was written.
            Assert.False(File.Exists(shape))
            Assert.Equal("50,20 -30,40 0,-100", Points(form))
            Dim worker As Threading.Thread = Member(form, "Backup")
            PumpUntil(Function() Not worker.IsAlive)
            Assert.Equal("Full backup complete.", Text(form, "lblInfoMessage"))

            CType(Member(form, "btnClearShape"), Button).PerformClick()
            ' Slot 4 of the backup file is the one the earlier download filled, so Load Shape can
            ' read a shape straight out of a full backup.
            Choose(form, "cbbLoadShape", 4)
            Load(form, backup)
            Assert.Equal("Tri", Text(form, "txtbShapeName"))
            Assert.Equal("50,20 -30,40 0,-100", Points(form))
        End Using

        ' Full restore covers &HC to &H7F, &H4000 to &H5FFF and &H8000 to &H1FFFF. The bytes at 0
        ' to &HB, &H80 to &H3FFF and &H6000 to &H7FFF stay &HFF.
        RestoreInto(backup, original, "FullRestoreToolStripMenuItem", "RestoreFull", "cbbRestorePattern", 0, "Full restore complete.",
                    {&HC, &H74, &H4000, &H2000, &H9000, &H1000, &H8000, &H1000, &H10000, &H10000})
        ' Pattern index 3 restores &H100 bytes at &H4200 and &H80 bytes at &H9100.
        RestoreInto(backup, original, "RestorePatternOk", "RestorePatterns", "cbbRestorePattern", 3, "Pattern restore complete.",
                    {&H4200, &H100, &H9100, &H80})
        ' Shapes restore takes the whole name area (&H1000 / 128 = 32 slots) and the whole points
        ' area (&H10000 / 2048 = 32 slots).
        RestoreInto(backup, original, "RestoreShapeOk", "RestoreShapes", "cbbRestoreShape", 0, "Shapes restore complete.",
                    {&H8000, &H1000, &H10000, &H10000})
    End Sub

    ''' <summary>
    ''' Restores the backup into an erased controller from a menu item, with list set to index: the
    ''' regions (start, length pairs) hold the backup's bytes afterwards, and the rest stays erased.
    ''' </summary>
    Private Shared Sub RestoreInto(ByVal backup As String, ByVal original() As Byte, ByVal item As String, ByVal thread As String,
                                   ByVal list As String, ByVal index As Integer, ByVal message As String, ByVal regions() As Integer)
        ' A fresh Sweep gives a controller whose EEPROM is all &HFF, which the expected array
        ' below assumes outside the regions.
        Using sweep As New Sweep(), form As FormUI = sweep.Connect()
            Choose(form, list, index)
            ChooseFile(form, "ofdBackupFileName", backup, Sub() RunTransfer(form, item, thread))
            ' EndsWith allows for any text the job puts before the completion message.
            Assert.EndsWith(message, Text(form, "lblInfoMessage"))
            Dim expected() As Byte = Enumerable.Repeat(CByte(&HFF), original.Length).ToArray()
            For i = 0 To regions.Length - 1 Step 2
                Array.Copy(original, regions(i), expected, regions(i), regions(i + 1))
            Next
            Assert.Equal(expected, sweep.Controller.Eeprom)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSweepSoftwareLoadsBothFlashMemoriesAfterTheProductCheck()
        Dim update As String = TempFile(".hex"), other As String = TempFile(".hex")
        ' The records give flash 0 a linear base of &H0800 << 16 = &H08000000, so the four bytes
        ' at offset &H0100 land at &H8000100 to &H8000103. The second memory-type record resets
        ' the base to 0, so &HAA and &HBB go to addresses 0 and 1.
        Dim records() As String = {":0A0000BF3133352D303730312D3F3D", ":01000080007F", ":020000040800F2", ":0401000001020304F1",
                                   ":01000080017E", ":02000000AABB99", ":00000001FF"}
        File.WriteAllLines(update, records)
        ' Only the header record differs: one data byte is one lower and the checksum one higher,
        ' so the record stays valid but the header no longer matches.
        records(0) = ":0A0000BF3133352D303630312D3F3E"
        File.WriteAllLines(other, records)
        Using sweep As New Sweep(), form As FormUI = sweep.Connect()
            ' The byte planted at address 7 is missing from the keys afterwards, which shows flash
            ' 1 was cleared before it was written.
            sweep.Controller.Flash(1)(7) = 7
            ChooseFile(form, "ofdDownloadFileName", update, Sub() RunTransfer(form, "UpdateSweepSoftware", "Downloader"))
            Assert.Equal("Complete.", Text(form, "lblInfoMessage"))
            Assert.Equal({&H8000100, &H8000101, &H8000102, &H8000103}, sweep.Controller.Flash(0).Keys)
            Assert.Equal({1, 2, 3, 4}, sweep.Controller.Flash(0).Values.Select(Function(b) CInt(b)))
            Assert.Equal({0, 1}, sweep.Controller.Flash(1).Keys)
            Assert.Equal({&HAA, &HBB}, sweep.Controller.Flash(1).Values.Select(Function(b) CInt(b)))

            ChooseFile(form, "ofdDownloadFileName", other, Sub() RunTransfer(form, "UpdateSweepSoftware", "Downloader"))
            Assert.Equal("Aborted - Product headers not compatible.", Text(form, "lblInfoMessage"))
        End Using
    End Sub

    <Fact>
    Public Sub EveryControllerJobNeedsAnOpenPort()
        ' With an empty saved port the form starts unconnected, so each job shows the same message
        ' box instead of starting a thread.
        SavedPort = ""
        Using form As FormUI = ShowForm()
            For Each item In {"FullBackupToolStripMenuItem", "FullRestoreToolStripMenuItem", "RestorePatternOk", "RestoreShapeOk",
                              "UploadShapeFromSweepOk", "DownloadShapeToSweepOk", "UpdateSweepSoftware"}
                Assert.Equal("COM port to Sweeper not open", MessageOf(Sub() CType(Member(form, item), ToolStripItem).PerformClick()))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheNameAndVersion()
        Using form As FormUI = ShowForm()
            Dim text As String = MessageOf(Sub() CType(Member(form, "AboutToolStripMenuItem"), ToolStripItem).PerformClick())
            ' The version is read from the editor's own assembly.
            Assert.StartsWith("STM Programmable Sweep Editor" & vbCrLf & "Version: " & GetType(FormUI).Assembly.GetName().Version.ToString(), text)
        End Using
    End Sub

End Class

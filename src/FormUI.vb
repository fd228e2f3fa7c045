' Edits point shapes for a device on a serial port and moves the device's memory to and from Intel
' HEX style records, both over the port and in files. Each transfer runs on a worker thread. The
' thread fills the out_ fields and BuildOutstring turns them into a record line. TxRecord sends
' the line and waits until SerialPort1_DataReceived has parsed the reply into the in_ fields, and
' the caller then checks in_record_type. g_eeprom is a shared image of the device EEPROM, and
' g_intStartAddrs, g_intBlockSize and g_intAddrsUSBA must be set before any block transfer method
' runs. Invoke helpers carry worker updates to controls, and the shutdown flag plus two one-shot
' timers end waiting loops.
Imports System.IO
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Threading
Imports System.Drawing.Drawing2D

Public Class FormUI

    ' ==== constants ====

    Private Const c_strProductStdSweep As String = "135-0601-?"
    ''' <summary>
    ''' Product string that DownloaderTarget requires in the data of the device's reply to a product
    ''' query. The comparison is character for character, so the question mark is compared literally
    ''' and is not a wildcard.
    ''' </summary>
    Private Const c_strProductProSweep As String = "135-0701-?"

    ''' <summary>
    ''' Pattern table in the EEPROM image: 32 slots of 256 data bytes fill &amp;H4000..&amp;H5FFF
    ''' (32 × 256 = 8192), and 32 names of 128 bytes fill &amp;H9000..&amp;H9FFF (32 × 128 = 4096).
    ''' Slot n sits at base + n × slot length, so slot 2 has its name at &amp;H9100 and its data at
    ''' &amp;H4200.
    ''' </summary>
    Private Const c_intNumberOfPatterns As Integer = 32
    Private Const c_intPatternsNameAddress As Integer = &H9000
    Private Const c_intPatternsNameLength As Integer = 4096
    Private Const c_intPatternNameLength As Integer = 128
    Private Const c_intPatternsDataAddress As Integer = &H4000
    Private Const c_intPatternsDataLength As Integer = 8192
    Private Const c_intPatternDataLength As Integer = 256

    ''' <summary>
    ''' Shape table: 32 shapes of 2048 bytes fill &amp;H10000..&amp;H1FFFF, and 32 names of 128
    ''' bytes fill &amp;H8000..&amp;H8FFF. The shape data lies above the 16-bit load offset range,
    ''' so every transfer of shape data is preceded by an extended segment record.
    ''' </summary>
    Private Const c_intNumberOfShapes As Integer = 32
    Private Const c_intShapesNameAddress As Integer = &H8000
    Private Const c_intShapesNameLength As Integer = 4096
    Private Const c_intShapeNameLength As Integer = 128
    Private Const c_intShapesDataAddress As Integer = &H10000
    Private Const c_intShapesDataLength As Integer = &H10000
    Private Const c_intShapeDataLength As Integer = 2048

    ''' <summary>
    ''' Staging area for a single shape read from or written to a shape file. It lies outside both
    ''' tables and has the same layout as one shape slot: a 128-byte name and 2048 bytes of data.
    ''' </summary>
    Private Const c_intShape0NameAddress As Integer = &H1000
    Private Const c_intShape0DataAddress As Integer = &H2000

    ''' <summary>
    ''' System block from &amp;HC through &amp;H7F (&amp;HC + &amp;H74 − 1). Its start is not
    ''' 16-byte aligned, so the first record covering it is 4 bytes long and the rest are 16.
    ''' </summary>
    Private Const c_intSystemDataAddress As Integer = &HC
    Private Const c_intSystemDataLength As Integer = &H74

    ''' <summary>
    ''' Size of the EEPROM image. g_eeprom is declared with this value as its upper bound, which
    ''' gives &amp;H20001 elements, and GetEEPROMsignedWord16 masks addresses with this value minus
    ''' 2.
    ''' </summary>
    Private Const c_intEEPROMsize As Integer = &H20000
    ''' <summary>
    ''' Bytes per unit of an extended segment value: a full address is g_intAddrsUSBA × 16 + load
    ''' offset.
    ''' </summary>
    Private Const c_intRecordLength As Integer = 16

    ''' <summary>
    ''' Fixed records that open and close every EEPROM session sent to the device and every HEX
    ''' backup or shape file written here. LoadEEPROMfromHEXfile starts taking data only after a
    ''' memory type record whose data byte is MEM_EEPROM.
    ''' </summary>
    Private Const c_strMemTypeRecord As String = ":01000080027D"
    Private Const c_strEndRecord As String = ":00000001FF"

    ' ==== enumerations ====

    Enum memTypes
        ''' <summary>
        ''' Memory codes carried in the data byte of a memory type record (type &amp;H80). Both file
        ''' readers reject a code at or above MEM_TOOMANY, so only 0, 1 and 2 pass.
        ''' </summary>
        MEM_STM_CODE_FLASH
        MEM_STM_BMP_FLASH
        MEM_EEPROM
        MEM_TOOMANY
    End Enum

    ''' <summary>
    ''' Record type byte of each line. Values 0 to 5 follow the standard Intel HEX types, &amp;H80
    ''' to &amp;HBF are commands this program sends, and &amp;HC0 and up are reply codes. ACK_NULL
    ''' replies keep the erase wait in DownloaderTarget alive. Any reply other than the one a caller
    ''' expects is reported by its numeric value.
    ''' </summary>
    Enum recTypes
        REC_DATA = 0
        REC_EOF = 1
        REC_EXTD_SEG_ADDRS = 2
        REC_START_SEG_ADDRS = 3
        REC_EXTD_LIN_ADDRS = 4
        REC_START_LIN_ADDRS = 5
        REC_MEMtype = &H80
        REC_WRITE_OPEN = &H81
        REC_WRITE_CLOSE = &H82
        REC_READ_OPEN = &H83
        REC_READ = &H84
        REC_READ_CLOSE = &H85
        REC_PRODUCT = &HBF
        ACK = &HC0
        NACK_CRC = &HC1
        NACK_BADTYPE = &HC2
        NACK_MEMTYPE = &HC3
        NACK_ERASE = &HC4
        NACK_WRITE = &HC5
        NACK_WRITE_ADDR = &HC6
        NACK_EEPROM_ACK = &HC7
        ACK_NULL = &HFF
    End Enum

    ''' <summary>
    ''' States of the receive parser, one per hex digit of a record. Each _1 state holds the high
    ''' nibble (× 16) of a byte, and the matching _0 state adds the low nibble and files the
    ''' finished byte.
    ''' </summary>
    Enum ihexTstates
        SEARCH_HEADER
        RECLEN_1
        RECLEN_0
        LOAD_OFFSET_3
        LOAD_OFFSET_2
        LOAD_OFFSET_1
        LOAD_OFFSET_0
        RECTYPE_1
        RECTYPE_0
        DATA_1
        DATA_0
        CHKSUM_1
        CHKSUM_0
    End Enum

    ' ==== member variables ====

    Private g_strFileName As String     ' HEX file name
    Private g_fileWriter As StreamWriter
    Private g_fileReader As StreamReader
    Private shutdown As Boolean         ' close application flag
    ''' <summary>
    ''' Both flags are set by the timer callbacks on a thread-pool thread and polled by the worker
    ''' loops. Each loop clears its flag and then re-enables the timer before it waits.
    ''' </summary>
    Private coms_timeout As Boolean
    Private dot_timeout As Boolean

    ''' <summary>
    ''' Copies of the last parsed reply, published by SerialPort1_DataReceived from its own Static
    ''' state once a record is complete. in_data_buff has 257 elements, which covers the largest
    ''' two-digit length of 255 plus the one extra element the copy loop writes.
    ''' </summary>
    Private in_data_buff(256) As Integer
    Private in_load_offset As Integer
    Private in_checksum As Integer
    Private checksum_in As Integer
    Private in_record_type As Integer
    Private in_record_length As Integer
    ''' <summary>
    ''' Full text of the last reply, from ':' through the checksum digits. UploadEEPROMdisk writes
    ''' it unchanged into the backup file.
    ''' </summary>
    Private in_strHexRecord As String = ""
    Private in_HexRecord As Boolean = False ' complete HEX record received flag

    ''' <summary>
    ''' Describe the next record to build or the last line parsed. BuildOutstring, BuildOutBuff and
    ''' BuildDataHexRecord all read or overwrite these fields, so a caller must use their values
    ''' before the next build or parse.
    ''' </summary>
    Private out_data_buff(256) As Integer
    Private out_load_offset As Integer
    Private checksum_out As Integer
    Private out_record_type As Integer
    Private out_record_length As Integer

    ''' <summary>
    ''' Each element holds one byte value 0..255, and 255 marks an unwritten byte. The restore and
    ''' load paths set their regions to 255 first, so anything a file leaves out is sent as blank.
    ''' </summary>
    Private g_eeprom(c_intEEPROMsize) As Integer    ' EEPROM
    ''' <summary>
    ''' Extended segment value: 0 for addresses below &amp;H10000 and &amp;H1000 for
    ''' &amp;H10000..&amp;H1FFFF (start \ &amp;H10000 × &amp;H1000). LoadEEPROMfromHEXfile leaves it
    ''' at the last value it read, and LoadShapeFromFileOk uses that to tell a single-shape file
    ''' from a full backup.
    ''' </summary>
    Private g_intAddrsUSBA As Integer   ' address of upper segment
    ''' <summary>
    ''' Progress is 100 × g_intLineCounter \ g_intLineCount, one unit per record. A full backup or
    ''' restore counts 5128 records.
    ''' </summary>
    Private g_intLineCount As Integer   ' maximum number of lines being processed
    Private g_intLineCounter As Integer ' lines serviced
    ''' <summary>
    ''' Set by the caller before each DownloadEEPROM, UploadEEPROM or UploadEEPROMdisk call, because
    ''' those methods take no parameters and read these two fields.
    ''' </summary>
    Private g_intStartAddrs As Integer  ' address of EEPROM to be backup/restored
    Private g_intBlockSize As Integer   ' size of EEPROM to be backup/restored
    Private g_intRestoreSlot As Integer     ' slot of the pattern or shape to be restored, −1 for all
    Private g_intShape As Integer       ' current shape to be loaded

    'System.Drawing.Pen
    Private blackPen As New Pen(Color.Black, 1.0F)
    Private redPen As New Pen(Color.Red, 1.0F)  'rapid
    Private whitePen As New Pen(Color.White, 1.0F)  'path

    Private blackSolidBrush As New SolidBrush(Color.Black)
    Private redSolidBrush As New SolidBrush(Color.Red)
    Private whiteSolidBrush As New SolidBrush(Color.White)

    ''' <summary>
    ''' Pocket view geometry: one display pixel per millimetre, with the centre at (201, 201). The
    ''' 403-pixel disc drawn in lblPocketScreen_Paint therefore covers a 200 mm radius with a
    ''' one-pixel margin.
    ''' </summary>
    Private Const c_intPocketRadius As Integer = 200 'millimeters
    Private Const c_intPocketCenterX As Integer = c_intPocketRadius + 1 'display units
    Private Const c_intPocketCenterY As Integer = c_intPocketRadius + 1 'display units
    Private Const c_intPocketLabelCircleDiameter As Integer = c_intPocketRadius * 2 + 3 'display units
    Private g_intX As Integer   'millimeters
    Private g_intY As Integer   'millimeters
    Private g_intXmouse As Integer = 0  'millimeters
    Private g_intYmouse As Integer = 0  'millimeters

    ''' <summary>
    ''' Point capacity. The point arrays are declared with this upper bound (361 elements), and the
    ''' editor refuses a new point once g_intPointsMax reaches 360.
    ''' </summary>
    Private Const c_intPointsMax As Integer = 360   '1 degree
    ''' <summary>
    ''' True while nudStep.Minimum is 0. nudStep_ValueChanged uses it to raise the minimum to 1 once
    ''' a step is chosen and to lower it again when the step returns to 0.
    ''' </summary>
    Private blnPointCurrentZero As Boolean = True
    ''' <summary>
    ''' g_intPointStep is one-based: step n is array index n − 1, and 0 means no step is selected.
    ''' g_intPointsMax is the number of points in use.
    ''' </summary>
    Private g_intPointStep As Integer = 0
    Private g_intPointsMax As Integer = 0
    ' array holding X,Y points for current shape being edited
    Private g_intPointsX(c_intPointsMax) As Integer
    Private g_intPointsY(c_intPointsMax) As Integer

    ''' <summary>
    ''' One-shot timers whose Elapsed handlers only set dot_timeout or coms_timeout. Their intervals
    ''' and handlers are assigned in frmUI_Load.
    ''' </summary>
    Dim DotTimer As New System.Timers.Timer
    Dim COMStimeoutTimer As New System.Timers.Timer

    'thread definitions
    Dim Downloader As Threading.Thread = New Threading.Thread(AddressOf Me.DownloaderTarget)
    ''' <summary>
    ''' Each field starts as an unstarted thread, so ThreadsClear can read IsAlive before any
    ''' transfer has run. The click handlers replace each field with a new Thread object, because a
    ''' thread that has run cannot be started again.
    ''' </summary>
    Dim RestoreFull As Threading.Thread = New Threading.Thread(AddressOf Me.RestoreFullTarget)
    Dim RestorePatterns As Threading.Thread = New Threading.Thread(AddressOf Me.RestorePatternsTarget)
    Dim RestoreShapes As Threading.Thread = New Threading.Thread(AddressOf Me.RestoreShapesTarget)
    Dim Backup As Threading.Thread = New Threading.Thread(AddressOf Me.BackupTarget)
    Dim UploadShape As Threading.Thread = New Threading.Thread(AddressOf Me.UploadShapeTarget)
    Dim DownloadShape As Threading.Thread = New Threading.Thread(AddressOf Me.DownloadShapeTarget)

    ' ==== FormUI Form editor generated procedures ====

    Private Sub frmUI_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing the window runs the same teardown as the Exit menu, so worker loops see shutdown
        ' and the port is released however the form closes.
        CloseForm()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        CloseForm()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sets shutdown first so that TxRecord, the transfer loops and the file readers exit at their
    ''' next check. It then stops and disposes both timers and closes the port. The port name shown
    ''' in the combo box is saved so ComConnect can reopen it on the next start.
    ''' </summary>
    Public Sub CloseForm()
        shutdown = True
        DotTimer.Enabled = False
        DotTimer.Dispose()
        COMStimeoutTimer.Enabled = False
        COMStimeoutTimer.Dispose()

        ' Close can throw for a port that is no longer present. The exception is ignored so the
        ' port setting is still saved.
        Try
            If SerialPort1.IsOpen = True Then
                SerialPort1.Close()
                SerialPort1.Dispose()
            End If
        Catch ex As System.Exception
        End Try

        ' save serial port selection
        My.Settings.cbbToolStripCOMport = cbbToolStripCOMports.Text
        My.Settings.Save()
    End Sub

    ' ==== timer callbacks ====

    Private Sub DotTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Runs on a thread-pool thread. Clearing Enabled leaves the timer stopped, so the waiting
        ' loop can start a fresh one-second period by setting Enabled to True again.
        dot_timeout = True  ' dot display timeout flag
        DotTimer.Enabled = False
    End Sub
    Private Sub COMStimeoutTimerEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        coms_timeout = True ' COM port received character timeout flag
        COMStimeoutTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Configures the timers, empties the editor and fills the slot lists, then lists the serial
    ''' ports and tries the saved port. ComFind must run before ComConnect, because ComConnect
    ''' rejects a name that is not in the list.
    ''' </summary>
    Private Sub frmUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' configure timers
        DotTimer.Interval = 1000
        ' With AutoReset False each Elapsed fires once, and any loop that waits again re-enables
        ' the timer itself.
        AddHandler DotTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf DotTimerEvent)
        DotTimer.AutoReset = False
        DotTimer.Enabled = False
        ' 10 s is how long TxRecord and the erase wait in DownloaderTarget wait for a reply before
        ' giving up.
        COMStimeoutTimer.Interval = 10000
        AddHandler COMStimeoutTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf COMStimeoutTimerEvent)
        COMStimeoutTimer.AutoReset = False
        COMStimeoutTimer.Enabled = False

        ClearShape()    ' clears pocket screen

        cbbRestorePattern.Items.Clear()
        cbbRestoreShape.Items.Clear()
        cbbDownloadShape.Items.Clear()
        cbbUploadShape.Items.Clear()
        cbbLoadShape.Items.Clear()

        ' Only the two restore lists get an ALL entry at index 0, so their handlers subtract 1
        ' from SelectedIndex and −1 means all. In the other three lists SelectedIndex is the slot
        ' number itself, so item "1" is slot 0.
        cbbRestorePattern.Items.Add("ALL")
        cbbRestoreShape.Items.Add("ALL")

        ' config des combo box
        For intIdx = 1 To c_intNumberOfPatterns
            ' The pattern count bounds all five lists, so the shape lists rely on
            ' c_intNumberOfShapes also being 32.
            cbbRestorePattern.Items.Add(intIdx.ToString)
            cbbRestoreShape.Items.Add(intIdx.ToString)
            cbbDownloadShape.Items.Add(intIdx.ToString)
            cbbUploadShape.Items.Add(intIdx.ToString)
            cbbLoadShape.Items.Add(intIdx.ToString)
        Next

        cbbRestorePattern.SelectedIndex = 0
        cbbRestoreShape.SelectedIndex = 0
        cbbDownloadShape.SelectedIndex = 0
        cbbUploadShape.SelectedIndex = 0
        cbbLoadShape.SelectedIndex = 0

        ComFind()   ' initialize COM port list

        'Setup stored COM port from last time used.
        ComConnect()

    End Sub

    ''' <summary>
    ''' Redraws the pocket as a black disc, then draws the shape as a closed white polygon with a
    ''' 3×3 white dot at each point and a red dot on the current step. Display coordinates are X +
    ''' 201 and 201 − Y, so Y grows upward; for example, the point (10, 20) lands at pixel (211,
    ''' 181).
    ''' </summary>
    Private Sub lblPocketScreen_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblPocketScreen.Paint

        Dim X1 As Integer
        Dim Y1 As Integer
        Dim X2 As Integer
        Dim Y2 As Integer

        ' The smoothing mode determines whether lines are drawn
        ' without or with smoothing, which reduces jagged edges.
        ' SmoothingModeHighQuality activates anti-aliasing, a
        ' technique that smooths the edges of lines and curves.
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        e.Graphics.FillEllipse(blackSolidBrush, New Rectangle(0, 0, c_intPocketLabelCircleDiameter, c_intPocketLabelCircleDiameter))

        ' With no points, only the empty pocket is drawn.
        If (g_intPointsMax = 0) Then
            Exit Sub
        End If

        ' Anti-aliasing is turned off after the disc, so the lines and 3×3 dots are drawn
        ' pixel-exact.
        e.Graphics.SmoothingMode = SmoothingMode.None

        X1 = g_intPointsX(0)
        Y1 = g_intPointsY(0)

        ' A single point has no edges, and it is both the only point and the current one, so it is
        ' drawn red.
        If (g_intPointsMax = 1) Then
            e.Graphics.FillRectangle(redSolidBrush, New Rectangle(X1 + c_intPocketCenterX - 1, -Y1 + c_intPocketCenterY - 1, 3, 3))
            Exit Sub
        End If

        ' Each pass draws edge p → p + 1 and the dot at the start of that edge. For 3 points this
        ' draws edges 0→1 and 1→2, with dots on points 0 and 1.
        For p = 0 To g_intPointsMax - 2

            X2 = g_intPointsX(p + 1)
            Y2 = g_intPointsY(p + 1)

            e.Graphics.DrawLine(whitePen, X1 + c_intPocketCenterX, -Y1 + c_intPocketCenterY, X2 + c_intPocketCenterX, -Y2 + c_intPocketCenterY)

            e.Graphics.FillRectangle(whiteSolidBrush, New Rectangle(X1 + c_intPocketCenterX - 1, -Y1 + c_intPocketCenterY - 1, 3, 3))
            X1 = X2
            Y1 = Y2

        Next

        ' After the loop, X2 and Y2 hold the last point. Its dot is drawn here, followed by the
        ' closing edge from the last point back to point 0.
        e.Graphics.FillRectangle(whiteSolidBrush, New Rectangle(X2 + c_intPocketCenterX - 1, -Y2 + c_intPocketCenterY - 1, 3, 3))
        X2 = g_intPointsX(0)
        Y2 = g_intPointsY(0)
        e.Graphics.DrawLine(whitePen, X1 + c_intPocketCenterX, -Y1 + c_intPocketCenterY, X2 + c_intPocketCenterX, -Y2 + c_intPocketCenterY)

        ' The current step is one-based, so its point is at index g_intPointStep − 1. Drawing it
        ' last puts the red dot on top of the white one.
        X1 = g_intPointsX(g_intPointStep - 1)
        Y1 = g_intPointsY(g_intPointStep - 1)
        e.Graphics.FillRectangle(redSolidBrush, New Rectangle(X1 + c_intPocketCenterX - 1, -Y1 + c_intPocketCenterY - 1, 3, 3))

    End Sub

    Private Sub FindPortsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindPortsToolStripMenuItem.Click
        ComFind()
    End Sub

    Private Sub ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectToolStripMenuItem.Click
        ComConnect()
    End Sub

    ''' <summary>
    ''' Finds available COM ports
    ''' </summary>
    ''' <remarks>
    ''' Sweep requires a COM (RS232) (USB) port at 115,200 bits/sec
    ''' for either backup or firmware upgrade.
    ''' </remarks>

    Sub ComFind()

        ' Rebuilds the list from the port names the system reports at this moment. ComConnect
        ' accepts only a name that is in this list.
        cbbToolStripCOMports.Items.Clear()
        For intIdx = 0 To My.Computer.Ports.SerialPortNames.Count - 1
            cbbToolStripCOMports.Items.Add(My.Computer.Ports.SerialPortNames(intIdx))
        Next

    End Sub

    ''' <summary>
    ''' Connects to Sweep serial port
    ''' </summary>

    Sub ComConnect()

        ' Uses the name typed or picked in the combo box, and falls back to the saved setting when
        ' that name is empty.
        Dim strMySettingsCboComText As String = cbbToolStripCOMports.Text

        If strMySettingsCboComText <> "" Then cbbToolStripCOMports.Text = strMySettingsCboComText

        ' If var com is not set from registry -- then use the one used
        If cbbToolStripCOMports.Text = "" Then
            cbbToolStripCOMports.Text = My.Settings.cbbToolStripCOMport
        End If

        If cbbToolStripCOMports.Text = "" Then
            ComMessage("COM port not selected.")
            Exit Sub
        End If

        ' A saved name that no longer appears in the port list is rejected here, before Open is
        ' tried.
        If cbbToolStripCOMports.Items.IndexOf(cbbToolStripCOMports.Text) = -1 Then
            ComMessage("Invalid COM port.")
            Exit Sub
        End If

        ' Any open port is closed first, so the same SerialPort1 object can be pointed at a new
        ' name. If closing fails and the requested port is the one already open, that port is
        ' reported lost and no reopen is tried.
        Try
            If SerialPort1.IsOpen = True Then
                SerialPort1.Close()
                SerialPort1.Dispose()
            End If
        Catch ex As System.Exception
            If SerialPort1.PortName = cbbToolStripCOMports.Text Then
                ComMessage(SerialPort1.PortName & " lost, not ready.")
                Exit Sub
            End If
        End Try

        Try
            SerialPort1.PortName = cbbToolStripCOMports.Text
            SerialPort1.Open()
        Catch ex As System.Exception
            ComMessage(SerialPort1.PortName & " in use.")
            Exit Sub
        End Try

        ' Bytes left over from a previous connection are dropped, so the receive parser starts on
        ' fresh input.
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()

        Try
            ' Sends the same two-character &H3 sequence that each worker sends before a session.
            ' If this write fails, the port is open but not usable.
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As System.Exception
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        ComMessage(SerialPort1.PortName & " ready.")

    End Sub

    ' ==== message part callbacks ====

    Public Delegate Sub nudXdisplayCallback(ByVal intX As Integer)
    ''' <summary>
    ''' Delegate types the helpers below use to call themselves again on the UI thread.
    ''' </summary>
    Public Delegate Sub nudYdisplayCallback(ByVal intY As Integer)
    Public Delegate Sub nudStepDisplaycallback(ByVal intStep As Integer)
    Public Delegate Sub lblXdisplayCallback(ByVal intX As Integer)
    Public Delegate Sub lblYdisplayCallback(ByVal intY As Integer)
    Public Delegate Sub ComMessageCallback(ByVal msg As String)
    Public Delegate Sub ProgressCallback(ByVal value As Integer)
    Public Delegate Sub ClearInfoMessageCallback()
    Public Delegate Sub InfoMessageCallback(ByVal msg As String)
    Public Delegate Sub AppendInfoCallback(ByVal msg As String)
    Public Delegate Sub UpdateNudStepValueCallback(ByVal intValue As Integer)
    Public Delegate Sub UpdateNudStepMaximumCallback(ByVal intMaximum As Integer)
    Public Delegate Sub ClearShapeNameCallback()
    Public Delegate Sub AppendShapeNameCallback(ByVal msg As String)

    ''' <summary>
    ''' Each of these helpers may be called from a worker thread. When InvokeRequired is True, the
    ''' helper calls itself again through Me.Invoke, which blocks until the UI thread has run it, so
    ''' control updates happen in call order.
    ''' </summary>
    Private Sub lblXdisplay(ByVal intX As Integer)
        If Me.lblXmouse.InvokeRequired Then
            Dim d As New lblXdisplayCallback(AddressOf lblXdisplay)
            Me.Invoke(d, New Object() {intX})
        Else
            lblXmouse.Text = intX.ToString
        End If
    End Sub

    Private Sub lblYdisplay(ByVal intY As Integer)
        If Me.lblYmouse.InvokeRequired Then
            Dim d As New lblYdisplayCallback(AddressOf lblYdisplay)
            Me.Invoke(d, New Object() {intY})
        Else
            lblYmouse.Text = intY.ToString
        End If
    End Sub

    ''' <summary>
    ''' Setting nudX.Value raises nudX_ValueChanged. When a step is selected, that handler writes
    ''' the value back into the current point.
    ''' </summary>
    Private Sub nudXdisplay(ByVal intX As Integer)
        If Me.nudX.InvokeRequired Then
            Dim d As New nudXdisplayCallback(AddressOf nudXdisplay)
            Me.Invoke(d, New Object() {intX})
        Else
            nudX.Value = intX
        End If
    End Sub

    Private Sub nudYdisplay(ByVal intY As Integer)
        If Me.nudY.InvokeRequired Then
            Dim d As New nudYdisplayCallback(AddressOf nudYdisplay)
            Me.Invoke(d, New Object() {intY})
        Else
            nudY.Value = intY
        End If
    End Sub

    Private Sub nudStepDisplay(ByVal intStep As Integer)
        If Me.nudStep.InvokeRequired Then
            Dim d As New nudStepDisplaycallback(AddressOf nudStepDisplay)
            Me.Invoke(d, New Object() {intStep})
        Else
            nudStep.Value = intStep
        End If
    End Sub

    Private Sub ComMessage(ByVal msg As String)

        If Me.lblComMessage.InvokeRequired Then
            Dim d As New ComMessageCallback(AddressOf ComMessage)
            Me.Invoke(d, New Object() {msg})
        Else
            lblComMessage.Text = msg
        End If

    End Sub

    ''' <summary>
    ''' Callers pass a percentage, 100 × done \ total.
    ''' </summary>
    Private Sub Progress(ByVal value As Integer)

        If Me.ProgressBar.InvokeRequired Then
            Dim d As New ProgressCallback(AddressOf Progress)
            Me.Invoke(d, New Object() {value})
        Else
            ProgressBar.Value = value
        End If

    End Sub

    Private Sub ClearInfoMessage()

        If Me.lblInfoMessage.InvokeRequired Then
            Dim d As New ClearInfoMessageCallback(AddressOf ClearInfoMessage)
            Me.Invoke(d)
        Else
            lblInfoMessage.Text = ""
        End If

    End Sub

    Private Sub InfoMessage(ByVal msg As String)

        If Me.lblInfoMessage.InvokeRequired Then
            Dim d As New InfoMessageCallback(AddressOf InfoMessage)
            Me.Invoke(d, New Object() {msg})
        Else
            lblInfoMessage.Text = msg
        End If

    End Sub

    Private Sub AppendInfo(ByVal msg As String)

        If Me.lblInfoMessage.InvokeRequired Then
            Dim d As New AppendInfoCallback(AddressOf AppendInfo)
            Me.Invoke(d, New Object() {msg})
        Else
            ' Appends rather than replaces text. This is how the erase wait adds one dot per
            ' second and how " Done." finishes a line.
            lblInfoMessage.Text += msg
        End If

    End Sub

    ''' <summary>
    ''' Setting nudStep.Value raises nudStep_ValueChanged, which reloads g_intX and g_intY from the
    ''' selected point and refreshes the X and Y boxes.
    ''' </summary>
    Private Sub UpdateNudStepValue(ByVal intValue As Integer)

        If Me.nudStep.InvokeRequired Then
            Dim d As New UpdateNudStepValueCallback(AddressOf UpdateNudStepValue)
            Me.Invoke(d, New Object() {intValue})
        Else
            nudStep.Value = intValue
        End If

    End Sub

    ''' <summary>
    ''' When Maximum drops below the current Value, the control pulls Value down to the new maximum,
    ''' which also raises nudStep_ValueChanged.
    ''' </summary>
    Private Sub UpdateNudStepMaximum(ByVal intMaximum As Integer)

        If Me.nudStep.InvokeRequired Then
            Dim d As New UpdateNudStepMaximumCallback(AddressOf UpdateNudStepMaximum)
            Me.Invoke(d, New Object() {intMaximum})
        Else
            nudStep.Maximum = intMaximum
        End If

    End Sub

    Private Sub ClearShapeName()

        If Me.txtbShapeName.InvokeRequired Then
            Dim d As New ClearShapeNameCallback(AddressOf ClearShapeName)
            Me.Invoke(d)
        Else
            txtbShapeName.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Uses AppendText, so a name decoded in several pieces (split at line feeds) builds up in the
    ''' box.
    ''' </summary>
    Private Sub AppendShapeName(ByVal msg As String)

        If Me.txtbShapeName.InvokeRequired Then
            Dim d As New AppendShapeNameCallback(AddressOf AppendShapeName)
            Me.Invoke(d, New Object() {msg})
        Else
            txtbShapeName.AppendText(msg)
        End If

    End Sub

    ' ==== SerialPort1 DataReceived thread ====

    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived

        ' state information
        Static in_data_buff(256) As Integer
        ' Runs on the port's event thread, not the UI thread. The parser state is Static, so a
        ' record split over several DataReceived events resumes where the last event stopped.
        ' These locals shadow the fields of the same names, and the fields get a copy only when a
        ' record is complete.
        Static data_index As Integer = 0
        Static in_load_offset As Integer
        Static in_checksum As Integer
        Static checksum_in As Integer
        Static in_record_type As Integer
        Static in_record_length As Integer
        Static strHexRecord As String = ""
        Static p_current_state As ihexTstates = ihexTstates.SEARCH_HEADER

        Dim intReceive As Integer
        Dim intNibble As Integer

        Try

            ' loop through the serial input buffer
            For i = 1 To SerialPort1.BytesToRead

                ' BytesToRead is read once when the loop starts. Bytes that arrive during the loop
                ' are handled by the next event.
                intReceive = SerialPort1.ReadByte   ' read it one byte at a time

                ' Once a ':' has started a record, every following byte is appended to the record
                ' text, including the checksum digits.
                If (strHexRecord <> "") Then
                    '* build the HEX record
                    strHexRecord += Chr(intReceive)
                End If

                ' parts character by character
                If (intReceive >= Asc("a")) Then
                    ' Converts a hex digit to its value: 'a'..'f' and 'A'..'F' map to 10..15, and
                    ' '0'..'9' map to 0..9. For example, 'C' gives &H43 − &H41 + 10 = 12.
                    intNibble = intReceive - Asc("a") + 10
                ElseIf (intReceive >= Asc("A")) Then
                    intNibble = intReceive - Asc("A") + 10
                Else
                    intNibble = intReceive - Asc("0") + 0
                End If

                Select Case p_current_state

                    Case ihexTstates.SEARCH_HEADER

                        ' Everything before a ':' is ignored, which skips line endings and any
                        ' other bytes between records.
                        If (Asc(":") = intReceive) Then
                            '* start the HEX record
                            strHexRecord = ":"
                            p_current_state = ihexTstates.RECLEN_1
                        End If

                    ' in_checksum also serves as the byte being assembled: the high digit is
                    ' scaled by 16 in a _1 state, and the low digit is added in the matching _0
                    ' state.
                    Case ihexTstates.RECLEN_1
                        '* pars record length
                        in_checksum = 16 * intNibble
                        p_current_state = ihexTstates.RECLEN_0

                    Case ihexTstates.RECLEN_0
                        '* pars record length
                        in_checksum += intNibble
                        ' The length also seeds checksum_in, the running sum that every later byte
                        ' is added to.
                        in_record_length = in_checksum
                        checksum_in = in_checksum
                        p_current_state = ihexTstates.LOAD_OFFSET_3

                    Case ihexTstates.LOAD_OFFSET_3
                        '* pars load offset
                        in_checksum = 16 * intNibble
                        p_current_state = ihexTstates.LOAD_OFFSET_2

                    Case ihexTstates.LOAD_OFFSET_2
                        '* pars load offset
                        in_checksum += intNibble
                        ' The high offset byte is scaled by 256 (c_intPatternDataLength), and the
                        ' low byte is added two states later. For example, the digits "1234" give
                        ' &H12 × 256 + &H34 = &H1234.
                        in_load_offset = c_intPatternDataLength * in_checksum
                        checksum_in += in_checksum
                        p_current_state = ihexTstates.LOAD_OFFSET_1

                    Case ihexTstates.LOAD_OFFSET_1
                        '* pars load offset
                        in_checksum = 16 * intNibble
                        p_current_state = ihexTstates.LOAD_OFFSET_0

                    Case ihexTstates.LOAD_OFFSET_0
                        '* pars load offset
                        in_checksum += intNibble
                        in_load_offset += in_checksum
                        checksum_in += in_checksum
                        p_current_state = ihexTstates.RECTYPE_1

                    Case ihexTstates.RECTYPE_1
                        '* pars record type
                        in_checksum = 16 * intNibble
                        p_current_state = ihexTstates.RECTYPE_0

                    Case ihexTstates.RECTYPE_0
                        '* pars record type
                        in_checksum += intNibble
                        in_record_type = in_checksum
                        checksum_in += in_checksum
                        ' data_index is reset before each record's data. A zero-length record goes
                        ' straight to its checksum.
                        data_index = 0
                        If (0 = in_record_length) Then
                            p_current_state = ihexTstates.CHKSUM_1
                        Else
                            p_current_state = ihexTstates.DATA_1
                        End If

                    Case ihexTstates.DATA_1
                        '* pars data
                        in_checksum = 16 * intNibble
                        p_current_state = ihexTstates.DATA_0

                    Case ihexTstates.DATA_0
                        '* pars data
                        in_checksum += intNibble
                        checksum_in += in_checksum
                        ' Each finished data byte is stored and added to the sum. The record moves
                        ' on to its checksum once in_record_length bytes are in.
                        in_data_buff(data_index) = in_checksum
                        data_index += 1
                        If (data_index = in_record_length) Then
                            p_current_state = ihexTstates.CHKSUM_1
                        Else
                            p_current_state = ihexTstates.DATA_1
                        End If

                    Case ihexTstates.CHKSUM_1
                        '* pars checksum
                        in_checksum = 16 * intNibble
                        p_current_state = ihexTstates.CHKSUM_0

                    Case ihexTstates.CHKSUM_0
                        '* pars checksum
                        in_checksum += intNibble

                        ' Takes the two's complement of the low byte of the sum. For bytes summing
                        ' to &H78 this gives &H88, the value a sender puts in the checksum field.
                        ' in_checksum holds the received checksum, and both values are published.
                        checksum_in = (-checksum_in) And &HFF

                        '* save data
                        Me.checksum_in = checksum_in
                        ' Publishes the parsed record to the fields that worker threads read after
                        ' TxRecord returns. in_HexRecord is set only after every other field, so a
                        ' waiting thread never reads a half-filled record.
                        Me.in_checksum = in_checksum
                        Me.in_record_length = in_record_length
                        Me.in_load_offset = in_load_offset
                        Me.in_record_type = in_record_type
                        ' Copies indices 0 through in_record_length. This fits because both
                        ' buffers have 257 elements and a length is at most 255.
                        For data_index = 0 To in_record_length
                            Me.in_data_buff(data_index) = in_data_buff(data_index)
                        Next
                        '* save HEX record
                        Me.in_strHexRecord = strHexRecord
                        '* a valid HEX record was parsed
                        Me.in_HexRecord = True
                        ' Clearing the record text stops appending until the next ':' starts a new
                        ' record.
                        strHexRecord = ""
                        '* start the search for HEX record
                        p_current_state = ihexTstates.SEARCH_HEADER

                    Case Else
                        p_current_state = ihexTstates.SEARCH_HEADER

                End Select

            Next

        Catch ex As System.Exception
            '* an exception occured while parsing the data
            in_HexRecord = False
        End Try


    End Sub

    ' ==== transmit record on COM port, wait for Hex record full ====

    Private Function TxRecord(ByVal strRecord As String) As Boolean

        ' transmit a HEX record on the COM port then wait for a complete HEX record to be received

        in_HexRecord = False    ' clear HEX record received semaphore

        ' Sends one record and blocks the calling worker thread until SerialPort1_DataReceived
        ' publishes a complete reply, the 10 s timer fires, or shutdown is set. On True the reply
        ' stays in the in_ fields for the caller to check. On False those fields may still hold an
        ' older reply.
        Try
            SerialPort1.Write(strRecord)
        Catch ex As System.Exception
            Return (False)
        End Try

        ' The timeout covers the whole wait for a reply, not the gap between characters, and it
        ' starts only after the write has succeeded.
        coms_timeout = False    ' clear character received timeout semaphore
        COMStimeoutTimer.Enabled = True

        While in_HexRecord = False

            If (shutdown = True) Then               ' check application is closing semaphore
                Return (False)
            End If

            If (coms_timeout = True) Then           ' check character received timeout semaphore
                Return (False)
            End If

            ' Sleep(0) gives up the time slice without a delay, so the loop reacts quickly but
            ' keeps a core busy while it waits.
            Thread.Sleep(0)

        End While

        ' HEX record received
        COMStimeoutTimer.Enabled = False
        ' The flag is cleared again so that the next TxRecord, or the erase wait in
        ' DownloaderTarget, does not take this reply for a new one.
        in_HexRecord = False

        Return (True)           ' OK

    End Function

    ' ==== update Sweeper Software ====

    Private Sub UpdateSweepSoftware_Click(sender As System.Object, e As System.EventArgs) Handles UpdateSweepSoftware.Click

        ' Every launcher checks ThreadsClear, the port and the file on the UI thread, then hands
        ' the work to a new thread. This keeps the form painting while the worker blocks in
        ' TxRecord.
        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        If (ofdDownloadFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        g_strFileName = ofdDownloadFileName.FileName

        If System.IO.File.Exists(g_strFileName) = False Then
            MsgBox("No Download HEX file selected", , "")
            Exit Sub
        End If

        ClearInfoMessage()
        Progress(0)

        ' A new Thread object is created each time, because the earlier one cannot be restarted.
        Downloader = New Threading.Thread(AddressOf Me.DownloaderTarget)
        Downloader.Start()

    End Sub

    ''' <summary>
    ''' Firmware update. First it asks the device for its product string and requires an exact
    ''' match. Then it reads the selected file twice. The first pass checks that there is one
    ''' product header and that it comes before any data record, notes up to three memory type
    ''' records, and counts each memory's data records. The second pass sends every line as it
    ''' stands. Each memory type record is followed by a write-open record and a wait for any erase,
    ''' and progress is shown per memory.
    ''' </summary>
    Private Sub DownloaderTarget()

        Dim bEraseMem As Boolean

        Dim nextMemoryIndex As Integer = 0
        ' Indexes 1..3 hold per-memory values, and index 0 is not used. memoryIndex holds the
        ' memory code. recordIndex holds the number of data records seen before that memory's type
        ' record. headerIndex holds the number seen when the next memory or the end record begins.
        Dim memoryIndex(3) As Integer
        Dim recordIndex(3) As Integer   ' start index of memory
        Dim headerIndex(3) As Integer   ' end index of headers

        For intIdx = 1 To 3
            memoryIndex(intIdx) = 0
            recordIndex(intIdx) = 0
            headerIndex(intIdx) = 0
        Next

        Dim strLine As String
        Dim strProduct As String
        Dim strHeader As String
        Dim recordCount As Integer
        Dim idx As Integer
        Dim recordsToLoad As Integer
        Dim recordsLoaded As Integer

        ' guarantee uploadShape is not waiting for ACK
        Try

            ' This write also shows that the port is still usable before any record is sent.
            SerialPort1.Write(Chr(&H3) & Chr(&H3))

        Catch ex As System.Exception

            InfoMessage("Aborted - COM port timeout.")
            GoTo ERROR1

        End Try

        ' A product query is a record with no data. The reply must be ACK, and its data bytes are
        ' the device's product string.
        out_record_length = 0
        out_load_offset = 0
        out_record_type = recTypes.REC_PRODUCT      ' read product string record
        strLine = BuildOutstring()

        '* transmit the product strings (query)
        If (False = TxRecord(strLine)) Then
            Exit Sub
        End If

        '* check for error codes
        If (in_record_type <> recTypes.ACK) Then
            InfoMessage("Aborted - Illegal record type.")
            Exit Sub
        End If

        strProduct = ""
        strHeader = ""

        ' The reply's data bytes are character codes. They are joined into the device's product
        ' string, which must match c_strProductProSweep exactly.
        For idx = 0 To in_record_length - 1
            ' obtain the product string
            strHeader += Chr(in_data_buff(idx))
        Next

        ' validate the product string
        If (strHeader <> c_strProductProSweep) Then
            InfoMessage("Aborted - Target is not Programmable Sweep.")
            Exit Sub
        End If

        recordCount = 0             ' first record to be loaded

        ' open the BFR file for reading
        g_fileReader = New System.IO.StreamReader(g_strFileName)

        ' First pass. Only positions 8–9 of each line are examined, the record type after ':', the
        ' length and the offset. The exceptions are product header and memory type records, whose
        ' data is also read.
        While (1)

            ' read a HEX record
            strLine = g_fileReader.ReadLine()
            If (strLine Is Nothing = True) Then
                ' an EOF was incountered
                '* close the file
                g_fileReader.Close()
                g_fileReader.Dispose()
                If (nextMemoryIndex = 0) Then
                    ' product header not detected
                    InfoMessage("Aborted - No target memory specified.")
                    Exit Sub
                End If
                '* OK back tp bussiness
                Exit While
            End If

            ' check for a blank line
            If strLine.Length() = 0 Then
                Continue While
            End If

            ' IF 00 then count product header record else 01 record
            ' examine record
            If (Mid(strLine, 8, 2) = "00") Then
                ' recordCount counts the data records read so far. Its value when each memory type
                ' record or end record is read marks that memory's range.
                recordCount += 1
            End If

            ' The product header must be the only one and must come before any data record.
            ' BuildDataHexRecord throws on text it cannot parse, and that is reported as an
            ' invalid header.
            If (Mid(strLine, 8, 2) = "BF") Then
                ' product header record
                If (strProduct <> "") Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - More than one product header specified.")
                    Exit Sub
                End If

                Try

                    ' retrieve the product string in hex restord (HEADER)
                    BuildDataHexRecord(strLine)

                    For idx = 0 To out_record_length - 1
                        ' obtain the product string
                        strProduct += Chr(out_data_buff(idx))
                    Next

                    If (recordCount <> 0) Then
                        'product header record should be first record
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        InfoMessage("Aborted - Product header not first record.")
                        Exit Sub
                    End If
                Catch ex As System.Exception

                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid product header.")
                    MsgBox(strLine)
                    Exit Sub

                End Try
            End If

            ' Each memory type record starts a new target memory, and the two hex digits after the
            ' type field are its memory code.
            If (Mid(strLine, 8, 2) = "80") Then
                ' MEMTYPE record

                '* count number of memories in file
                nextMemoryIndex += 1

                If (nextMemoryIndex > 3) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - More than three target memories specified.")
                    Exit Sub
                End If

                Try
                    '* remember target memory
                    memoryIndex(nextMemoryIndex) = Convert.ToInt32(Mid(strLine, 10, 2), 16)
                Catch ex As System.Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid target memory specifier.")
                    Exit Sub
                End Try

                If (memoryIndex(nextMemoryIndex) >= memTypes.MEM_TOOMANY) Then
                    'invalid memory
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Invalid target memory specified.")
                    Exit Sub
                End If

                ' Example: 10 data records for memory 1, then a memory type record, then 5 more
                ' data records before the end record. This gives recordIndex 0 and 10 and
                ' headerIndex 10 and 15, so memory 1 loads 10 records and memory 2 loads 5.
                recordIndex(nextMemoryIndex) = recordCount

                If (nextMemoryIndex > 1) Then
                    '* upon begining of the next memory
                    '* end of previous segment
                    headerIndex(nextMemoryIndex - 1) = recordCount
                End If

            End If

            ' The end record closes the range of the current memory.
            If (Mid(strLine, 8, 2) = "01") Then
                '* EOF upon encountering first end marker
                headerIndex(nextMemoryIndex) = recordCount
            End If

            If shutdown = True Then             ' check semaphore for command to shutdown
                g_fileReader.Close()
                g_fileReader.Dispose()
                Exit Sub
            End If

        End While                               ' end of reading and parsing BFR file

        ' download objects to targets

        nextMemoryIndex = 0                     ' current number of targets detected
        ' Second pass. The file is reopened and read from the start, and nextMemoryIndex counts
        ' memory type records again so it can pick up the counts stored by the first pass.
        recordsToLoad = 0
        recordsLoaded = 0

        g_fileReader = New System.IO.StreamReader(g_strFileName)

        While (1)
            ' load file targets
            strLine = g_fileReader.ReadLine()

            If (strLine Is Nothing = True) Then
                ' check to see if the current header index is valid
                g_fileReader.Close()
                g_fileReader.Dispose()
                InfoMessage("")
                InfoMessage("WARNING - No end record encountered.")
                Exit Sub
            End If

            If strLine.Length() = 0 Then        ' skip empty lines
                Continue While
            End If

            ' The end record is sent like any other line. An ACK to it means the whole file was
            ' accepted and the update is finished.
            If (Mid(strLine, 8, 2) = "01") Then
                ' EOF record
                If (False = TxRecord(strLine)) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ERROR1
                End If

                If (in_record_type <> recTypes.ACK) Then
                    ' check for errors
                    Exit While
                End If

                g_fileReader.Close()
                g_fileReader.Dispose()
                InfoMessage("")
                InfoMessage("Complete.")
                Exit Sub

            End If

            ' A product header line is compared with the device string read earlier. When they
            ' match, the line falls through to the Else branch below and is sent to the device
            ' like an ordinary record.
            If (Mid(strLine, 8, 2) = "BF") Then
                ' Product header record
                '* skip the first load file target header
                If (strHeader <> strProduct) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - Product headers not compatible.")
                    Exit Sub
                End If
            End If

            ' A memory type record opens a new target. The record itself is sent first, then a
            ' write-open record, and the code waits for the device to be ready.
            If (Mid(strLine, 8, 2) = "80") Then

                nextMemoryIndex += 1                        ' count the target load files
                InfoMessage("")                             ' terminate the waiting '.'

                Select Case memoryIndex(nextMemoryIndex)    ' determine the type of memory being erased
                    Case memTypes.MEM_STM_CODE_FLASH : InfoMessage("Application code FLASH.")
                    Case memTypes.MEM_STM_BMP_FLASH : InfoMessage("LCD bitmap data FLASH.")
                    Case memTypes.MEM_EEPROM : InfoMessage("Pattern/Shape data EEPROM.")
                End Select

                Thread.Sleep(1000)

                ' Progress for this memory runs from 0 to 100 over its own data records only.
                recordsToLoad = headerIndex(nextMemoryIndex) - recordIndex(nextMemoryIndex)
                recordsLoaded = 0
                Progress(0)

                ' erase the target flash or EEPROM memory upon reception of the first target header
                If (False = TxRecord(strLine)) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ERROR1
                End If

                If (in_record_type <> recTypes.ACK) Then
                    ' check for errors
                    Exit While
                End If

                ' Flash targets are erased before writing and show progress dots while the erase
                ' runs. EEPROM is written without an erase.
                Select Case memoryIndex(nextMemoryIndex)
                    Case memTypes.MEM_STM_CODE_FLASH
                        InfoMessage("Erasing .")
                        Thread.Sleep(1000)
                        bEraseMem = True
                    Case memTypes.MEM_STM_BMP_FLASH
                        InfoMessage("Erasing .")
                        Thread.Sleep(1000)
                        bEraseMem = True
                    Case memTypes.MEM_EEPROM
                        bEraseMem = False
                End Select

                ' select the erase or no-erase write open record
                If (bEraseMem) Then
                    strLine = ":01000081FF7F"
                Else
                    strLine = ":01000081007E"
                End If

                ' wait here for device Erase to be complete
                Try
                    ' The write-open record is written directly, not through TxRecord, because the
                    ' loop below must accept several replies to it. The two fixed strings above
                    ' differ only in the erase setting.
                    SerialPort1.Write(strLine)
                Catch ex As System.Exception
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    InfoMessage("Aborted - COM port timeout.")
                    GoTo ERROR1
                End Try

                ' Both timers start together. The dot timer paces the progress dots, and the 10 s
                ' timer limits the wait for each reply.
                dot_timeout = False
                DotTimer.Enabled = True
                coms_timeout = False
                COMStimeoutTimer.Enabled = True

                ' Each ACK_NULL reply is taken to mean the device is still busy and restarts the
                ' 10 s timeout. Any other reply type ends the wait and is checked after the loop.
                ' Only 10 s without a reply, or shutdown, aborts the wait.
                While 1

                    If (bEraseMem) Then
                        If (dot_timeout = True) Then
                            AppendInfo(".")
                            dot_timeout = False
                            DotTimer.Enabled = True
                        End If
                    End If

                    If (in_HexRecord = True) Then
                        If (in_record_type <> recTypes.ACK_NULL) Then
                            Exit While
                        End If
                        in_HexRecord = False        ' clear HEX record received semaphore
                        ' Disabling the timer, clearing the flag and enabling it again restarts
                        ' the 10 s count from this reply.
                        COMStimeoutTimer.Enabled = False
                        coms_timeout = False
                        COMStimeoutTimer.Enabled = True
                    End If

                    ' check for timeout
                    If (coms_timeout = True) Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        InfoMessage("Aborted - COM port timeout.")
                        GoTo ERROR1
                    End If

                    ' check for shutdown
                    If (shutdown = True) Then
                        g_fileReader.Close()
                        g_fileReader.Dispose()
                        Exit Sub
                    End If

                    Thread.Sleep(0)

                End While

                ' The flag is cleared after the loop, because the reply that ended the wait left
                ' it set.
                in_HexRecord = False            ' clear HEX record received semaphore

                If (in_record_type <> recTypes.ACK) Then
                    Exit While                  ' check for errors
                End If
                If (bEraseMem) Then
                    AppendInfo(" Done.")
                    Thread.Sleep(1000)
                End If
                InfoMessage("Downloading ...")
                Thread.Sleep(1000)

            Else

                ' Load memory targets

                If (False = TxRecord(strLine)) Then
                    g_fileReader.Close()
                    g_fileReader.Dispose()
                    GoTo ERROR1
                End If

                ' Every line sent unchanged must be answered with ACK before the next line is
                ' read. Any other reply leaves the loop and is reported by its error code.
                If (in_record_type <> recTypes.ACK) Then
                    Exit While                  ' check for errors
                End If

                If (Mid(strLine, 8, 2) = "00") Then
                    ' Data record
                    recordsLoaded += 1
                    ' Example: with 200 data records for this memory, the 50th record shows 100 ×
                    ' 50 \ 200 = 25 %.
                    Progress((100 * recordsLoaded) \ recordsToLoad)
                    If (recordsLoaded = recordsToLoad) Then
                        AppendInfo(" Done.")
                        System.Threading.Thread.Sleep(1000)
                    End If
                End If

            End If

            If shutdown = True Then                 ' check for abort
                g_fileReader.Close()
                g_fileReader.Dispose()
                Exit Sub
            End If

        End While

        ' report unrecoverable error code
        InfoMessage("Aborted - error code = " & in_record_type.ToString)
        g_fileReader.Close()
        g_fileReader.Dispose()
        Exit Sub

' Reached by GoTo when a port write or a reply wait fails. The port is reported lost so the user
' can reconnect.
ERROR1: ' check if COM port is connected while Program is running.
        ComMessage(SerialPort1.PortName & " lost, not ready.")

    End Sub

    ' ==== full restore ====

    Private Sub FullRestoreToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles FullRestoreToolStripMenuItem.Click

        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        If (ofdBackupFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        g_strFileName = ofdBackupFileName.FileName

        If System.IO.File.Exists(g_strFileName) = False Then
            MsgBox("No restore HEX file selected", , "")
            Exit Sub
        End If

        ClearInfoMessage()
        Progress(0)

        RestoreFull = New Threading.Thread(AddressOf Me.RestoreFullTarget)
        RestoreFull.Start()

    End Sub

    ''' <summary>
    ''' Rebuilds the device EEPROM from a backup file. The regions to be written are set to 255 and
    ''' the file is loaded into g_eeprom. Then five blocks are sent as aligned data records inside
    ''' one memory type / end record session: system data, pattern names, pattern data, shape names
    ''' and shape data. Because the blocks come from g_eeprom, any part the file lacks is sent as
    ''' 255.
    ''' </summary>
    Private Sub RestoreFullTarget()

        Dim strLine As String
        Dim strErrMsg As String

        ' &HC to &H7F is exactly the system block (&HC + &H74 − 1 = &H7F).
        For i = c_intSystemDataAddress To &H7F
            g_eeprom(i) = 255
        Next

        For i = c_intPatternsDataAddress To c_intPatternsDataAddress + c_intPatternsDataLength - 1
            g_eeprom(i) = 255
        Next

        For i = c_intPatternsNameAddress To c_intPatternsNameAddress + c_intPatternsNameLength - 1
            g_eeprom(i) = 255
        Next

        For i = c_intShapesDataAddress To &H1FFFF
            g_eeprom(i) = 255
        Next

        For i = c_intShapesNameAddress To c_intShapesNameAddress + c_intShapesNameLength - 1
            g_eeprom(i) = 255
        Next

        ' The loader returns "" both on success and when shutdown stopped it, so shutdown is
        ' checked separately below.
        strErrMsg = LoadEEPROMfromHEXfile()

        If (strErrMsg <> "") Then
            InfoMessage("Aborted - " & strErrMsg)
            Exit Sub
        End If

        If shutdown = True Then
            Exit Sub
        End If

        InfoMessage("Downloading ...")

        ' guarantee uploadShape is not waiting for ACK
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As System.Exception
            InfoMessage("Aborted - COM port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        ' Opens the device session. Every record after this one must be answered with ACK.
        strLine = c_strMemTypeRecord                    ' write to EEPROM records

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        ' One progress unit per record. The system block takes (116 + 15) \ 16 = 8 records (one of
        ' 4 bytes, then seven of 16). The other four blocks are 16-byte aligned, so the total is 8
        ' + 81920 \ 16 = 5128.
        g_intLineCount = (c_intSystemDataLength + 15) \ 16     ' setup progress
        g_intLineCount += (c_intPatternsDataLength + c_intPatternsNameLength + c_intShapesDataLength + c_intShapesNameLength) \ 16
        g_intLineCounter = 0
        g_intStartAddrs = c_intSystemDataAddress
        g_intBlockSize = c_intSystemDataLength

        ' These four blocks lie below &H10000 and are sent before any extended segment record, so
        ' their load offsets equal their addresses.
        If (False = DownloadEEPROM()) Then Exit Sub
        g_intStartAddrs = c_intPatternsNameAddress
        g_intBlockSize = c_intPatternsNameLength
        If (False = DownloadEEPROM()) Then Exit Sub
        g_intStartAddrs = c_intPatternsDataAddress
        g_intBlockSize = c_intPatternsDataLength
        If (False = DownloadEEPROM()) Then Exit Sub
        g_intStartAddrs = c_intShapesNameAddress
        g_intBlockSize = c_intShapesNameLength
        If (False = DownloadEEPROM()) Then Exit Sub

        ' write A as USBA
        g_intStartAddrs = c_intShapesDataAddress
        g_intBlockSize = c_intShapesDataLength
        ' compute upper segment address
        g_intAddrsUSBA = g_intStartAddrs \ &H10000
        g_intAddrsUSBA = g_intAddrsUSBA * &H1000
        out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
        out_data_buff(1) = g_intAddrsUSBA And &HFF
        out_record_length = 2
        out_load_offset = 0
        out_record_type = recTypes.REC_EXTD_SEG_ADDRS
        strLine = BuildOutstring()

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        ' DownloadEEPROM takes each offset And &HFFFF, so shape data offsets run from 0 to &HFFFF
        ' after the segment record.
        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        ' terminate feedback dots
        AppendInfo(" Done.")

        strLine = c_strEndRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        InfoMessage("Full restore complete.")

    End Sub

    ' ==== restore pattern ====

    Private Sub RestorePatternOk_Click(sender As System.Object, e As System.EventArgs) Handles RestorePatternOk.Click

        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        If (ofdBackupFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        g_strFileName = ofdBackupFileName.FileName

        If System.IO.File.Exists(g_strFileName) = False Then
            MsgBox("No restore HEX file selected", , "")
            Exit Sub
        End If

        ' Index 0 of this list is ALL, so SelectedIndex − 1 gives −1 for all patterns or else the
        ' zero-based slot.
        g_intRestoreSlot = cbbRestorePattern.SelectedIndex - 1

        ClearInfoMessage()
        Progress(0)

        RestorePatterns = New Threading.Thread(AddressOf Me.RestorePatternsTarget)
        RestorePatterns.Start()

    End Sub

    ''' <summary>
    ''' Restores pattern names and data from a backup file, for every slot or for the one in
    ''' g_intRestoreSlot. Only the pattern regions are blanked before the load, and only pattern
    ''' addresses are sent to the device.
    ''' </summary>
    Private Sub RestorePatternsTarget()

        Dim strLine As String
        Dim strErrMsg As String

        For i = c_intPatternsDataAddress To c_intPatternsDataAddress + c_intPatternsDataLength - 1
            g_eeprom(i) = 255
        Next

        For i = c_intPatternsNameAddress To c_intPatternsNameAddress + c_intPatternsNameLength - 1
            g_eeprom(i) = 255
        Next

        strErrMsg = LoadEEPROMfromHEXfile()

        If (strErrMsg <> "") Then
            InfoMessage("Aborted - " & strErrMsg)
            Exit Sub
        End If

        If shutdown = True Then
            Exit Sub
        End If

        InfoMessage("Downloading ...")

        ' guarantee uploadShape is not waiting for ACK
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As System.Exception
            InfoMessage("Aborted - COM port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        strLine = c_strMemTypeRecord                    ' write to EEPROM records

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        ' All slots: (4096 + 8192) \ 16 = 768 records. One slot: (128 + 256) \ 16 = 24 records;
        ' for example, slot 2 has its name at &H9100 and its data at &H4200.
        If g_intRestoreSlot < 0 Then   ' restore all pattern names
            g_intLineCount = (c_intPatternsNameLength + c_intPatternsDataLength) \ 16
            g_intStartAddrs = c_intPatternsNameAddress
            g_intBlockSize = c_intPatternsNameLength
        Else    ' restore one pattern name
            g_intLineCount = (c_intPatternNameLength + c_intPatternDataLength) \ 16
            g_intStartAddrs = c_intPatternsNameAddress + c_intPatternNameLength * g_intRestoreSlot
            g_intBlockSize = c_intPatternNameLength
        End If


        g_intLineCounter = 0

        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        If g_intRestoreSlot < 0 Then   ' restore all pattern data
            g_intStartAddrs = c_intPatternsDataAddress
            g_intBlockSize = c_intPatternsDataLength
        Else    ' restore one pattern's data
            g_intStartAddrs = c_intPatternsDataAddress + c_intPatternDataLength * g_intRestoreSlot
            g_intBlockSize = c_intPatternDataLength
        End If

        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        ' terminate feedback dots
        AppendInfo(" Done.")

        strLine = c_strEndRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        If g_intRestoreSlot < 0 Then
            InfoMessage("Patterns restore complete.")
        Else
            InfoMessage("Pattern restore complete.")
        End If

    End Sub

    ' ==== restore shapes ====

    Private Sub RestoreShapeOk_Click(sender As System.Object, e As System.EventArgs) Handles RestoreShapeOk.Click

        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        If (ofdBackupFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        g_strFileName = ofdBackupFileName.FileName

        If System.IO.File.Exists(g_strFileName) = False Then
            MsgBox("No restore HEX file selected", , "")
            Exit Sub
        End If

        g_intRestoreSlot = cbbRestoreShape.SelectedIndex - 1

        ClearInfoMessage()
        Progress(0)

        RestoreShapes = New Threading.Thread(AddressOf Me.RestoreShapesTarget)
        RestoreShapes.Start()


    End Sub

    ''' <summary>
    ''' Restores shape names and points from a backup file, for all slots or for one. The whole
    ''' shape region is blanked and reloaded from the file even when only one slot is sent.
    ''' </summary>
    Private Sub RestoreShapesTarget()

        Dim strLine As String
        Dim strErrMsg As String

        For i = c_intShapesDataAddress To &H1FFFF
            g_eeprom(i) = 255
        Next

        For i = c_intShapesNameAddress To c_intShapesNameAddress + c_intShapesNameLength - 1
            g_eeprom(i) = 255
        Next

        strErrMsg = LoadEEPROMfromHEXfile()

        If (strErrMsg <> "") Then
            InfoMessage("Aborted - " & strErrMsg)
            Exit Sub
        End If

        If shutdown = True Then
            Exit Sub
        End If

        InfoMessage("Downloading ...")

        ' guarantee uploadShape is not waiting for ACK
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As System.Exception
            InfoMessage("Aborted - COM port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        strLine = c_strMemTypeRecord                    ' write to EEPROM records

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        ' All slots: (4096 + 65536) \ 16 = 4352 records. One slot: (128 + 2048) \ 16 = 136
        ' records; for example, slot 3 has its name at &H8000 + 3 × 128 = &H8180 and its data at
        ' &H10000 + 3 × 2048 = &H11800.
        If g_intRestoreSlot < 0 Then   ' restore all shape names
            g_intLineCount = (c_intShapesNameLength + c_intShapesDataLength) \ 16
            g_intStartAddrs = c_intShapesNameAddress
            g_intBlockSize = c_intShapesNameLength
        Else    ' restore one shape name
            g_intLineCount = (c_intShapeNameLength + c_intShapeDataLength) \ 16
            g_intStartAddrs = c_intShapesNameAddress + c_intShapeNameLength * g_intRestoreSlot
            g_intBlockSize = c_intShapeNameLength
        End If


        g_intLineCounter = 0

        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        If g_intRestoreSlot < 0 Then   ' restore all shape poins
            g_intStartAddrs = c_intShapesDataAddress
            g_intBlockSize = c_intShapesDataLength
        Else    ' restore one shape's points
            g_intStartAddrs = c_intShapesDataAddress + c_intShapeDataLength * g_intRestoreSlot
            g_intBlockSize = c_intShapeDataLength
        End If

        ' write A as USBA
        g_intAddrsUSBA = g_intStartAddrs \ &H10000
        ' Every shape data slot lies at &H10000 or above, so this always gives &H1000, and the
        ' segment record is needed even for a single slot.
        g_intAddrsUSBA = g_intAddrsUSBA * &H1000
        out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
        out_data_buff(1) = g_intAddrsUSBA And &HFF
        out_record_length = 2
        out_load_offset = 0
        out_record_type = recTypes.REC_EXTD_SEG_ADDRS
        strLine = BuildOutstring()

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        ' terminate feedback dots
        AppendInfo(" Done.")

        strLine = c_strEndRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        If g_intRestoreSlot < 0 Then
            InfoMessage("Shapes restore complete.")
        Else
            InfoMessage("Shape restore complete.")
        End If

    End Sub

    ' ==== backup ====

    Private Sub FullBackupToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles FullBackupToolStripMenuItem.Click

        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        If (sfdBackupFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        ' There is no existence check here, because the save dialog picked a file to create or
        ' overwrite.
        g_strFileName = sfdBackupFileName.FileName

        ClearInfoMessage()
        Progress(0)

        Backup = New Threading.Thread(AddressOf Me.BackupTarget)
        Backup.Start()

    End Sub

    ''' <summary>
    ''' Reads the same five blocks that a full restore writes, in the same order, and saves each
    ''' reply record to the chosen file exactly as received. The memory type, extended segment and
    ''' end records are written to the file before each is sent to the device. The result is a file
    ''' LoadEEPROMfromHEXfile can read back, and g_eeprom is filled along the way.
    ''' </summary>
    Private Sub BackupTarget()

        ' get EEPROM positions

        Dim strRecord As String

        InfoMessage("Uploading ...")

        ' guarantee uploadShape is not waiting for ACK
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As Exception
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        Try
            ' False as the second argument overwrites an existing file rather than appending to
            ' it.
            g_fileWriter = New StreamWriter(g_strFileName, False)
        Catch ex As System.Exception
            InfoMessage("File open exception.")
            Exit Sub
        End Try

        strRecord = c_strMemTypeRecord

        Try
            g_fileWriter.WriteLine(strRecord)
        Catch ex As System.Exception
            InfoMessage("File write exception.")
            GoTo ERROR1
        End Try

        If (SendStrLine(strRecord) = False) Then
            GoTo ERROR1
        End If

        ' Same 5128-record total as the full restore.
        g_intLineCount = (c_intSystemDataLength + 15) \ 16         ' setup progress
        g_intLineCount += (c_intPatternsNameLength + c_intPatternsDataLength + c_intShapesNameLength + c_intShapesDataLength) \ 16
        g_intLineCounter = 0
        g_intStartAddrs = c_intSystemDataAddress
        g_intBlockSize = c_intSystemDataLength

        If (False = UploadEEPROMdisk()) Then GoTo ERROR1
        g_intStartAddrs = c_intPatternsNameAddress
        g_intBlockSize = c_intPatternsNameLength
        If (False = UploadEEPROMdisk()) Then GoTo ERROR1
        g_intStartAddrs = c_intPatternsDataAddress
        g_intBlockSize = c_intPatternsDataLength
        If (False = UploadEEPROMdisk()) Then GoTo ERROR1
        g_intStartAddrs = c_intShapesNameAddress
        g_intBlockSize = c_intShapesNameLength
        If (False = UploadEEPROMdisk()) Then GoTo ERROR1

        ' write A as USBA
        g_intStartAddrs = c_intShapesDataAddress
        g_intBlockSize = c_intShapesDataLength
        g_intAddrsUSBA = g_intStartAddrs \ &H10000
        g_intAddrsUSBA = g_intAddrsUSBA * &H1000
        out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
        out_data_buff(1) = g_intAddrsUSBA And &HFF
        out_record_length = 2
        out_load_offset = 0
        out_record_type = recTypes.REC_EXTD_SEG_ADDRS
        strRecord = BuildOutstring()

        Try
            g_fileWriter.WriteLine(strRecord)
        Catch ex As System.Exception
            InfoMessage("File write exception.")
            GoTo ERROR1
        End Try

        If (SendStrLine(strRecord) = False) Then
            GoTo ERROR1
        End If

        If (False = UploadEEPROMdisk()) Then GoTo ERROR1

        ' terminate feedback dots
        AppendInfo(" Done.")

        strRecord = c_strEndRecord

        Try
            g_fileWriter.WriteLine(strRecord)
        Catch ex As System.Exception
            InfoMessage("File write exception.")
            GoTo ERROR1
        End Try

        If (SendStrLine(strRecord) = False) Then
            GoTo ERROR1
        End If

        InfoMessage("Full backup complete.")

' Every path after the file was opened ends here, so the writer is closed and the file flushed
' even when the port fails partway.
ERROR1:
        Try
            g_fileWriter.Close()
            g_fileWriter.Dispose()
        Catch ex As System.Exception
            InfoMessage("File close exception.")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the name text box into a 128-byte name slot. The slot is first filled with 255 as the
    ''' end marker, then gets one byte per character from Asc, cut at 128 characters. Line breaks
    ''' stay in as their character bytes, and the name readers split at byte 10. Because it reads
    ''' the text box, it must run on the UI thread.
    ''' </summary>
    Private Sub CopyShapeNameToEEPROM(ByVal intAddress As Integer)
        ' sets up the EEPROM shape name from the text box

        Dim strName As String
        Dim intCharacter As Integer
        Dim index As Integer

        For i = intAddress To intAddress + c_intShapeNameLength - 1
            g_eeprom(i) = 255
        Next

        index = intAddress
        strName = txtbShapeName.Text

        For i = 1 To strName.Length
            intCharacter = Asc(Mid(strName, i, 1))
            If (index < intAddress + c_intShapeNameLength) Then
                g_eeprom(index) = intCharacter
                index += 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Lays out the edited shape as one 2048-byte slot. The slot starts with four big-endian 16-bit
    ''' words: the point count, the mode (0 velocity, 1 dwell) and two zero words. X,Y word pairs
    ''' follow. 360 points use 8 + 360 × 4 = 1448 bytes, and the rest of the slot stays 255.
    ''' </summary>
    Private Sub CopyPointDataToEEPROM(ByVal intAddress As Integer)
        ' sets up the EEPROM shape point information

        Dim index As Integer
        Dim i As Integer

        For i = intAddress To intAddress + c_intShapeDataLength - 1
            g_eeprom(i) = 255
        Next

        index = intAddress
        PutEEPROMsignedWord16(index + 0, g_intPointsMax)
        PutEEPROMsignedWord16(index + 2, intVelocityDwell())
        ' zeroing the next set of 2 bytes means that Palm Pilot
        ' software has not been to the shape yet
        PutEEPROMsignedWord16(index + 4, 0)
        PutEEPROMsignedWord16(index + 6, 0)
        index += 8

        ' Point i sits at offset 8 + 4i, X first and then Y.
        For i = 0 To g_intPointsMax - 1
            PutEEPROMsignedWord16(index + 0, g_intPointsX(i))
            PutEEPROMsignedWord16(index + 2, g_intPointsY(i))
            index += 4
        Next

    End Sub

    ''' <summary>
    ''' Maps the two radio buttons to the mode word: 0 when RBvelocity is checked and 1 when RBdwell
    ''' is checked. If both or neither is checked, it shows a message and ends the application with
    ''' End.
    ''' </summary>
    Private Function intVelocityDwell() As Integer

        Dim index As Integer

        If RBvelocity.Checked And RBdwell.Checked Then
            MsgBox("Invalid Radio Buttons - both on", , "")
            End
        End If

        If Not RBvelocity.Checked And Not RBdwell.Checked Then
            MsgBox("Invalid Radio Buttons - both off", , "")
            End
        End If

        If RBvelocity.Checked Then
            index = 0
        ElseIf RBdwell.Checked Then
            index = 1
        Else
        End If

        Return (index)

    End Function

    ''' <summary>
    ''' Stores a signed 16-bit value big-endian at an even address. An out-of-range address or value
    ''' shows a message and ends the application. Negative values are stored in two's complement:
    ''' −34 + 65536 = 65502 = &amp;HFFDE, so the bytes are &amp;HFF then &amp;HDE.
    ''' </summary>
    Private Sub PutEEPROMsignedWord16(ByVal intAddrs As Integer, ByVal intData16 As Integer)
        ' This code provides a 16 bit signed data access to EEPROM

        If (intAddrs < 0 Or intAddrs > (c_intEEPROMsize - 2)) Then
            MsgBox("Invalid PutEEPROMword16 address", , "")
            End
        End If

        If (intAddrs And 1) = 1 Then
            MsgBox("Invalid PutEEPROMword16 address", , "")
            End
        End If

        If (intData16 < -32768 Or intData16 > 32767) Then
            MsgBox("Invalid PutEEPROMword16 data", , "")
            End
        End If

        If (intData16 < 0) Then
            intData16 = intData16 + 65536
        End If

        g_eeprom(intAddrs + 0) = (intData16 >> 8) And &HFF
        g_eeprom(intAddrs + 1) = (intData16 >> 0) And &HFF

    End Sub

    ''' <summary>
    ''' Reads a big-endian word back and restores its sign. Masking with &amp;H1FFFE clears bit 0
    ''' and keeps the address inside the image. Bytes &amp;HFF,&amp;HFF give 65535 − 65536 = −1,
    ''' which is how a blank count word reads, and the shape loaders treat −1 as no points.
    ''' </summary>
    Public Function GetEEPROMsignedWord16(ByVal intAddrs As Integer) As Integer
        ' This code provides a 16 bit data signed access to EEPROM
        Dim uValue As Integer

        intAddrs = intAddrs And (c_intEEPROMsize - 2)
        uValue = 0
        uValue += g_eeprom(intAddrs + 0) << 8
        uValue += g_eeprom(intAddrs + 1) << 0

        If uValue <= 32767 Then
            Return (uValue)
        Else
            Return (uValue - 65536)
        End If

    End Function

    ''' <summary>
    ''' Writes a block to g_fileWriter as data records without touching the port.
    ''' </summary>
    Public Function SaveEEPROM(ByVal intStartAddress As Integer, ByVal intBlockSize As Integer) As Boolean

        ' saves a marked block of EEPROM groomed for backup/restore

        Dim intAddress As Integer
        Dim intIndex As Integer
        Dim strHexRecord As String

        ' Each record stays inside one 16-byte line: its length is 16 − (address And &HF), so a
        ' block starting at &HC gets a 4-byte record and then 16-byte ones. The loop runs at least
        ' once, so even a zero size writes one record.
        intAddress = intStartAddress

        Do
            ' note: some intRecord Lengths are less than 16 bytes

            out_record_length = 16 - (intAddress And &HF)
            ' Only the low 16 bits of the address go into the record. A caller saving at &H10000
            ' or above must write an extended segment record to the file first.
            out_load_offset = intAddress And &HFFFF
            out_record_type = recTypes.REC_DATA

            For intIndex = 0 To out_record_length - 1
                out_data_buff(intIndex) = g_eeprom(intAddress + intIndex)
            Next

            strHexRecord = BuildOutstring()

            Try
                g_fileWriter.WriteLine(strHexRecord)
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                Return (False)
            End Try

            intAddress += out_record_length
            If shutdown = True Then
                Return (False)
            End If

        Loop While (intAddress < intStartAddress + intBlockSize)

        Return (True)

    End Function

    ''' <summary>
    ''' Sends addresses g_intStartAddrs through g_intStartAddrs + g_intBlockSize − 1 from g_eeprom
    ''' as data records, waiting for an ACK to each before sending the next. It adds one to the
    ''' shared progress counter per record, so g_intLineCount must be set before the first call of a
    ''' session. It returns False on a failed send or on shutdown, and SendStrLine has already
    ''' reported the failure.
    ''' </summary>
    Public Function DownloadEEPROM() As Boolean

        ' downloads a marked block of EEPROM groomed for backup/restore

        Dim intAddress As Integer
        Dim intIndex As Integer
        Dim strHexRecord As String

        intAddress = g_intStartAddrs    ' inherited

        Do

            ' note: some records will be less than 16 bytes

            out_record_length = 16 - (intAddress And &HF)
            out_load_offset = intAddress And &HFFFF
            out_record_type = recTypes.REC_DATA

            For intIndex = 0 To out_record_length - 1
                out_data_buff(intIndex) = g_eeprom(intAddress + intIndex)
            Next

            strHexRecord = BuildOutstring()

            If (False = SendStrLine(strHexRecord)) Then
                Return (False)
            End If

            g_intLineCounter += 1
            Progress((100 * g_intLineCounter) \ g_intLineCount)

            intAddress += out_record_length

            If (shutdown = True) Then
                Return (False)
            End If

        Loop While (intAddress < g_intStartAddrs + g_intBlockSize)

        Return (True)

    End Function

    ''' <summary>
    ''' Reads a block from the device into g_eeprom. Each request is a one-byte REC_READ record
    ''' whose data is the byte count up to the next 16-byte boundary and whose offset is the low 16
    ''' bits of the address. The reply must be a data record, and its first out_data_buff(0) bytes
    ''' are stored at that address.
    ''' </summary>
    Public Function UploadEEPROM() As Boolean

        ' uploads a marked block of EEPROM groomed for backup/restore

        Dim intAddress As Integer
        Dim index As Integer
        Dim strHexRecord As String

        intAddress = g_intStartAddrs                ' inherited
        Do
            ' get a data record
            out_data_buff(0) = 16 - (intAddress And &HF)
            out_record_length = 1
            out_load_offset = intAddress And &HFFFF
            out_record_type = recTypes.REC_READ

            strHexRecord = BuildOutstring()

            If (False = SendStrLineRead(strHexRecord)) Then
                Return (False)
            End If

            ' out_data_buff(0) still holds the requested count, because neither BuildOutstring nor
            ' the receive path changes out_data_buff.
            For index = 0 To out_data_buff(0) - 1
                g_eeprom(intAddress + index) = in_data_buff(index)
            Next

            g_intLineCounter += 1
            Progress((100 * g_intLineCounter) \ g_intLineCount)
            intAddress += out_data_buff(0)

            If (shutdown = True) Then               ' exit on shutdown
                Return (False)
            End If

        Loop While (intAddress < g_intStartAddrs + g_intBlockSize)

        Return (True)

    End Function

    ''' <summary>
    ''' Same request loop as UploadEEPROM, but the full text of each reply is also written to
    ''' g_fileWriter unchanged. The backup file therefore holds the device's own data records,
    ''' checksums included.
    ''' </summary>
    Public Function UploadEEPROMdisk() As Boolean

        ' uploads a marked block of EEPROM groomed for backup/restore
        ' Dual write to BFR file (g_fileWriter) and EEPROM array

        Dim intAddress As Integer
        Dim index As Integer
        Dim strHexRecord As String

        intAddress = g_intStartAddrs    ' inherited
        Do
            '* get a data record
            out_data_buff(0) = 16 - (intAddress And &HF)
            out_record_length = 1
            out_load_offset = intAddress And &HFFFF
            out_record_type = recTypes.REC_READ

            strHexRecord = BuildOutstring()

            If (False = SendStrLineRead(strHexRecord)) Then
                Return (False)
            End If

            Try
                g_fileWriter.WriteLine(in_strHexRecord)
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                Return (False)
            End Try

            For index = 0 To out_data_buff(0) - 1
                g_eeprom(intAddress + index) = in_data_buff(index)
            Next
            g_intLineCounter += 1
            Progress((100 * g_intLineCounter) \ g_intLineCount)
            intAddress += out_data_buff(0)
            If (shutdown = True) Then
                Return (False)
            End If

        Loop While (intAddress < g_intStartAddrs + g_intBlockSize)

        Return (True)

    End Function

    ''' <summary>
    ''' Loads the EEPROM section of a HEX file into g_eeprom. Lines before the first memory type
    ''' record naming MEM_EEPROM are checked for format and checksum but not stored. After it,
    ''' extended segment records set g_intAddrsUSBA and data records go to g_intAddrsUSBA × 16 +
    ''' offset, until an end record or another memory type record. Returns "" on success or on
    ''' shutdown, otherwise an error text.
    ''' </summary>
    Public Function LoadEEPROMfromHEXfile() As String

        ' loads EEPROM from BFR file groomed for backup/restore

        Dim rIdx As Integer     ' record index
        Dim eIdx As Integer     ' eeprom index
        Dim nextMemoryIdx As Integer    ' memory type index
        Dim strLine As String
        Dim strError As String

        Try
            g_fileReader = New StreamReader(g_strFileName)
        Catch ex As System.Exception
            Return ("Open file exception.")
        End Try

        ' look for first second bfr record
        While (1)

            Try
                ' read a record
                strLine = g_fileReader.ReadLine
            Catch ex As System.Exception
                strError = "Read file exception."
                GoTo ERROR1
            End Try

            If (strLine Is Nothing = True) Then
                ' check the EOF encountered
                strError = "No target memory found."
                GoTo ERROR1
            End If

            ' check for blank line
            If strLine.Length() = 0 Then
                Continue While
            End If

            ' check valid HEX record
            If (BuildOutBuff(strLine) = False) Then
                strError = "Invalid HEX record " & strLine
                GoTo ERROR1
            End If

            ' check for target memory
            If (out_record_type = recTypes.REC_MEMtype) Then
                ' A memory type record for a flash memory is accepted and skipped, so a file may
                ' hold other memories before its EEPROM section.
                nextMemoryIdx = out_data_buff(0)
                If (nextMemoryIdx >= memTypes.MEM_TOOMANY) Then
                    strError = "Invalid target memory specified."
                    GoTo ERROR1
                End If
                If (nextMemoryIdx = memTypes.MEM_EEPROM) Then
                    Exit While
                    '* GOOD - found it
                End If
            End If

            If (shutdown = True) Then
                strError = ""                   ' check for file close command
                GoTo ERROR1
            End If

        End While

        ' Addresses start in the lowest 64 KB until an extended segment record appears.
        g_intAddrsUSBA = 0                      ' look for EEPROM memory

        While (1)

            ' read a record
            Try
                strLine = g_fileReader.ReadLine
            Catch ex As System.Exception
                strError = "Read file exception."
                GoTo ERROR1
            End Try

            If (strLine Is Nothing = True) Then
                strError = "No end record encountered."
                GoTo ERROR1
            End If

            ' check for blank line
            If strLine.Length() = 0 Then
                Continue While
            End If

            ' check valid HEX record
            If (BuildOutBuff(strLine) = False) Then
                strError = "Invalid HEX record " & strLine
                GoTo ERROR1
            End If

            ' check for the EOF record
            If (out_record_type = recTypes.REC_EOF) Then
                ' Reaching either an end record or another memory type record ends the EEPROM
                ' section, so data for a later memory is never stored here.
                Exit While
            End If

            ' check for the target memory type
            If (out_record_type = recTypes.REC_MEMtype) Then
                Exit While
            End If

            ' check for segment offset
            If (out_record_type = recTypes.REC_EXTD_SEG_ADDRS) Then
                ' extract the segment address
                g_intAddrsUSBA = out_data_buff(0) * c_intPatternDataLength
                ' The value is the high byte × 256 plus the low byte, so data &H10,&H00 gives
                ' &H1000. Values above &H1000 could put data past the end of the image and are
                ' rejected.
                g_intAddrsUSBA += out_data_buff(1)
                If (g_intAddrsUSBA > &H1000) Then
                    strError = "Invalid EXTENDED SEGMENT ADDRESS."
                    GoTo ERROR1
                End If
            End If

            ' check for data record
            If (out_record_type = recTypes.REC_DATA) Then
                ' extract data record
                ' create the load address
                eIdx = g_intAddrsUSBA * c_intRecordLength + out_load_offset
                ' eIdx is the full image address. For example, segment &H1000 and offset &H0800
                ' give &H10000 + &H800 = &H10800, the data of shape slot 1.
                For rIdx = 0 To out_record_length - 1
                    ' write the cache memory
                    g_eeprom(eIdx + rIdx) = out_data_buff(rIdx)
                Next
            End If

            If (shutdown = True) Then
                strError = ""                   ' check for file close command
                GoTo ERROR1
            End If

        End While

        strError = ""                           ' OK, no error

' Single exit point: the reader is closed on every path, and a close failure is added to any error
' already found.
ERROR1: ' okay, clean up
        Try
            g_fileReader.Close()
            g_fileReader.Dispose()
        Catch ex As System.Exception
            If (strError = "") Then
                strError = "File close exception."
            Else
                strError += " File close exception."
            End If
        End Try

        Return (strError)

    End Function

    ''' <summary>
    ''' Reads a text shape file into the shape 0 staging area. A quoted line gives the name, and a
    ''' line between slashes gives the mode (ConstantVelocity = 0, ConstantDwell = 1). Every other
    ''' non-blank line is an X,Y pair in millimetres within ±200. Points go to &amp;H2000 + 8 + 4i,
    ''' and the header words are written after the file has been read. Returns "" on success or
    ''' shutdown, else an error text.
    ''' </summary>
    Public Function LoadEEPROMfromNotHEXfile() As String

        ' loads EEPROM from a shape from a csv or other file

        Dim index As Integer
        Dim intCharacter As Integer
        Dim intCommaLoc As Integer
        Dim intCount As Integer
        Dim intX As Integer
        Dim intY As Integer
        Dim nameIndex As Integer
        Dim quote1Loc As Integer
        Dim quote2Loc As Integer
        Dim quote3Loc As Integer
        Dim strError As String
        Dim strLine As String
        Dim intLineCount As Integer
        Dim intVelocityDwellLineCount As Integer
        Dim intVelocityDwell As Integer
        Dim intSlash1Loc As Integer
        Dim intSlash2Loc As Integer
        Dim intSlash3Loc As Integer
        Dim strVelocityDwell As String

        Try
            g_fileReader = New StreamReader(g_strFileName)
        Catch ex As System.Exception
            Return ("Open file exception.")
        End Try

        g_intAddrsUSBA = 0
        index = 0
        nameIndex = 0
        intLineCount = 0
        intVelocityDwellLineCount = 0
        intVelocityDwell = 0
        strVelocityDwell = ""

        While 1

            ' RETRIEVE THE STRING FROM FILE
            Try
                strLine = g_fileReader.ReadLine
            Catch ex As System.Exception
                strError = "Read file exception."
                GoTo ERROR1
            End Try

            ' CHECK FOR END OF FILE
            If strLine Is Nothing Then
                Exit While
            End If

            ' CHECK FOR BLANK LINE
            If strLine.Length() = 0 Then
                Continue While
            End If

            ' CHECK FOR NAME
            quote1Loc = strLine.IndexOf(""""c, 0)
            ' A name line has exactly one pair of quotes, and a third quote is an error. IndexOf
            ' is zero-based and Mid is one-based, so Mid positions quote1Loc + 2 through quote2Loc
            ' are the characters between the quotes. For "AB" the quotes are at 0 and 3, and Mid
            ' takes positions 2 and 3, which are A and B.
            If quote1Loc >= 0 Then
                'QUOTE FOUND
                quote2Loc = strLine.IndexOf(""""c, quote1Loc + 1)
                If quote2Loc < 0 Then
                    strError = "End quote not found."
                    GoTo ERROR1
                End If
                quote3Loc = strLine.IndexOf(""""c, quote2Loc + 1)
                If quote3Loc > 0 Then
                    strError = "Too many quotes found."
                    GoTo ERROR1
                End If
                ' intLineCount counts name lines and mode lines together, so this test looks at
                ' both kinds.
                If intLineCount > 1 Then
                    strError = "Too many name lines."
                    GoTo ERROR1
                End If
                For intCount = (quote1Loc + 2) To (quote2Loc)
                    ' Names longer than 128 characters are cut at 128.
                    If nameIndex < c_intShapeNameLength Then
                        intCharacter = Asc(Mid(strLine, intCount, 1))
                        g_eeprom(nameIndex + c_intShape0NameAddress) = intCharacter
                        nameIndex += 1
                    Else
                        Exit For
                    End If
                Next

                intLineCount += 1

                ' the remainder of the name is filled with FF
                For intCount = nameIndex To c_intShapeNameLength - 1
                    g_eeprom(nameIndex + c_intShape0NameAddress) = 255
                Next

                Continue While

            End If

            ' CHECK FOR VELOCITY/DWELL

            intSlash1Loc = strLine.IndexOf("/"c, 0)
            ' A mode line is parsed the same way as the name. For /ConstantDwell/ the slashes are
            ' at 0 and 14, and Mid positions 2..14 give ConstantDwell. Any other word is rejected.
            If intSlash1Loc >= 0 Then
                '/ FOUND
                intSlash2Loc = strLine.IndexOf("/"c, intSlash1Loc + 1)
                If intSlash2Loc < 0 Then
                    strError = "End slash not found."
                    GoTo ERROR1
                End If
                intSlash3Loc = strLine.IndexOf("/"c, intSlash2Loc + 1)
                If intSlash3Loc > 0 Then
                    strError = "Too many slashes found."
                    GoTo ERROR1
                End If
                If intVelocityDwellLineCount > 1 Then
                    strError = "Too many Velocity/Dwell lines."
                    GoTo ERROR1
                End If

                For intCount = (intSlash1Loc + 2) To (intSlash2Loc)
                    strVelocityDwell += (Mid(strLine, intCount, 1))
                Next

                intLineCount += 1
                strVelocityDwell = Trim(strVelocityDwell)

                If (strVelocityDwell = "ConstantVelocity") Then
                    intVelocityDwell = 0
                ElseIf (strVelocityDwell = "ConstantDwell") Then
                    intVelocityDwell = 1
                Else
                    strError = "Invalid Velocity/Dwell specifier."
                    GoTo ERROR1
                End If

                Continue While

            End If

            ' PROCESS POINT
            intCommaLoc = strLine.IndexOf(",", 0)
            ' A point line must have exactly one comma. Convert.ToInt32 accepts the space after
            ' the comma that SaveShapeToDisk writes, so "12, -34" gives X = 12 and Y = −34.
            If intCommaLoc < 0 Then
                strError = "Comma seperator not found."
                GoTo ERROR1
            End If

            If strLine.IndexOf(",", intCommaLoc + 1) <> -1 Then
                strError = "Too many comma seperators found."
                GoTo ERROR1
            End If

            Try
                intX = Convert.ToInt32(strLine.Substring(0, intCommaLoc))
                ' ±c_intPocketRadius is the same circle the mouse handler allows points in.
                If (intX < -c_intPocketRadius Or intX > c_intPocketRadius) Then
                    strError = "Invalid Lat value."
                    GoTo ERROR1
                End If
            Catch ex As System.Exception
                strError = "Illegal Lat value."
                GoTo ERROR1
            End Try

            Try
                intY = Convert.ToInt32(strLine.Substring(intCommaLoc + 1))
                If (intY < -c_intPocketRadius Or intY > c_intPocketRadius) Then
                    strError = "Invalid Long value."
                    GoTo ERROR1
                End If
            Catch ex As System.Exception
                strError = "Illegal Long value."
                GoTo ERROR1
            End Try

            ' At most 360 points fit, and a 361st point is an error rather than being dropped.
            If index < c_intPointsMax Then
                'Write (X,Y) point to eeprom
                PutEEPROMsignedWord16(c_intShape0DataAddress + index * 4 + 8, intX)
                PutEEPROMsignedWord16(c_intShape0DataAddress + index * 4 + 10, intY)
                index += 1
            Else
                strError = "Too many points."
                GoTo ERROR1
            End If

            If shutdown = True Then
                strError = ""
                GoTo ERROR1
            End If

        End While

        'write # of points, dwell/velocity
        PutEEPROMsignedWord16(c_intShape0DataAddress + 0, index)
        ' The header goes in last: the point count at +0 and the mode at +2, the same layout
        ' CopyPointDataToEEPROM produces.
        PutEEPROMsignedWord16(c_intShape0DataAddress + 2, intVelocityDwell)
        'writes 0 into last 4 words, such that trace is not
        'written at Palm Pilot unless a change has been made there.
        PutEEPROMsignedWord16(c_intShape0DataAddress + 4, 0)
        PutEEPROMsignedWord16(c_intShape0DataAddress + 6, 0)

        strError = "" ' OK, no error

ERROR1: ' clean up
        Try
            g_fileReader.Close()
            g_fileReader.Dispose()
        Catch ex As System.Exception
            If (strError = "") Then
                strError = "File close exception."
            Else
                strError += " File close exception."
            End If
        End Try

        Return (strError)

    End Function

    ''' <summary>
    ''' Parses a HEX line into out_record_length, out_load_offset, out_record_type and
    ''' out_data_buff. Returns False for a missing ':', a field that is not hex, or a checksum
    ''' mismatch. The sum is kept at 8 bits and negated at the end: :02123400102088 sums 2 +
    ''' &amp;H12 + &amp;H34 + 0 + &amp;H10 + &amp;H20 = &amp;H78, and (−&amp;H78) And &amp;HFF =
    ''' &amp;H88 matches the last field.
    ''' </summary>
    Public Function BuildOutBuff(ByVal strLine As String) As Boolean

        ' fills global variable out_data_buff from HEX record source string

        Dim int_temp As Integer
        Dim index As Integer

        If (Mid(strLine, 1, 1) <> ":") Then
            Return (False)
        End If

        Try
            out_record_length = Convert.ToInt32(Mid(strLine, 2, 2), 16)
        Catch ex As System.Exception
            Return (False)
        End Try

        checksum_out = out_record_length

        Try
            int_temp = Convert.ToInt32(Mid(strLine, 4, 2), 16)
            ' The offset is read as two bytes so each can be added to the checksum, and × 256 puts
            ' the first byte in the high half.
            out_load_offset = int_temp * c_intPatternDataLength
            checksum_out += int_temp
            checksum_out = checksum_out And &HFF
            int_temp = Convert.ToInt32(Mid(strLine, 6, 2), 16)
            out_load_offset += int_temp
            checksum_out += int_temp
            checksum_out = checksum_out And &HFF
        Catch ex As System.Exception
            Return (False)
        End Try

        Try
            int_temp = Convert.ToInt32(Mid(strLine, 8, 2), 16)
            out_record_type = int_temp
            checksum_out += int_temp
            checksum_out = checksum_out And &HFF
        Catch ex As System.Exception
            Return (False)
        End Try

        For index = 0 To out_record_length - 1
            Try
                int_temp = Convert.ToInt32(Mid(strLine, index * 2 + 10, 2), 16)
            Catch ex As System.Exception
                Return (False)
            End Try
            out_data_buff(index) = int_temp
            checksum_out += int_temp
            checksum_out = checksum_out And &HFF
        Next
        checksum_out = (-checksum_out) And &HFF
        Try
            int_temp = Convert.ToInt32(Mid(strLine, out_record_length * 2 + 10, 2), 16)
        Catch ex As System.Exception
            Return (False)
        End Try

        If int_temp <> checksum_out Then
            Return (False)
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Parses a record without checking its checksum, after removing spaces, and reads the offset
    ''' as one four-digit field. A field that is not hex throws, and the only caller reports that as
    ''' an invalid product header.
    ''' </summary>
    Private Sub BuildDataHexRecord(ByVal strHexRecord As String)

        ' fills global variable out_data_buff from HEX record source string
        strHexRecord = strHexRecord.Replace(" ", "")
        out_record_length = Convert.ToInt32(Mid(strHexRecord, 2, 2), 16)
        out_load_offset = Convert.ToInt32(Mid(strHexRecord, 4, 4), 16)
        out_record_type = Convert.ToInt32(Mid(strHexRecord, 8, 2), 16)

        For index = 0 To out_record_length - 1
            out_data_buff(index) = Convert.ToInt32(Mid(strHexRecord, index * 2 + 10, 2), 16)
        Next

    End Sub

    ''' <summary>
    ''' Formats the out_ fields as an upper-case HEX line: ':', the length (2 digits), offset (4),
    ''' type (2), each data byte (2) and the checksum. The checksum is the two's complement of the
    ''' low byte of the sum of all bytes. Length 2, offset &amp;H1234, type 0 and data
    ''' &amp;H10,&amp;H20 give :02123400102088, which BuildOutBuff parses back to the same fields.
    ''' </summary>
    Public Function BuildOutstring() As String

        ' builds the HEX record output string from global variable out_data_buff

        Dim strLine As String
        Dim Index As Integer
        Dim checksum As Integer

        strLine = ":"
        checksum = out_record_length
        strLine += String.Format("{0:X2}", out_record_length)
        strLine += String.Format("{0:X4}", out_load_offset)
        ' The offset counts as two bytes in the sum, so &H1234 adds &H12 and &H34.
        checksum += (out_load_offset \ c_intPatternDataLength) And &HFF
        checksum += out_load_offset And &HFF
        strLine += String.Format("{0:X2}", out_record_type)
        checksum += out_record_type And &HFF

        For Index = 0 To out_record_length - 1
            strLine += String.Format("{0:X2}", out_data_buff(Index))
            checksum += out_data_buff(Index) And &HFF
        Next
        checksum = (-checksum) And &HFF
        strLine += String.Format("{0:X2}", checksum)

        Return (strLine)

    End Function

    ''' <summary>
    ''' Sends a record that must be answered with ACK. A False from TxRecord (failed write, timeout
    ''' or shutdown) is reported as a timeout and a lost port, and any other reply type is reported
    ''' by its number. Both cases report before returning False, so callers only need to exit.
    ''' </summary>
    Public Function SendStrLine(ByVal strLine As String) As Boolean

        ' sends strLine and monitors result

        If (False = TxRecord(strLine)) Then
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Return (False)
        End If

        If (in_record_type <> recTypes.ACK) Then
            InfoMessage("Aborted - error code = " & in_record_type.ToString)
            Return (False)
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Same as SendStrLine, for read requests, whose good reply is a data record rather than ACK.
    ''' </summary>
    Public Function SendStrLineRead(ByVal strLine As String) As Boolean
        If (False = TxRecord(strLine)) Then
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Return (False)
        End If

        If (in_record_type <> recTypes.REC_DATA) Then
            InfoMessage("Aborted - error code = " & in_record_type.ToString)
            Return (False)
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' A live thread, running, sleeping or waiting, blocks a new transfer. A field that still holds
    ''' its Unstarted thread, or a finished one, passes.
    ''' </summary>
    Public Function ThreadsClear() As Boolean

        ' checks whether or not it is safe to re-enter a thread

        If Backup.IsAlive Then
            Return (False)
        End If

        If RestoreFull.IsAlive Then
            Return (False)
        End If

        If Downloader.IsAlive Then
            Return (False)
        End If

        If RestorePatterns.IsAlive Then
            Return (False)
        End If

        If RestoreShapes.IsAlive Then
            Return (False)
        End If

        If UploadShape.IsAlive Then
            Return (False)
        End If

        If DownloadShape.IsAlive Then
            Return (False)
        End If

        ' Reaching this line means none of the seven worker fields holds a live thread. The shape
        ' file handlers also check this, because they use g_eeprom, g_strFileName and the shared
        ' file reader and writer, as the workers do.
        Return (True)

    End Function

    ''' <summary>
    ''' Left click inserts a point after the current step, at the last position the mouse-move
    ''' handler recorded inside the circle, and makes it current. Right click moves the current
    ''' point there without adding one (point 0 when no step is selected). Positions outside the
    ''' circle are never recorded, so a click outside reuses the last position inside.
    ''' </summary>
    Private Sub lblPocketScreen_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblPocketScreen.MouseClick

        If e.Button = MouseButtons.Left Then
            '* set lat and long with left click
            If (g_intPointsMax + 1) > c_intPointsMax Then
                Exit Sub
            End If

            g_intX = g_intXmouse
            g_intY = g_intYmouse

            ' Example: points A,B,C with step 2, so B is current. InsertPoint(2) copies C up to
            ' index 3, the new point N goes to index 2 to give A,B,N,C, and step 3 makes N
            ' current.
            InsertPoint(g_intPointStep)
            g_intPointsX(g_intPointStep) = g_intX
            g_intPointsY(g_intPointStep) = g_intY
            g_intPointStep += 1

            ' Maximum is raised before Value, so the new step number is within range when it is
            ' set.
            UpdateNudStepMaximum(g_intPointsMax)
            UpdateNudStepValue(g_intPointStep)
            nudXdisplay(g_intX)
            nudYdisplay(g_intY)

            lblPocketScreen.Invalidate()
        End If

        If e.Button = MouseButtons.Right Then
            '* set lat and long without adding a point
            g_intX = g_intXmouse
            g_intY = g_intYmouse

            If g_intPointStep = 0 Then
                g_intPointsX(g_intPointStep) = g_intX
                g_intPointsY(g_intPointStep) = g_intY
            Else
                g_intPointsX(g_intPointStep - 1) = g_intX
                g_intPointsY(g_intPointStep - 1) = g_intY
            End If

            nudXdisplay(g_intX)
            nudYdisplay(g_intY)

            lblPocketScreen.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Integer square root rounded down, found two bits at a time. one starts at the largest power
    ''' of four not above x, and each round subtracts res + one when it fits. Example FastSqrt(10):
    ''' one = 4; 10 ≥ 4 leaves op 6 and res 8 → 4; one = 1; 6 ≥ 5 leaves op 1 and res 6 → 3; one =
    ''' 0, so the result is 3.
    ''' </summary>
    Private Function FastSqrt(ByVal x As Integer) As Integer

        'define registers to store numbers
        Dim op As Integer
        Dim res As Integer
        Dim one As Integer

        op = x
        res = 0
        one = 1 << 30 ' The second-to-top bit is set
        ' "one" starts at the highest power of four <= the argument.
        While (one > op)
            one >>= 2
        End While

        While one <> 0
            If (op >= res + one) Then
                op -= (res + one)
                res += 2 * one
            End If
            res \= 2
            one \= 4
        End While

        Return (res)

    End Function

    ''' <summary>
    ''' Converts the pixel under the cursor to millimetres from the pocket centre, with Y upward,
    ''' and keeps it only if it lies inside the 200 mm circle. The test scales r² by 64 so the root
    ''' is 8r, and 8r ≤ 1600 means r ≤ 200. Example: (120, 160) has r² = 40000, and the root of
    ''' 2,560,000 is 1600, so it is just inside.
    ''' </summary>
    Private Sub lblPocketScreen_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblPocketScreen.MouseMove

        Dim X As Integer
        Dim Y As Integer

        X = e.X - c_intPocketCenterX
        Y = -(e.Y - c_intPocketCenterY)

        If (FastSqrt((X * X + Y * Y) * 64)) <= (1600) Then
            g_intXmouse = X
            g_intYmouse = Y
            lblXdisplay(g_intXmouse)
            lblYdisplay(g_intYmouse)
        End If

    End Sub

    ''' <summary>
    ''' Up and Down arrows step through the points and wrap around. Up past the last point goes to
    ''' step 1 (0 when there are no points), and Down below 1 goes to the last point. Returning True
    ''' consumes the key. While the name text box is active, returning False lets the arrows move
    ''' the caret.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim newValue As Integer

        If txtbShapeName.Name = Me.ActiveControl.Name Then
            Return (False)
        End If

        If keyData = Keys.Up Then
            nudStep.Select()
            newValue = Convert.ToInt32(nudStep.Value) + 1
            If newValue > g_intPointsMax Then newValue = Math.Min(1, g_intPointsMax)
            g_intPointStep = newValue
            ' Setting nudStep.Value raises nudStep_ValueChanged, which loads the chosen point's X
            ' and Y into the boxes.
            UpdateNudStepValue(g_intPointStep)
            lblPocketScreen.Invalidate()
            Return (True)
        ElseIf keyData = Keys.Down Then
            nudStep.Select()
            newValue = Convert.ToInt32(nudStep.Value) - 1
            If newValue < 1 Then newValue = g_intPointsMax
            g_intPointStep = newValue
            UpdateNudStepValue(g_intPointStep)
            lblPocketScreen.Invalidate()
            Return (True)
        End If
        Return (False)
    End Function

    Private Sub btnClearShape_Click(sender As System.Object, e As System.EventArgs) Handles btnClearShape.Click
        ClearShape()
    End Sub

    ''' <summary>
    ''' Empties the editor: no points, no step, the step minimum back to 0 so the box can show 0,
    ''' zeroed X and Y boxes, and a blank name.
    ''' </summary>
    Private Sub ClearShape()
        g_intPointsMax = 0
        g_intPointStep = 0
        nudStep.Minimum = 0
        blnPointCurrentZero = True
        UpdateNudStepMaximum(g_intPointsMax)
        UpdateNudStepValue(g_intPointStep)
        nudXdisplay(0)
        nudYdisplay(0)
        txtbShapeName.Text = ""
        lblPocketScreen.Invalidate()
    End Sub

    ''' <summary>
    ''' Makes the step chosen in the box current and loads its point into g_intX, g_intY and the X
    ''' and Y boxes. Once a step above 0 is chosen, the minimum rises to 1 so the box cannot go back
    ''' to 0 by stepping. The minimum returns to 0 only when the value itself becomes 0.
    ''' </summary>
    Private Sub nudStep_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudStep.ValueChanged

        g_intPointStep = Convert.ToInt32(nudStep.Value)

        If (g_intPointStep > 0) Then
            If (blnPointCurrentZero = True) Then
                nudStep.Minimum = 1
                blnPointCurrentZero = False
            End If
        Else
            nudStep.Minimum = 0
            blnPointCurrentZero = True
        End If

        If (g_intPointsMax = 0) Then
            g_intX = 0
            g_intY = 0
        Else
            ' Steps are one-based, so step 1 is array index 0.
            g_intX = g_intPointsX(g_intPointStep - 1)
            g_intY = g_intPointsY(g_intPointStep - 1)
        End If
        nudXdisplay(g_intX)
        nudYdisplay(g_intY)
        lblPocketScreen.Invalidate()
    End Sub

    ''' <summary>
    ''' Edits the current point's X directly. With no step selected (step 0) the value is not
    ''' stored.
    ''' </summary>
    Private Sub nudX_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudX.ValueChanged
        If (g_intPointStep > 0) Then
            g_intX = Convert.ToInt32(nudX.Value)
            g_intPointsX(g_intPointStep - 1) = g_intX
            lblPocketScreen.Invalidate()
        End If
    End Sub

    Private Sub nudY_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudY.ValueChanged
        If (g_intPointStep > 0) Then
            g_intY = Convert.ToInt32(nudY.Value)
            g_intPointsY(g_intPointStep - 1) = g_intY
            lblPocketScreen.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a copy of the current point right after it, or (0,0) into an empty shape, and makes
    ''' the copy current. The user can then move it with the X and Y boxes or a right click.
    ''' </summary>
    Private Sub btnAddStepAfter_Click(sender As System.Object, e As System.EventArgs) Handles btnAddStepAfter.Click
        If (g_intPointsMax + 1) > c_intPointsMax Then
            Exit Sub
        End If

        If (g_intPointsMax = 0) Then
            g_intX = 0
            g_intY = 0
        Else
            g_intX = g_intPointsX(g_intPointStep - 1)
            g_intY = g_intPointsY(g_intPointStep - 1)
        End If

        InsertPoint(g_intPointStep)
        g_intPointsX(g_intPointStep) = g_intX
        g_intPointsY(g_intPointStep) = g_intY
        g_intPointStep += 1

        UpdateNudStepMaximum(g_intPointsMax)
        UpdateNudStepValue(g_intPointStep)
        nudXdisplay(g_intX)
        nudYdisplay(g_intY)

        lblPocketScreen.Invalidate()
    End Sub

    ''' <summary>
    ''' Deletes the current point. If it was the last point, the step moves back one; otherwise the
    ''' next point slides into the same step number. Example: A,B,C with step 2 leaves A,C with step
    ''' 2 on C, and with step 3 leaves A,B with step 2 on B.
    ''' </summary>
    Private Sub btnDeleteStep_Click(sender As System.Object, e As System.EventArgs) Handles btnDeleteStep.Click
        If (g_intPointsMax < 1) Then
            Exit Sub
        End If

        DeletePoint(g_intPointStep)
        If (g_intPointStep > g_intPointsMax) Then g_intPointStep -= 1

        If (g_intPointsMax = 0) Then
            g_intX = 0
            g_intY = 0
        Else
            g_intX = g_intPointsX(g_intPointStep - 1)
            g_intY = g_intPointsY(g_intPointStep - 1)
        End If

        UpdateNudStepMaximum(g_intPointsMax)
        UpdateNudStepValue(g_intPointStep)
        lblPocketScreen.Invalidate()
    End Sub

    ''' <summary>
    ''' Opens a gap at index intStep by moving entries intStep..g_intPointsMax − 1 up one place,
    ''' starting from the last so nothing is overwritten, and counts the new point. The caller fills
    ''' index intStep and does the capacity check.
    ''' </summary>
    Private Sub InsertPoint(ByVal intStep As Integer)
        Dim index As Integer

        index = g_intPointsMax - 1

        If (index < 0) Then
            ' adding the first point in the shape
            g_intPointsMax += 1
            Exit Sub
        End If

        For idx = index To intStep Step -1
            ' adjust the X, and Y tables
            g_intPointsX(idx + 1) = g_intPointsX(idx + 0)
            g_intPointsY(idx + 1) = g_intPointsY(idx + 0)
        Next

        g_intPointsMax += 1

    End Sub

    ''' <summary>
    ''' Removes the point at index intStep − 1 (the current one-based step) by moving every later
    ''' entry down one place, then lowers the count.
    ''' </summary>
    Private Sub DeletePoint(ByVal intStep As Integer)
        Dim index As Integer

        index = g_intPointsMax - 1

        For idx = intStep To index
            ' move the x, y, and direction point data over one point
            g_intPointsX(idx - 1) = g_intPointsX(idx + 0)
            g_intPointsY(idx - 1) = g_intPointsY(idx + 0)

        Next

        g_intPointsMax -= 1

    End Sub

    ''' <summary>
    ''' Saves the edited shape with its name and mode. A name containing .CSV in any case gets the
    ''' text format that LoadEEPROMfromNotHEXfile reads. Any other name gets a HEX file: the shape
    ''' is staged in g_eeprom at &amp;H1000 (name) and &amp;H2000 (points), and each block is
    ''' preceded by an extended segment record of 0, between the memory type and end records.
    ''' </summary>
    Private Sub SaveShapeToDiskToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SaveShapeToDiskToolStripMenuItem.Click

        Dim strLine As String
        Dim intExtension As Integer
        Dim index As Integer

        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (g_intPointsMax = 0) Then
            MsgBox("No Shape present", , "")
            Exit Sub
        End If

        If (sfdSaveShapeFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        g_strFileName = sfdSaveShapeFileName.FileName

        ClearInfoMessage()

        Try
            g_fileWriter = New StreamWriter(g_strFileName, False)
        Catch ex As System.Exception
            InfoMessage("File open exception.")
            Exit Sub
        End Try

        intExtension = g_strFileName.LastIndexOf(".CSV", StringComparison.OrdinalIgnoreCase)

        If intExtension < 0 Then
            strLine = c_strMemTypeRecord
            Try
                g_fileWriter.WriteLine(strLine)
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                GoTo ERROR1
            End Try
            g_intStartAddrs = c_intShape0NameAddress
            g_intBlockSize = c_intShapeNameLength
            ' Both staging addresses lie below &H10000, so the segment value is 0 and the record
            ' carries bytes 0,0. LoadShapeFromFileOk reads a final g_intAddrsUSBA of 0 as a
            ' single-shape file.
            g_intAddrsUSBA = g_intStartAddrs \ &H10000
            g_intAddrsUSBA = g_intAddrsUSBA * &H1000
            out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
            out_data_buff(1) = g_intAddrsUSBA And &HFF
            out_record_length = 2
            out_load_offset = 0
            out_record_type = recTypes.REC_EXTD_SEG_ADDRS
            strLine = BuildOutstring()
            Try
                g_fileWriter.WriteLine(strLine)
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                GoTo ERROR1
            End Try
            ' The shape is copied into g_eeprom just before each block is written, overwriting the
            ' staging area.
            CopyShapeNameToEEPROM(g_intStartAddrs)
            If (False = SaveEEPROM(g_intStartAddrs, g_intBlockSize)) Then
                GoTo ERROR1
            End If
            g_intStartAddrs = c_intShape0DataAddress
            g_intBlockSize = c_intShapeDataLength
            g_intAddrsUSBA = g_intStartAddrs \ &H10000
            g_intAddrsUSBA = g_intAddrsUSBA * &H1000
            out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
            out_data_buff(1) = g_intAddrsUSBA And &HFF
            out_record_length = 2
            out_load_offset = 0
            out_record_type = recTypes.REC_EXTD_SEG_ADDRS
            strLine = BuildOutstring()
            Try
                g_fileWriter.WriteLine(strLine)
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                GoTo ERROR1
            End Try
            CopyPointDataToEEPROM(g_intStartAddrs)
            If (False = SaveEEPROM(g_intStartAddrs, g_intBlockSize)) Then
                GoTo ERROR1
            End If
            strLine = c_strEndRecord
            Try
                g_fileWriter.WriteLine(strLine)
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                GoTo ERROR1
            End Try
        Else
            ' create the CSV shape file as ASCII not .hex file
            Try
                ' Writes the name in double quotes, then the mode between slashes, then one "X, Y"
                ' line per point. These are the three line kinds the CSV reader tells apart.
                g_fileWriter.WriteLine(Chr(34) + txtbShapeName.Text + Chr(34))
                If (intVelocityDwell() = 0) Then
                    g_fileWriter.WriteLine("/ConstantVelocity/")
                Else
                    g_fileWriter.WriteLine("/ConstantDwell/")
                End If
            Catch ex As System.Exception
                InfoMessage("File write exception.")
                GoTo ERROR1
            End Try

            For index = 0 To g_intPointsMax - 1
                g_fileWriter.WriteLine(g_intPointsX(index).ToString + ", " + g_intPointsY(index).ToString)
            Next
        End If

ERROR1:
        Try
            g_fileWriter.Close()
            g_fileWriter.Dispose()
        Catch ex As System.Exception
            InfoMessage("File close exception.")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the mode buttons from the word at g_intStartAddrs + 2 of a shape slot: 0 means
    ''' velocity, anything else means dwell. g_intStartAddrs must still point at the slot start, not
    ''' past the 8-byte header. Both buttons are unchecked first, so only one ends up checked.
    ''' </summary>
    Private Sub UpdateRadioButtons()
        RBvelocity.Checked = False
        RBdwell.Checked = False
        If (Me.GetEEPROMsignedWord16(g_intStartAddrs + &H2) = 0) Then
            RBvelocity.Checked = True
        Else
            RBdwell.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Loads a shape file into the editor. The staging area and the whole shape table are blanked,
    ''' then the file is read by the HEX or CSV reader. The segment value left afterwards picks
    ''' where to read: 0 means the staging area of a single-shape file, and anything else means slot
    ''' g_intShape of a full backup. The name and points are then copied into the text box and point
    ''' arrays, and step 1 is made current.
    ''' </summary>
    Private Sub LoadShapeFromFileOk_Click(sender As System.Object, e As System.EventArgs) Handles LoadShapeFromFileOk.Click

        Dim i As Integer
        Dim strName As String
        Dim strErrMsg As String
        Dim intExtension As Integer
        Dim intCharacter, intCount As Integer
        Dim intCR As Integer = 0

        If ThreadsClear() = False Then
            Exit Sub
        End If

        ' The load list has no ALL entry, so SelectedIndex is the zero-based slot.
        g_intShape = cbbLoadShape.SelectedIndex

        If (ofdShapeFileName.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        End If

        g_strFileName = ofdShapeFileName.FileName

        If System.IO.File.Exists(g_strFileName) = False Then
            MsgBox("No Shape file selected", , "")
            Exit Sub
        End If

        ClearInfoMessage()

        For i = c_intShape0DataAddress To c_intShape0DataAddress + c_intShapeDataLength - 1
            g_eeprom(i) = 255
        Next

        For i = c_intShape0NameAddress To c_intShape0NameAddress + c_intShapeNameLength - 1
            g_eeprom(i) = 255
        Next

        For i = c_intShapesDataAddress To c_intShapesDataAddress + c_intShapesDataLength - 1
            g_eeprom(i) = 255
        Next

        For i = c_intShapesNameAddress To c_intShapesNameAddress + c_intShapesNameLength - 1
            g_eeprom(i) = 255
        Next

        intExtension = g_strFileName.LastIndexOf(".CSV", StringComparison.OrdinalIgnoreCase)

        If intExtension < 0 Then
            strErrMsg = LoadEEPROMfromHEXfile()
        Else
            strErrMsg = LoadEEPROMfromNotHEXfile()
            g_intAddrsUSBA = 0
        End If

        If (strErrMsg <> "") Then
            InfoMessage("Aborted - " & strErrMsg)
            Exit Sub
        End If

        If g_intAddrsUSBA = 0 Then  ' extract the first shape name
            g_intStartAddrs = c_intShape0NameAddress
        Else    ' extract a shape name
            g_intStartAddrs = c_intShapesNameAddress + c_intShapeNameLength * g_intShape
        End If
        ClearShapeName()

        strName = ""
        For intCount = g_intStartAddrs To g_intStartAddrs + c_intShapeNameLength - 1
            intCharacter = g_eeprom(intCount)
            ' Byte 10 marks a line break: the text so far is appended with a CR, and the 10 itself
            ' starts the next piece, so the box receives CR LF. A third line break ends the name,
            ' and byte 255 marks its end.
            If intCharacter = 10 Then
                ' carriage return (LF)
                If intCR < 2 Then
                    intCR += 1
                    AppendShapeName(strName + vbCr)
                    strName = ""
                Else
                    AppendShapeName(strName)
                    ' do not allow shape names to have more than two carriage returns
                    ' extra ones are ignored
                    Exit For
                End If
            ElseIf intCharacter = 255 Then
                ' end of shape name
                If strName <> "" Then AppendShapeName(strName)
                Exit For
            End If
            strName += Chr(intCharacter)
        Next

        If g_intAddrsUSBA = 0 Then
            g_intStartAddrs = c_intShape0DataAddress
        Else
            g_intStartAddrs = c_intShapesDataAddress + c_intShapeDataLength * g_intShape
        End If

        ' The count word is read before the 8-byte header is skipped. A blank slot reads −1
        ' (&HFFFF).
        g_intPointsMax = GetEEPROMsignedWord16(g_intStartAddrs + 0)
        If (g_intPointsMax = -1) Then         ' no points marker
            InfoMessage("No points")
            g_intPointsMax = 0
            UpdateNudStepMaximum(g_intPointsMax)
            Exit Sub
        End If

        If (g_intPointsMax < 1 Or g_intPointsMax > c_intPointsMax) Then
            ' there should never be less than zero points !!
            InfoMessage("Invalid number of points")
            g_intPointsMax = 0
            UpdateNudStepMaximum(g_intPointsMax)
            Exit Sub
        End If

        ' This call must come before g_intStartAddrs moves past the header, because it reads the
        ' mode word at +2.
        UpdateRadioButtons()

        g_intStartAddrs += 8

        For index = 0 To g_intPointsMax - 1

            g_intPointsX(index) = GetEEPROMsignedWord16(g_intStartAddrs + 0)
            g_intPointsY(index) = GetEEPROMsignedWord16(g_intStartAddrs + 2)
            g_intStartAddrs += 4

        Next

        ' Step 1 is made current, and setting the step value loads its point into the X and Y
        ' boxes.
        g_intPointStep = 1
        UpdateNudStepMaximum(g_intPointsMax)
        UpdateNudStepValue(g_intPointStep)
        g_intX = g_intPointsX(g_intPointStep - 1)
        g_intY = g_intPointsY(g_intPointStep - 1)
        nudXdisplay(g_intX)
        nudYdisplay(g_intY)
        lblPocketScreen.Invalidate()

    End Sub

    Private Sub UploadShapeFromSweepOk_Click(sender As System.Object, e As System.EventArgs) Handles UploadShapeFromSweepOk.Click
        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        ' The upload list has no ALL entry, so SelectedIndex is the slot.
        g_intShape = cbbUploadShape.SelectedIndex

        ClearInfoMessage()
        Progress(0)

        UploadShape = New Threading.Thread(AddressOf Me.UploadShapeTarget)
        UploadShape.Start()

    End Sub

    ''' <summary>
    ''' Reads one shape slot from the device into g_eeprom: the name block, then an extended segment
    ''' record and the data block, all inside a memory type / end session. It then loads the slot
    ''' into the editor the same way LoadShapeFromFileOk does. Control updates go through the Invoke
    ''' helpers or Me.Invoke, because this runs on a worker thread.
    ''' </summary>
    Private Sub UploadShapeTarget()

        Dim i As Integer
        Dim strName As String
        Dim intCharacter As Integer
        Dim strLine As String

        InfoMessage("Uploading ...")

        ' guarantee uploadShape is not waiting for ACK
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As System.Exception
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        strLine = c_strMemTypeRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        ' 2048 \ 16 + 128 \ 16 = 136 read requests in all.
        g_intLineCount = c_intShapeDataLength \ 16  ' setup progress
        g_intLineCount += c_intShapeNameLength \ 16
        g_intLineCounter = 0
        g_intStartAddrs = c_intShapesNameAddress + c_intShapeNameLength * g_intShape
        g_intBlockSize = c_intShapeNameLength

        ' Name slots lie below &H10000, so the name is read before any segment record is sent.
        If (False = UploadEEPROM()) Then
            Exit Sub
        End If

        g_intStartAddrs = c_intShapesDataAddress + c_intShapeDataLength * g_intShape
        g_intBlockSize = c_intShapeDataLength

        ' write A as USBA
        ' compute upper segment address
        g_intAddrsUSBA = g_intStartAddrs \ &H10000
        g_intAddrsUSBA = g_intAddrsUSBA * &H1000
        out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
        out_data_buff(1) = g_intAddrsUSBA And &HFF
        out_record_length = 2
        out_load_offset = 0
        out_record_type = recTypes.REC_EXTD_SEG_ADDRS
        strLine = BuildOutstring()

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        If (False = UploadEEPROM()) Then
            Exit Sub
        End If

        AppendInfo(" Done.")

        strLine = c_strEndRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        InfoMessage("Complete.")

        ClearShapeName()

        strName = ""
        g_intStartAddrs = c_intShapesNameAddress + c_intShapeNameLength * g_intShape

        For i = g_intStartAddrs To g_intStartAddrs + c_intShapeNameLength - 1

            intCharacter = g_eeprom(i)

            ' Unlike the file loader, this has no limit on line breaks. Each byte 10 ends a piece
            ' with CR and is kept as the start of the next piece.
            If intCharacter = 10 Then               ' adjust for carriage return (LF)
                AppendShapeName(strName + vbCr)
                strName = ""
            End If

            If intCharacter = 255 Then              ' check end of shape name
                If strName <> "" Then
                    AppendShapeName(strName)
                End If
                Exit For
            End If

            strName += Chr(intCharacter)

        Next

        g_intStartAddrs = c_intShapesDataAddress + c_intShapeDataLength * g_intShape
        g_intPointsMax = GetEEPROMsignedWord16(g_intStartAddrs + 0)

        If (g_intPointsMax = -1) Then             ' no points marker
            InfoMessage("No points")
            g_intPointsMax = 0
            UpdateNudStepMaximum(g_intPointsMax)
            Exit Sub
        End If

        If (g_intPointsMax < 1 Or g_intPointsMax > c_intPointsMax) Then
            ' there should never be less than zero points !!
            InfoMessage("Invalid number of points")
            g_intPointsMax = 0
            UpdateNudStepMaximum(g_intPointsMax)
            Exit Sub
        End If

        ' ok, collect points
        Me.Invoke(New MethodInvoker(AddressOf UpdateRadioButtons))
        ' The mode word at +2 has already been read by UpdateRadioButtons on the UI thread, so the
        ' 8-byte header can now be skipped.
        g_intStartAddrs += 8

        For i = 0 To g_intPointsMax - 1

            g_intPointsX(i) = GetEEPROMsignedWord16(g_intStartAddrs + 0)
            g_intPointsY(i) = GetEEPROMsignedWord16(g_intStartAddrs + 2)
            g_intStartAddrs += 4

        Next

        g_intPointStep = 1
        UpdateNudStepMaximum(g_intPointsMax)
        UpdateNudStepValue(g_intPointStep)
        g_intX = g_intPointsX(g_intPointStep - 1)
        g_intY = g_intPointsY(g_intPointStep - 1)
        nudXdisplay(g_intX)
        nudYdisplay(g_intY)
        ' Invalidate is carried to the UI thread the same way as the other control calls.
        Me.Invoke(New MethodInvoker(AddressOf lblPocketScreen.Invalidate))


    End Sub

    Private Sub DownloadShapeToSweepOk_Click(sender As System.Object, e As System.EventArgs) Handles DownloadShapeToSweepOk.Click

        If ThreadsClear() = False Then
            Exit Sub
        End If

        If (SerialPort1.IsOpen = False) Then
            MsgBox("COM port to Sweeper not open", , "")
            Exit Sub
        End If

        g_intShape = cbbDownloadShape.SelectedIndex

        ClearInfoMessage()
        Progress(0)

        ' The name is copied into g_eeprom here, on the UI thread, because CopyShapeNameToEEPROM
        ' reads the text box. The worker thread then sends it.
        CopyShapeNameToEEPROM(c_intShapesNameAddress + c_intShapeNameLength * g_intShape)

        DownloadShape = New Threading.Thread(AddressOf Me.DownloadShapeTarget)
        DownloadShape.Start()

    End Sub

    ''' <summary>
    ''' Writes the edited shape to one device slot. The point data is laid out in g_eeprom, then the
    ''' name block, an extended segment record and the data block are sent inside a memory type /
    ''' end session, 136 data records in all.
    ''' </summary>
    Private Sub DownloadShapeTarget()

        Dim strLine As String

        InfoMessage("Downloading ...")

        ' guarantee uploadShape is not waiting for ACK
        Try
            SerialPort1.Write(Chr(&H3) & Chr(&H3))
        Catch ex As System.Exception
            InfoMessage("Aborted - COM Port timeout.")
            ComMessage(SerialPort1.PortName & " lost, not ready.")
            Exit Sub
        End Try

        strLine = c_strMemTypeRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        ' The point data is staged before either block goes out, so both the name and the points
        ' are in g_eeprom before the first data record is sent, even though the name block is sent
        ' first.
        g_intStartAddrs = c_intShapesDataAddress + c_intShapeDataLength * g_intShape
        CopyPointDataToEEPROM(g_intStartAddrs)
        g_intLineCount = c_intShapeDataLength \ 16      ' setup progress
        g_intLineCount += c_intShapeNameLength \ 16
        g_intLineCounter = 0
        g_intStartAddrs = c_intShapesNameAddress + c_intShapeNameLength * g_intShape
        g_intBlockSize = c_intShapeNameLength

        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        g_intStartAddrs = c_intShapesDataAddress + c_intShapeDataLength * g_intShape
        g_intBlockSize = c_intShapeDataLength

        ' write A as USBA
        g_intAddrsUSBA = g_intStartAddrs \ &H10000
        g_intAddrsUSBA = g_intAddrsUSBA * &H1000
        out_data_buff(0) = (g_intAddrsUSBA \ c_intPatternDataLength) And &HFF
        out_data_buff(1) = g_intAddrsUSBA And &HFF
        out_record_length = 2
        out_load_offset = 0
        out_record_type = recTypes.REC_EXTD_SEG_ADDRS
        strLine = BuildOutstring()

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If


        If (False = DownloadEEPROM()) Then
            Exit Sub
        End If

        ' terminate feedback dots
        AppendInfo(" Done.")

        strLine = c_strEndRecord

        If (False = SendStrLine(strLine)) Then
            Exit Sub
        End If

        InfoMessage("Complete.")

    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim versionString As String

        ' A deployment version exists only for a network-deployed install, and any other copy shows
        ' its own version. A debugger run shows a fixed label instead.
        If Not System.Diagnostics.Debugger.IsAttached Then
            versionString = If(My.Application.IsNetworkDeployed, My.Application.Deployment.CurrentVersion, My.Application.Info.Version).ToString
        Else
            ' The application is running in Visual Studio.
            versionString = "Debug Mode"
        End If
        MsgBox("STM Programmable Sweep Editor" & vbCrLf & _
            "Version: " & versionString & vbCrLf & _
            "© 2022 Mellalin" & vbCrLf & _
            "All Rights Reserved" & vbCrLf & _
            "mellalin.example", , "About the Application")
    End Sub

End Class

' Stand-in for the sweep controller (the device on the serial port), so that the editor's serial jobs
' run here. It sits on the other end of a pty pair and answers the editor's Intel HEX records: a
' 128 KiB EEPROM (erased, &HFF, at start) and the two flash memories (0 code, 1 bitmaps).
' Usage: SweepController.exe <device>; it prints what it did on its standard output.
Imports System.IO
Imports System.Text

Public Class Controller

    Public Const Product As String = "135-0701-?"
    Public Const ACK As Integer = &HC0
    Public Const NACK_CRC As Integer = &HC1
    Public Const NACK_BADTYPE As Integer = &HC2
    Public Const NACK_MEMTYPE As Integer = &HC3
    Public Const NACK_WRITE_ADDR As Integer = &HC6

    Public Eeprom(&H1FFFF) As Byte
    ''' <summary>Flash memory 0 (code) and 1 (bitmaps), address to byte; a missing address is erased.</summary>
    Public Flash() As Dictionary(Of Integer, Byte) = {New Dictionary(Of Integer, Byte), New Dictionary(Of Integer, Byte)}

    Private memory As Integer = 2
    Private baseAddress As Integer = 0
    Private record As StringBuilder = Nothing

    Public Sub New()
        For i = 0 To Eeprom.Length - 1
            Eeprom(i) = &HFF
        Next
    End Sub

    ''' <summary>Takes one received byte; returns the reply once a whole record is in, else Nothing.</summary>
    Public Function Receive(ByVal b As Integer) As String
        If b = Asc(":") Then
            record = New StringBuilder()
            Return Nothing
        End If
        If record Is Nothing Then Return Nothing     ' bytes before ':' are ignored
        record.Append(Chr(b))
        If record.Length < 2 OrElse Not Uri.IsHexDigit(record(0)) OrElse Not Uri.IsHexDigit(record(1)) OrElse record.Length < 10 + 2 * Convert.ToInt32(record.ToString(0, 2), 16) Then
            Return Nothing
        End If
        Dim text As String = record.ToString()
        record = Nothing
        Try
            Return Answer(text)
        Catch ex As FormatException
            Return Reply(NACK_CRC, 0, "malformed record :" & text)
        End Try
    End Function

    Private Function Answer(ByVal text As String) As String
        Dim bytes(text.Length \ 2 - 1) As Integer
        Dim sum As Integer = 0
        For i = 0 To bytes.Length - 1
            bytes(i) = Convert.ToInt32(text.Substring(2 * i, 2), 16)
            sum += bytes(i)
        Next
        Dim length As Integer = bytes(0)
        Dim offset As Integer = bytes(1) * 256 + bytes(2)
        Dim type As Integer = bytes(3)
        Dim data(length - 1) As Integer
        Array.Copy(bytes, 4, data, 0, length)
        If (sum And &HFF) <> 0 Then Return Reply(NACK_CRC, offset, "bad checksum :" & text)

        Select Case type
            Case &H80
                If data(0) > 2 Then Return Reply(NACK_MEMTYPE, offset, "MEMTYPE " & data(0) & " unknown")
                memory = data(0)
                baseAddress = 0
                Return Reply(ACK, offset, "MEMTYPE " & memory)
            Case &H81
                If data(0) = &HFF AndAlso memory < 2 Then Flash(memory).Clear()
                Return Reply(ACK, offset, "write open, memory " & memory & If(data(0) = &HFF, ", erased", ""))
            Case &H0
                Dim address As Integer = baseAddress + offset
                If memory = 2 AndAlso address + length > Eeprom.Length Then Return Reply(NACK_WRITE_ADDR, offset, "write past EEPROM at " & Hex(address))
                For i = 0 To length - 1
                    If memory = 2 Then Eeprom(address + i) = CByte(data(i)) Else Flash(memory)(address + i) = CByte(data(i))
                Next
                Return Reply(ACK, offset, "wrote " & length & " bytes at " & Hex(address) & " of memory " & memory)
            Case &H2
                baseAddress = (data(0) * 256 + data(1)) * 16
                Return Reply(ACK, offset, "segment base " & Hex(baseAddress))
            Case &H4
                baseAddress = (data(0) * 256 + data(1)) << 16
                Return Reply(ACK, offset, "linear base " & Hex(baseAddress))
            Case &H1
                baseAddress = 0
                Return Reply(ACK, offset, "end")
            Case &H3, &H5
                Return Reply(ACK, offset, "start address")
            Case &H84
                Dim address As Integer = baseAddress + offset
                Dim bytesRead(data(0) - 1) As Integer
                For i = 0 To data(0) - 1
                    If memory = 2 Then
                        bytesRead(i) = Eeprom((address + i) And &H1FFFF)
                    ElseIf Not Flash(memory).TryGetValue(address + i, bytesRead(i)) Then
                        bytesRead(i) = &HFF
                    End If
                Next
                Return Reply(&H0, offset, "read " & data(0) & " bytes at " & Hex(address) & " of memory " & memory, bytesRead)
            Case &HBF
                If length > 0 Then Return Reply(ACK, offset, "product header")
                Return Reply(ACK, offset, "product query", Encoding.ASCII.GetBytes(Product).Select(Function(c) CInt(c)).ToArray())
            Case Else
                Return Reply(NACK_BADTYPE, offset, "record type " & Hex(type) & " unknown")
        End Select
    End Function

    Private Function Reply(ByVal type As Integer, ByVal offset As Integer, ByVal done As String, Optional ByVal data() As Integer = Nothing) As String
        If data Is Nothing Then data = New Integer() {}
        Dim fields As New List(Of Integer) From {data.Length, offset \ 256, offset And &HFF, type}
        fields.AddRange(data)
        fields.Add((-fields.Sum()) And &HFF)
        Console.WriteLine(done & " -> " & Hex(type))
        Return ":" & String.Concat(fields.Select(Function(f) f.ToString("X2")))
    End Function

    ''' <summary>Answers every record that comes in on the device until it closes.</summary>
    Public Sub Serve(ByVal device As String)
        Using input As New FileStream(device, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1),
              output As New FileStream(device, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Dim b As Integer = input.ReadByte()
            While b >= 0
                Dim answer As String = Receive(b)
                If answer IsNot Nothing Then
                    Dim bytes() As Byte = Encoding.ASCII.GetBytes(answer)
                    output.Write(bytes, 0, bytes.Length)
                    output.Flush()
                End If
                b = input.ReadByte()
            End While
        End Using
    End Sub

End Class

Module Program

    Sub Main(ByVal args() As String)
        Console.WriteLine("Sweep controller stand-in on " & args(0))
        Call New Controller().Serve(args(0))
    End Sub

End Module

' Stand-in for Galil's gclib and the motion controller behind it, neither of which can be had
' here. Its controller answers only at this machine, 127.0.0.1 or localhost. It keeps the state
' of one axis in contour mode and answers, from that state, only the commands that Program.vb
' sends. Each command it receives goes to standard error, and GClose writes the axis position on
' a last line.
Public Class gclib
    Private Const BufferSize As Integer = 511
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly segments As New Queue(Of Integer)
    Private dt As Integer
    ' The time, in ms on the clock, up to which the queued segments have played.
    Private played As Double
    Private position As Integer
    Private lastError As String = "0 No error"
    Private open As Boolean

    Public Sub GOpen(address As String)
        If address <> "127.0.0.1" AndAlso address <> "localhost" Then
            Throw New Exception($"no controller answers at {address}")
        End If
        open = True
    End Sub

    ' Answers always come back trimmed, as Program.vb asks for them.
    Public Function GCommand(command As String, trim As Boolean) As String
        Console.Error.WriteLine(command)
        If Not open Then Throw New Exception("no controller is open")
        Play()
        Dim words = command.Split(" "c)
        Select Case words(0)
            Case "SH", "MO"
            Case "CM"
                segments.Clear()
            Case "DT"
                ' Each segment lasts 2^DT ms; a DT of 0 or less holds the buffer.
                dt = Integer.Parse(words(1))
                played = clock.Elapsed.TotalMilliseconds
            Case "CD"
                ' CD 0=0 marks the end of the contour data and queues nothing.
                If words(1) = "0=0" Then Exit Select
                If segments.Count = BufferSize Then Throw Refusal(command, "32 Contour buffer full")
                segments.Enqueue(Integer.Parse(words(1)))
            Case "MG_CM"
                Return Number(BufferSize - segments.Count)
            Case "MG_DT"
                Return Number(dt)
            Case "TC1"
                Return lastError
            Case Else
                Throw Refusal(command, "1 Unrecognized command")
        End Select
        Return ""
    End Function

    Public Sub GClose()
        Play()
        Console.Error.WriteLine($"axis A at {position}")
    End Sub

    ' Plays, in real time while DT is positive, the segments whose time has come.
    Private Sub Play()
        Dim now = clock.Elapsed.TotalMilliseconds
        While dt > 0 AndAlso segments.Count > 0 AndAlso now - played >= 2 ^ dt
            position += segments.Dequeue()
            played += 2 ^ dt
        End While
        If segments.Count = 0 Then played = now
    End Sub

    Private Shared Function Number(value As Integer) As String
        Return FormattableString.Invariant($"{value:0.0000}")
    End Function

    ' The controller answers ? to a command it refuses, and gclib throws.
    Private Function Refusal(command As String, codeAndText As String) As Exception
        lastError = codeAndText
        Return New Exception($"-10000 controller answered ? to {command}")
    End Function
End Class

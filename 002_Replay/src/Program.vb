Imports System.IO
Imports System.Threading

Module Program

    Public Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("Usage: record.exe ADDRESS")
            Return 1
        End If

        Dim g As New gclib
        Dim old_cm As Integer
        Dim exitCode As Integer

        Try
            g.GOpen(args(0))
            g.GCommand("SH A", True)
            g.GCommand("CM A", True)
            g.GCommand("DT -1", True)

            old_cm = CInt(Single.Parse(g.GCommand("MG_CM", True)))

            ' Read contents of positions.txt, line by line
            Try
                Using reader As New StreamReader("positions.txt")
                    Dim prev As Integer?
                    Dim line As String = reader.ReadLine()

                    ' In VB, Nothing compares equal to "", so reading stops at end of file or at
                    ' the first blank line.
                    While line <> Nothing
                        Dim position As Integer = Integer.Parse(line)
                        If Not prev.HasValue Then
                            prev = position
                            line = reader.ReadLine()
                        Else
                            Try
                                ' Each step is the difference between two consecutive recorded
                                ' positions, so 100 then 130 sends CD 30.
                                g.GCommand($"CD {position - prev}", True)
                            Catch ex As Exception
                                ' This branch is the full-buffer case (-10000 with TC1 code 32).
                                ' DT changes from -1 to 1 only the first time, the loop pauses
                                ' 500 ms, then the same step is sent again.
                                If ex.Message.StartsWith("-10000") AndAlso g.GCommand("TC1", True).StartsWith("32") Then
                                    If CInt(Single.Parse(g.GCommand("MG_DT", True))) = -1 Then g.GCommand("DT 1", True)
                                    Thread.Sleep(500)
                                    Continue While
                                Else
                                    Throw
                                End If
                            End Try
                            prev = position
                            line = reader.ReadLine()
                        End If
                    End While
                End Using
            Catch ex As Exception
                ' Any error in the read loop lands here, not only a failed open, and the wait
                ' below still runs.
                Console.WriteLine("Failed to open positions.txt")
                Console.WriteLine(ex.Message)
                exitCode = 1
            End Try

            ' A recording that never filled the buffer is played here. Then waits until _CM climbs
            ' back to the value read before any step was sent, so MO comes only afterwards.
            If CInt(Single.Parse(g.GCommand("MG_DT", True))) = -1 Then g.GCommand("DT 1", True)
            While CInt(Single.Parse(g.GCommand("MG_CM", True))) < old_cm
                Thread.Sleep(500)
            End While

        Catch ex As Exception
            If ex.Message.StartsWith("-10000") Then
                Console.WriteLine(g.GCommand("TC1", True))
            Else
                Console.WriteLine(ex.Message)
            End If
            exitCode = 1
        End Try

        'End contour mode and turn off the motor
        Try
            g.GCommand("CD 0=0", True)
            g.GCommand("MO", True)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            exitCode = 1
        End Try
        g.GClose()

        Return exitCode
    End Function

End Module

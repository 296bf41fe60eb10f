''' <summary>
''' Timing and small numeric helpers. ZMathStartUp starts the clock that tic restarts and toc
''' reads.
''' </summary>
Module ZMath
    Dim clock As Stopwatch

    Public Sub ZMathStartUp()
        clock = Stopwatch.StartNew()
    End Sub
    Public Sub tic()
        clock.Restart()
    End Sub
    ''' <summary>
    ''' Seconds since the last tic.
    ''' </summary>
    Public Function toc() As Double
        Return clock.Elapsed.TotalSeconds
    End Function
    ''' <summary>
    ''' Seconds since the last tic, rounded to digits decimals. Without digits it is not rounded.
    ''' </summary>
    Public Function toc_second(Optional ByVal digits As Integer = -1) As Double
        If digits < 0 Then Return toc()
        Return Math.Round(toc(), digits)
    End Function
    Public Function Less(ByVal a As Integer, ByVal b As Integer) As Integer
        If a < b Then Return a Else Return b
    End Function
End Module

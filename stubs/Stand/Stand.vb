' Stand-in for the balancing stand, the device that streams position and force-sensor samples.
' It plays the wheel, its two magnets and both force sensors on the other end of a pseudo-terminal
' pair (socat), opened like stubs/MSCommLib opens a port. Its console plays the physical world:
'   weight G   lays a test weight of G grams on the wheel (0 takes it off)
'   spin F     turns the wheel at F revolutions per second (0 stops it)
' Arguments: port, unbalance in grams, its angle in degrees, wheel diameter in cm.
' Protocol: byte 0 starts the stream, byte 255 stops it at the end of the current group.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Module Stand
    Private Const TAKT As Double = 1.024 ' ms je Positionssample
    Private Const OFFSET As Double = 1000000 ' Sensor-Nullpunkt in Counts
    Private Const RADLAST As Double = 8000 ' Gewicht des Rads in Gramm
    Private ReadOnly FAKTOR() As Double = {241, 229} ' Counts je Gramm, Sensor 1 und 2

    Private unwucht As Double ' Gramm
    Private alpha As Double ' Grad
    Private radius As Double ' m
    Private gewicht As Double ' Zusatzgewicht in Gramm
    Private drehzahl As Double ' Umdrehungen je Sekunde
    Private laeuft As Boolean
    Private ReadOnly zufall As New Random(1)

    Sub Main(ByVal args() As String)
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        unwucht = Double.Parse(args(1), inv)
        alpha = Double.Parse(args(2), inv)
        radius = Double.Parse(args(3), inv) / 200

        Dim stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & args(0) & " 38400 cs8 -parenb -cstopb raw -echo") With {.UseShellExecute = False})
        stty.WaitForExit()
        Dim leser As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Dim schreiber As New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)

        ' Befehle der Wuchtbock-Software
        Dim befehle As New Thread(
            Sub()
                Do
                    Dim bt As Integer = leser.ReadByte()
                    If bt = 0 Then laeuft = True
                    If bt = 255 Then laeuft = False
                Loop
            End Sub) With {.IsBackground = True}
        befehle.Start()

        Dim strom As New Thread(Sub() Senden(schreiber)) With {.IsBackground = True}
        strom.Start()

        ' Die physikalische Welt, ein Befehl je Zeile
        Dim zeile As String = Console.ReadLine()
        Do While zeile IsNot Nothing
            Dim teile() As String = zeile.Split(" "c)
            If teile.Length = 2 AndAlso teile(0) = "weight" Then gewicht = Double.Parse(teile(1), inv)
            If teile.Length = 2 AndAlso teile(0) = "spin" Then drehzahl = Double.Parse(teile(1), inv)
            zeile = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' Runs the simulated time at its real pace, one group of four samples each 4.096 ms. While
    ''' the stream runs, each group goes out as one 9-byte frame (samples 1 to 3 and both sensors)
    ''' and sample 4 as one byte below 128.
    ''' </summary>
    Private Sub Senden(ByVal schreiber As FileStream)
        Dim uhr As Stopwatch = Stopwatch.StartNew()
        Dim gruppen As Long = 0
        Dim theta As Double = 0 ' Radwinkel in Grad
        Dim pos(3) As Integer
        Dim s(1) As Integer
        Do
            Do While gruppen * 4 * TAKT < uhr.Elapsed.TotalMilliseconds
                For n As Integer = 0 To 3
                    pos(n) = Positionssensor(theta)
                    If n = 0 Then
                        For k As Integer = 0 To 1
                            s(k) = OFFSET + FAKTOR(k) * (RADLAST / 2 + gewicht / 2) +
                                FAKTOR(k) * (unwucht / 2) * (2 * Math.PI * drehzahl) ^ 2 * radius / 9.81 * Math.Cos((theta - alpha) * Math.PI / 180) +
                                zufall.Next(-100, 101)
                        Next
                    End If
                    theta = (theta + 360 * drehzahl * TAKT / 1000) Mod 360
                Next
                If laeuft Then
                    Dim frame() As Byte = {pos(0) Or 128, s(0) >> 16, s(1) >> 16,
                        pos(1) Or 128, (s(0) >> 8) And 255, (s(1) >> 8) And 255,
                        pos(2) Or 128, s(0) And 255, s(1) And 255, pos(3)}
                    schreiber.Write(frame, 0, frame.Length)
                End If
                gruppen += 1
            Loop
            schreiber.Flush()
            Thread.Sleep(2)
        Loop
    End Sub

    ' Grüner Magnet bei 0°, zweiter Magnet bei 180°, je +-10°
    Private Function Positionssensor(ByVal theta As Double) As Integer
        If theta <= 10 Or theta >= 350 Then Return 120
        If theta >= 170 And theta <= 190 Then Return 8
        Return 64
    End Function
End Module

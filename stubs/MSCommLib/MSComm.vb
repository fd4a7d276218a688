' Stand-in for the MSComm serial-port ActiveX control (MSCOMM32.OCX), which has no build for Mono.
' Only the members MainForm calls. PortOpen = True opens "COM" & CommPort in the working folder as
' a file (on Linux a link to the serial device, e.g. ln -s /dev/ttyUSB0 COM0) and sets the line
' with stty. A background thread fills the control's own input buffer; OnComm is raised on the UI
' thread from a Windows Forms timer, as the control raises it on the form's thread.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

Public Enum CommEventConstants
    comEventOverrun = 1006
    comEventRxOver = 1008
End Enum

Public Enum OnCommConstants
    comEvReceive = 2
End Enum

Public Class MSComm
    Public Event OnComm()

    Public Property CommPort As Short = 1
    Public Property Settings As String = "9600,N,8,1"
    Public Property InBufferSize As Short = 1024
    Public Property RThreshold As Short
    Public Property InputLen As Short

    ' Bytes und Zeichen wie Chr und Asc: ANSI-Codepage der aktuellen Kultur
    Private ReadOnly kodierung As Encoding = Encoding.GetEncoding(CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
    Private ReadOnly puffer As New List(Of Byte)
    Private WithEvents takt As New Windows.Forms.Timer With {.Interval = 10}
    Private leser As FileStream
    Private schreiber As FileStream
    Private empfaenger As Thread
    Private offen As Boolean
    Private ueberlauf As Boolean
    Private gemeldet As Boolean
    Private ereignis As Short

    Public ReadOnly Property CommEvent As Short
        Get
            Return ereignis
        End Get
    End Property

    Public ReadOnly Property InBufferCount As Short
        Get
            SyncLock puffer
                Return puffer.Count
            End SyncLock
        End Get
    End Property

    Public Property PortOpen As Boolean
        Get
            Return offen
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Oeffnen()
            Else
                offen = False
                takt.Enabled = False
                empfaenger.Join()
                leser.Close()
                schreiber.Close()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns and removes InputLen characters, or all that is buffered when InputLen is 0.
    ''' </summary>
    Public ReadOnly Property Input As String
        Get
            SyncLock puffer
                Dim anz As Integer = puffer.Count
                If InputLen > 0 Then anz = Math.Min(anz, InputLen)
                Dim text As String = kodierung.GetString(puffer.GetRange(0, anz).ToArray())
                puffer.RemoveRange(0, anz)
                Return text
            End SyncLock
        End Get
    End Property

    Public WriteOnly Property Output As String
        Set(ByVal value As String)
            Dim bytes() As Byte = kodierung.GetBytes(value)
            schreiber.Write(bytes, 0, bytes.Length)
            schreiber.Flush()
        End Set
    End Property

    Private Sub Oeffnen()
        Dim port As String = "COM" & CommPort
        ' Settings wie "38400,N,8,1": Baud, Parität, Datenbits, Stoppbits
        Dim teile() As String = Settings.Split(","c)
        Dim paritaet As String = " -parenb"
        If teile(1) = "E" Then paritaet = " parenb -parodd"
        If teile(1) = "O" Then paritaet = " parenb parodd"
        Dim stopp As String = If(teile(3) = "2", " cstopb", " -cstopb")
        ' min 0 time 1: ein Lesen kehrt nach 0,1 s auch ohne Daten zurück, so endet der Thread beim Schliessen
        Dim stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & port & " " & teile(0) & " cs" & teile(2) & paritaet & stopp & " raw -echo min 0 time 1") With {.UseShellExecute = False})
        stty.WaitForExit()
        If stty.ExitCode <> 0 Then Throw New IOException("Port " & port & " lässt sich nicht einstellen")

        leser = New FileStream(port, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        schreiber = New FileStream(port, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        SyncLock puffer
            puffer.Clear()
        End SyncLock
        ueberlauf = False
        offen = True
        empfaenger = New Thread(AddressOf Empfangen) With {.IsBackground = True}
        empfaenger.Start()
        takt.Enabled = True
    End Sub

    Private Sub Empfangen()
        Dim block(4095) As Byte
        Dim anz As Integer
        Do While offen
            anz = leser.Read(block, 0, block.Length)
            SyncLock puffer
                If anz > 0 Then gemeldet = False
                For i As Integer = 0 To anz - 1
                    ' Was über InBufferSize hinausgeht, geht verloren
                    If puffer.Count < InBufferSize Then puffer.Add(block(i)) Else ueberlauf = True
                Next
            End SyncLock
        Loop
    End Sub

    Private Sub takt_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles takt.Tick
        If ueberlauf Then
            ueberlauf = False
            ereignis = CommEventConstants.comEventRxOver
            RaiseEvent OnComm()
        End If
        ' Einmal melden, wenn nach neuen Zeichen InBufferCount RThreshold erreicht; RThreshold 0 meldet nie
        If RThreshold > 0 AndAlso InBufferCount >= RThreshold AndAlso Not gemeldet Then
            gemeldet = True
            ereignis = OnCommConstants.comEvReceive
            RaiseEvent OnComm()
        End If
    End Sub
End Class

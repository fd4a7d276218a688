Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Alle Tests teilen Arbeitsordner und Oberfläche, also nacheinander
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hilfen der Tests: MainForm auf einem eigenen UI-Thread in einem leeren Arbeitsordner, ein
''' Beantworter für die modalen Boxen, das Stand-Ende eines socat-Pseudo-Terminal-Paars und
''' künstliche Messdaten.
''' </summary>
Friend Module Hilfen
    Public Const KS1 As Double = 241
    Public Const KS2 As Double = 229
    Public Const START As Integer = 0
    Public Const STOPP As Integer = 255

    ''' <summary>
    ''' Startet MainForm wie das Programm, mit stand ein socat-Paar COM0/stand, kal als Inhalt von
    ''' Wuchtbock.kal, eingaben als Antworten auf InputBox und Dateidialoge. Am Ende wird das Fenster
    ''' geschlossen.
    ''' </summary>
    Sub MitForm(ByVal stand As Boolean, ByVal kal As String, ByVal eingaben() As String, ByVal test As Action(Of MainForm, Ende, Dialoge))
        Dim fehler As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Try
                    ' Texte und Zahleneingaben des Programms sind deutsch
                    Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                    Using e As New Ende(stand), d As New Dialoge(eingaben)
                        If kal IsNot Nothing Then File.WriteAllText("Wuchtbock.kal", kal)
                        Dim f As New MainForm()
                        f.Show()
                        Try
                            test(f, e, d)
                        Finally
                            f.Close()
                        End Try
                    End Using
                Catch ex As Exception
                    fehler = ex
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        If Not ui.Join(60000) Then Throw New TimeoutException("Oberfläche hängt")
        If fehler IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(fehler).Throw()
    End Sub

    Function Feld(ByVal f As MainForm, ByVal name As String) As Object
        Dim art As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim fi As FieldInfo = If(GetType(MainForm).GetField(name, art), GetType(MainForm).GetField("_" & name, art))
        Return fi.GetValue(f)
    End Function

    Function Zustand(ByVal f As MainForm) As Integer
        Return CInt(Feld(f, "zustand"))
    End Function

    ' Pumpt Nachrichten, bis die Bedingung gilt
    Sub Warten(ByVal bedingung As Func(Of Boolean))
        Dim uhr As Stopwatch = Stopwatch.StartNew()
        Do Until bedingung()
            If uhr.ElapsedMilliseconds > 15000 Then Throw New TimeoutException()
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    ' Verbindet über einen Port-Eintrag (COM0), bei Bedarf dem der Liste hinzugefügt
    Sub Verbinden(ByVal f As MainForm)
        If f.C_COMPorts.Items.Count = 1 Then f.C_COMPorts.Items.Add("COM0")
        f.C_COMPorts.SelectedIndex = 1
        f.B_Connect.PerformClick()
    End Sub

    ''' <summary>
    ''' Verbinden, OK mit dem Durchmesser, dann "Starten" und OK (Leerlauf, Zustand 4) oder
    ''' "Überspringen" und OK (Radmessung, Zustand 9): das Programm sendet START.
    ''' </summary>
    Sub LaufStarten(ByVal f As MainForm, ByVal e As Ende, ByVal zustand As Integer)
        Verbinden(f)
        f.B_Pos.PerformClick()
        If zustand = 4 Then f.B_Pos.PerformClick() Else f.B_Neg.PerformClick()
        f.B_Pos.PerformClick()
        Assert.Equal(zustand, Hilfen.Zustand(f))
        Assert.Equal(START, e.Empfangen())
    End Sub

    ' Der Stand liefert einen Block; das Programm kommt in den Folgezustand und sendet STOPP
    Sub Liefern(ByVal f As MainForm, ByVal e As Ende, ByVal block() As Byte, ByVal folgezustand As Integer)
        e.Senden(block)
        Warten(Function() Zustand(f) = folgezustand)
        Assert.Equal(STOPP, e.Empfangen())
    End Sub

    ''' <summary>
    ''' Positionssample i (1,024 ms) eines 42-cm-Rads mit drehzahl U/s und gramm Unwucht bei
    ''' winkel Grad, mit zusatz Gramm Zusatzgewicht: Position, Sensor 1, Sensor 2.
    ''' </summary>
    Function Probe(ByVal i As Integer, ByVal drehzahl As Double, ByVal gramm As Double, ByVal winkel As Double, ByVal zusatz As Double) As Integer()
        Dim theta As Double = (360 * drehzahl * i * 0.001024) Mod 360
        Dim pos As Integer = If(theta <= 10 Or theta >= 350, 120, If(theta >= 170 And theta <= 190, 8, 64))
        Dim kraft As Double = gramm / 2 * (2 * Math.PI * drehzahl) ^ 2 * 0.21 / 9.81 * Math.Cos((theta - winkel) * Math.PI / 180)
        Return {pos, CInt(1000000 + KS1 * (4000 + zusatz / 2 + kraft)), CInt(1000000 + KS2 * (4000 + zusatz / 2 + kraft))}
    End Function

    ' Gruppen von vier Samples wie vom Stand: 9-Byte-Frame, dann ein Positionsbyte
    Function Block(ByVal gruppen As Integer, ByVal drehzahl As Double, ByVal gramm As Double, ByVal winkel As Double, ByVal zusatz As Double) As Byte()
        Dim b As New List(Of Byte)
        For g As Integer = 0 To gruppen - 1
            Dim p() As Integer = Enumerable.Range(4 * g, 4).Select(Function(i) Probe(i, drehzahl, gramm, winkel, zusatz)(0)).ToArray()
            Dim s() As Integer = Probe(4 * g, drehzahl, gramm, winkel, zusatz)
            b.AddRange({p(0) Or 128, s(1) >> 16, s(2) >> 16, p(1) Or 128, (s(1) >> 8) And 255, (s(2) >> 8) And 255, p(2) Or 128, s(1) And 255, s(2) And 255, p(3)})
        Next
        Return b.Select(Function(x) CByte(x)).ToArray()
    End Function

    ' Eine .kwd-Datei mit 800 Gruppen bei 1,5 U/s und den Faktoren 241/229
    Sub Kwd(ByVal pfad As String, ByVal gramm As Double, ByVal winkel As Double)
        Dim z As New List(Of String) From {"1.0:KWD Test", "241", "229", "Positionssensor"}
        z.AddRange(Enumerable.Range(0, 3200).Select(Function(i) Probe(i, 1.5, gramm, winkel, 0)(0).ToString()))
        z.Add("Messsensoren")
        For i As Integer = 0 To 3199 Step 4
            Dim s() As Integer = Probe(i, 1.5, gramm, winkel, 0)
            z.Add(i & "|" & s(1) & "|" & s(2))
        Next
        z.Add("End")
        File.WriteAllLines(pfad, z)
    End Sub

    ' File + Connect, Datei wählen, OK, Durchmesser (aus den Eingaben): Zustand 10
    Sub DateiAuswerten(ByVal f As MainForm)
        f.C_COMPorts.SelectedIndex = 0
        f.B_Connect.PerformClick()
        f.B_Pos.PerformClick()
    End Sub
End Module

''' <summary>
''' Ein leerer Arbeitsordner, immer derselbe (Monos Dateidialog merkt sich den letzten Ordner);
''' mit stand das socat-Paar COM0 (Programm) und stand (Test).
''' </summary>
Friend Class Ende
    Implements IDisposable
    Private ReadOnly alt As String = Environment.CurrentDirectory
    Private ReadOnly ordner As String = Path.Combine(Path.GetTempPath(), "Wuchtbock.Tests")
    Private ReadOnly socat As Process
    Private ReadOnly leser As FileStream
    Private ReadOnly schreiber As FileStream

    Sub New(ByVal stand As Boolean)
        ' Findet Monos Dateidialog seinen letzten Ordner nicht, nimmt er den Desktop, der da sein muss
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        If Directory.Exists(ordner) Then Directory.Delete(ordner, True)
        Directory.CreateDirectory(ordner)
        Environment.CurrentDirectory = ordner
        If Not stand Then Return
        socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM0 pty,raw,echo=0,link=stand") With {.UseShellExecute = False})
        Warten(Function() File.Exists("COM0") And File.Exists("stand"))
        Process.Start(New ProcessStartInfo("stty", "-F stand raw -echo min 0 time 1") With {.UseShellExecute = False}).WaitForExit()
        leser = New FileStream("stand", FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        schreiber = New FileStream("stand", FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
    End Sub

    ' Das nächste Byte vom Programm, -1 nach 2 s ohne
    Function Empfangen() As Integer
        Dim b(0) As Byte
        For i As Integer = 1 To 20
            If leser.Read(b, 0, 1) = 1 Then Return b(0)
        Next
        Return -1
    End Function

    Sub Senden(ByVal bytes() As Byte)
        schreiber.Write(bytes, 0, bytes.Length)
        schreiber.Flush()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        If socat IsNot Nothing Then
            leser.Close()
            schreiber.Close()
            socat.Kill()
            socat.WaitForExit()
        End If
        Environment.CurrentDirectory = alt
    End Sub
End Class

''' <summary>
''' Beantwortet jede Box auf dem UI-Thread wie ein Benutzer: MsgBox mit OK (ihr Text kommt in
''' Meldungen), InputBox und Dateidialoge mit der nächsten Eingabe und OK, Save oder Open; die
''' Eingabe Nothing bricht mit Cancel ab.
''' </summary>
Friend Class Dialoge
    Implements IDisposable
    Public ReadOnly Meldungen As New List(Of String)
    Public ReadOnly Eingaben As New Queue(Of String)
    Private ReadOnly erledigt As New HashSet(Of Form)
    Private WithEvents takt As New Windows.Forms.Timer With {.Interval = 20}

    Sub New(ByVal eingaben() As String)
        For Each e As String In eingaben
            Me.Eingaben.Enqueue(e)
        Next
        takt.Start()
    End Sub

    Private Sub takt_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles takt.Tick
        ' Monos Dateidialoge kommen als dieselbe Form wieder
        erledigt.RemoveWhere(Function(b) Not b.Visible)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf box Is MainForm OrElse Not box.Visible OrElse Not erledigt.Add(box) Then Continue For
            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim knoepfe() As String = {"OK", "Save", "Open"}
            If text IsNot Nothing Then
                Meldungen.Add(text.GetValue(box))
            ElseIf Eingaben.Count > 0 AndAlso Eingaben.Peek() Is Nothing Then
                Eingaben.Dequeue()
                knoepfe = {"Cancel"}
            ElseIf Eingaben.Count > 0 Then
                ' InputBox: das Textfeld; Dateidialog: das Namensfeld, mit vollem Pfad
                Dim feld As Control = box.Controls.Cast(Of Control)().First(Function(c) TypeOf c Is TextBox Or (c.GetType() Is GetType(ComboBox) AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown))
                feld.Text = If(TypeOf feld Is ComboBox, Path.GetFullPath(Eingaben.Peek()), Eingaben.Peek())
                Eingaben.Dequeue()
            End If
            ' Erst nach diesem Tick klicken, damit eine Box, die der Klick öffnet, auch beantwortet wird;
            ' danach ist sie erledigt, auch wenn sie ohne Tick dazwischen wiederkommt
            Dim knopf As Button = box.Controls.OfType(Of Button)().First(Function(b) knoepfe.Contains(b.Text))
            box.BeginInvoke(New Action(Sub()
                                           knopf.PerformClick()
                                           erledigt.Remove(box)
                                       End Sub))
        Next
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        takt.Dispose()
    End Sub
End Class

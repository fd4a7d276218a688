Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Ein kurzer Test je Job aus shared/jobs.md, durch MainForm wie das Programm es zusammenfügt.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Runs with no stand and no Wuchtbock.kal in the freshly emptied folder. The program reports
    ''' "Ladefehler" once and keeps its built-in factors, which the test expects to equal KS1 = 241
    ''' and KS2 = 229.
    ''' </summary>
    <Fact> Sub J1_Start()
        MitForm(False, Nothing, {},
            Sub(f, e, d)
                Assert.Equal("File", f.C_COMPorts.Items(0))
                ' After the fixed first entry "File", the list must hold exactly the system's
                ' serial port names, in the order GetPortNames returns them.
                Assert.Equal(IO.Ports.SerialPort.GetPortNames(), f.C_COMPorts.Items.Cast(Of String)().Skip(1))
                Assert.True(f.B_Connect.Enabled)
                Assert.False(f.B_Pos.Enabled Or f.B_Neg.Enabled)
                Assert.Contains("6: Connecten", f.T_Anweisung.Text)
                Assert.Equal("T.b.d.", f.L_Gramm.Text)
                Assert.Equal({"Ladefehler"}, d.Meldungen)
                Assert.Equal(KS1, Feld(f, "KalibS1"))
                Assert.Equal(KS2, Feld(f, "KalibS2"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Dialoge answers the file dialog with "mess.kwd" and the diameter InputBox with "42,0", a
    ''' de-DE comma. Kwd writes 12 g of unbalance at 30°, so the expected angle 205..215 is 30 + 180
    ''' = 210, the opposite side.
    ''' </summary>
    <Fact> Sub J2_Datei_auswerten()
        MitForm(False, Nothing, {"mess.kwd", "42,0"},
            Sub(f, e, d)
                Kwd("mess.kwd", 12, 30)
                DateiAuswerten(f)
                Assert.Equal(10, Zustand(f))
                Assert.InRange(CDbl(f.L_Gramm.Text), 11.4, 12.6)
                Assert.InRange(CDbl(f.L_Grad.Text), 205, 215)
                ' Probe puts gramm / 2 on each sensor, so sensor 1 alone should show 12 / 2 = 6 g,
                ' within ±5 %.
                Assert.InRange(CDbl(f.L_S1Gramm.Text.Split(" "c)(0)), 5.7, 6.3)
                Assert.NotNull(f.P_Pos.Image)
                Assert.NotNull(f.P_S2.Image)
            End Sub)
    End Sub

    ''' <summary>
    ''' From state 10, B_Pos goes to 11, B_Pos shows the turning instruction, B_Pos goes to 13, and
    ''' B_Neg returns to 0.
    ''' </summary>
    <Fact> Sub J3_Gewichte_anbringen()
        MitForm(False, Nothing, {"mess.kwd", "42,0"},
            Sub(f, e, d)
                Kwd("mess.kwd", 12, 30)
                DateiAuswerten(f)
                f.B_Pos.PerformClick()
                Assert.Equal(11, Zustand(f))
                f.B_Pos.PerformClick()
                ' For example, with L_Grad "210" the instruction must say 210° with the direction
                ' of rotation, or 360 - 210 = 150° against it.
                Assert.Contains("um angezeigte " & f.L_Grad.Text & "° in Drehrichtung bzw. um " & (360 - CInt(f.L_Grad.Text)) & "° gegen", f.T_Anweisung.Text)
                f.B_Pos.PerformClick()
                Assert.Equal(13, Zustand(f))
                Assert.Contains("Klebegewichte (" & f.L_Gramm.Text & "g)", f.T_Anweisung.Text)
                f.B_Neg.PerformClick()
                Assert.Equal(0, Zustand(f))
            End Sub)
    End Sub

    ''' <summary>
    ''' Inputs are consumed in order: the first evaluation takes "mess.kwd" and "42,0", the save
    ''' dialog takes "neu.kwd", and the reload takes "neu.kwd" again and then "42,0".
    ''' </summary>
    <Fact> Sub J4_Messung_speichern()
        MitForm(False, Nothing, {"mess.kwd", "42,0", "neu.kwd", "neu.kwd", "42,0"},
            Sub(f, e, d)
                Kwd("mess.kwd", 12, 30)
                DateiAuswerten(f)
                Dim ergebnis As String = f.L_Gramm.Text & f.L_Grad.Text & f.L_S2Grad.Text
                ' Rechtsklick auf das Positionsdiagramm
                GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.P_Pos, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
                ' The save dialog is modal, and the Dialoge timer answers it inside that modal
                ' loop, so neu.kwd already exists once Invoke returns.
                Dim zeilen() As String = File.ReadAllLines("neu.kwd")
                ' Kopf, Faktoren, Positionswerte, "Messsensoren", Index|Sensor1|Sensor2, "End" wie geladen
                Assert.Equal("1.0:KWD - Datenfile einer Wuchtbock-Messung", zeilen(0))
                ' Only the header line may differ; every later line must match the loaded file
                ' exactly.
                Assert.Equal(File.ReadAllLines("mess.kwd").Skip(1), zeilen.Skip(1))
                ' J2 lädt sie wieder: dasselbe Ergebnis
                f.B_Connect.PerformClick()
                DateiAuswerten(f)
                Assert.Equal(ergebnis, f.L_Gramm.Text & f.L_Grad.Text & f.L_S2Grad.Text)
            End Sub)
    End Sub

    ''' <summary>
    ''' Inputs are the diameter "42,0" and the test weight "10,0". The idle block carries no extra
    ''' weight; the second block adds zusatz / 2 = 5 g per sensor, which is 5 × 241 = 1205 counts,
    ''' giving 1205 / 5 = 241 back.
    ''' </summary>
    <Fact> Sub J5_Kalibrieren()
        MitForm(True, Nothing, {"42,0", "10,0"},
            Sub(f, e, d)
                LaufStarten(f, e, 4)
                Liefern(f, e, Block(320, 0, 0, 0, 0), 5)
                ' Zusatzgewicht auflegen
                f.B_Pos.PerformClick()
                Assert.Equal(START, e.Empfangen())
                Liefern(f, e, Block(320, 0, 0, 0, 10), 7)
                Assert.Contains("Ermittelte Werte sind 241,0 und 229,0.", f.T_Anweisung.Text)
                Assert.NotNull(f.P_S1.Image)
                Assert.Equal({"Wuchtbock Kalibrierungsfile", "241", "229"}, File.ReadAllLines("Wuchtbock.kal"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Uses the same data as J2 but over the port. 800 groups are 3200 samples of 1.024 ms, about
    ''' 4.9 turns at 1.5 U/s. "Ladefehler" as the only message means no sync error and no overrun.
    ''' </summary>
    <Fact> Sub J6_Rad_messen()
        MitForm(True, Nothing, {"42,0"},
            Sub(f, e, d)
                LaufStarten(f, e, 9)
                Liefern(f, e, Block(800, 1.5, 12, 30, 0), 10)
                Assert.InRange(CDbl(f.L_Gramm.Text), 11.4, 12.6)
                Assert.InRange(CDbl(f.L_Grad.Text), 205, 215)
                Assert.Equal({"Ladefehler"}, d.Meldungen)
            End Sub)
    End Sub

    ''' <summary>
    ''' From state 4, B_Pos aborts to 3 and sends STOPP. B_Neg goes to 8, Connect closes the port,
    ''' and closing the form after reconnecting must close it again.
    ''' </summary>
    <Fact> Sub J7_Abbrechen_Ueberspringen_Trennen_Schliessen()
        MitForm(True, Nothing, {"42,0"},
            Sub(f, e, d)
                LaufStarten(f, e, 4)
                f.B_Pos.PerformClick()
                Assert.Equal(3, Zustand(f))
                Assert.Equal(STOPP, e.Empfangen())
                f.B_Neg.PerformClick()
                Assert.Equal(8, Zustand(f))
                f.B_Connect.PerformClick()
                Assert.False(Feld(f, "MSComm1").PortOpen)
                Assert.False(f.B_Pos.Enabled Or f.B_Neg.Enabled)
                Assert.True(f.C_COMPorts.Enabled)
                Verbinden(f)
                f.Close()
                Assert.False(Feld(f, "MSComm1").PortOpen)
            End Sub)
    End Sub

    ''' <summary>
    ''' At 1200 × 900 both sensor plots must be equally tall with a 23-pixel gap, and the S2 image
    ''' must be redrawn at its box's size.
    ''' </summary>
    <Fact> Sub J8_Fenstergroesse()
        MitForm(False, Nothing, {"mess.kwd", "42,0"},
            Sub(f, e, d)
                Kwd("mess.kwd", 12, 30)
                DateiAuswerten(f)
                f.WindowState = FormWindowState.Normal
                f.Size = New Drawing.Size(1200, 900)
                Assert.Equal(f.P_S1.Height, f.P_S2.Height)
                Assert.Equal(f.P_S1.Bottom + 23, f.P_S2.Top)
                Assert.Equal(f.Label5.Bottom + 10, f.L_S2Gramm.Top)
                Assert.Equal(f.P_S2.Size, f.P_S2.Image.Size)
            End Sub)
    End Sub
End Class

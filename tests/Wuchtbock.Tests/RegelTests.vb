Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Xunit

''' <summary>
''' Die Regeln, auf denen die Jobs stehen: Rahmendekoder, Dateiformate, Zweige der
''' Zustandsmaschine, ungültige Eingaben und das Ergebnis.
''' </summary>
Public Class RegelTests
    <Fact> Sub Dekoder_Einzelbytes_Frames_Synchronisationsfehler()
        MitForm(True, Nothing, {"42,0"},
            Sub(f, e, d)
                LaufStarten(f, e, 4)
                ' Frame, Einzelbyte, Frame mit fehlendem Hochbit an Byte 4, Rest Einzelbytes 0
                Dim b(3199) As Byte
                ' The frame's low seven bits give positions 5, 6 and 7, then 9. Sensor 1 is
                ' 1·65536 + 3·256 + 5 = 66309 and sensor 2 is 2·65536 + 4·256 + 6 = 132102. The
                ' second frame has 2 where a high-bit byte belongs.
                Dim anfang() As Byte = {133, 1, 2, 134, 3, 4, 135, 5, 6, 9, 129, 0, 0, 2, 0, 0, 131, 0, 0}
                anfang.CopyTo(b, 0)
                e.Senden(b)
                Warten(Function() Zustand(f) = 5)
                ' The 19 leading bytes yield 7 positions and each of the remaining 3181 zero bytes
                ' yields one more. The last 8 are dropped, so the length is 7 + 3181 - 8.
                Assert.Equal(New Byte() {5, 6, 7, 9, 1, 2, 3, 0}, CType(Feld(f, "DataPos"), Byte()).Take(8))
                ' Die letzten 8 Zeichen fallen weg
                Assert.Equal(7 + 3200 - 19 - 8, CType(Feld(f, "DataPos"), Byte()).Length)
                Dim mess As Array = Feld(f, "DataMess")
                Assert.Equal(2, mess.Length)
                Assert.Equal({0, 66309, 132102}, Werte(mess.GetValue(0)))
                Assert.Equal({4, 0, 0}, Werte(mess.GetValue(1)))
                ' The idle value is the mean of the two sensor-1 readings: (66309 + 0) / 2.
                Assert.Equal(66309 / 2, Feld(f, "LeerS1"))
                Assert.Contains("Es gab Synchronistaionsfehler. Messung evtl. fehlerhaft.", d.Meldungen)
            End Sub)
    End Sub

    ' Index, Sensor1, Sensor2 eines Messdatums
    Private Shared Function Werte(ByVal datum As Object) As Integer()
        ' Reads the public fields Index, Sensor1 and Sensor2 of one measurement value by
        ' reflection.
        Return {"Index", "Sensor1", "Sensor2"}.Select(Function(n) CInt(datum.GetType().GetField(n).GetValue(datum))).ToArray()
    End Function

    ''' <summary>
    ''' Block(820) is 820 × 10 = 8200 bytes, more than the 8100 named in the test's comment. The
    ''' sleep lets the receiving thread overflow the buffer before OnComm runs, yet the measurement
    ''' still reaches 10.
    ''' </summary>
    <Fact> Sub Pufferueberlauf_meldet_RxOver()
        MitForm(True, Nothing, {"42,0"},
            Sub(f, e, d)
                LaufStarten(f, e, 9)
                ' Mehr als InBufferSize (8100), bevor das Programm Nachrichten verarbeitet
                e.Senden(Block(820, 1.5, 12, 30, 0))
                Thread.Sleep(500)
                Warten(Function() Zustand(f) = 10)
                Assert.Contains("RxOver", d.Meldungen)
            End Sub)
    End Sub

    ''' <summary>
    ''' Each MitForm gets a fresh folder. "240,5" is read as 240.5 under de-DE. A foreign header is
    ''' rejected, and the factors stay 241/229.
    ''' </summary>
    <Fact> Sub Kalibrierdatei_gueltig_und_fremd_Messdatei_fremd()
        MitForm(False, "Wuchtbock Kalibrierungsfile" & vbLf & "240,5" & vbLf & "230,25" & vbLf, {},
            Sub(f, e, d)
                Assert.Empty(d.Meldungen)
                Assert.Equal(240.5, Feld(f, "KalibS1"))
                Assert.Equal(230.25, Feld(f, "KalibS2"))
            End Sub)
        MitForm(False, "Fremd" & vbLf & "1" & vbLf & "2" & vbLf, {"fremd.kwd"},
            Sub(f, e, d)
                Assert.Equal({"Unbekanntes Fileformat"}, d.Meldungen)
                Assert.Equal(241.0, Feld(f, "KalibS1"))
                Assert.Equal(229.0, Feld(f, "KalibS2"))
                File.WriteAllLines("fremd.kwd", {"Fremd", "1", "2"})
                ' "File" is still selected, so Connect opens the file dialog, and the queued
                ' "fremd.kwd" answers it.
                f.B_Connect.PerformClick()
                Warten(Function() d.Meldungen.Count = 2)
                Assert.Equal("Unbekanntes Fileformat", d.Meldungen(1))
                Assert.Equal(241.0, Feld(f, "KalibS1"))
            End Sub)
    End Sub

    ''' <summary>
    ''' The Nothing input cancels the dialog; the other two rounds load kurz.kwd and leer.kwd. Only
    ''' one of those files yields "Lesefehler", while "Ladefehler" comes from the missing kal file
    ''' at startup.
    ''' </summary>
    <Fact> Sub Datei_abgebrochen_unlesbar_leer()
        ' Nichts geladen: wieder getrennt, OK bleibt aus, statt einer Auswertung ohne Daten
        MitForm(False, Nothing, {Nothing, "kurz.kwd", "leer.kwd"},
            Sub(f, e, d)
                File.WriteAllLines("kurz.kwd", {"1.0:KWD Test", "241", "229", "Positionssensor", "64"})
                File.WriteAllLines("leer.kwd", {"1.0:KWD Test", "241", "229", "Positionssensor", "Messsensoren", "End"})
                For i As Integer = 1 To 3
                    DateiAuswerten(f)
                    Assert.Equal(0, Zustand(f))
                    Assert.Equal("Connect", f.B_Connect.Text)
                    Assert.False(f.B_Pos.Enabled)
                Next
                Assert.Equal({"Ladefehler", "Lesefehler"}, d.Meldungen)
            End Sub)
    End Sub

    ''' <summary>
    ''' Traced from 10: 11, 10, 11, 12, 10, 11, 12, 13, 10, 0, 10, 0. From state 0, B_Pos leads
    ''' straight back to 10 without a port.
    ''' </summary>
    <Fact> Sub Zustaende_ohne_Port()
        MitForm(False, Nothing, {"mess.kwd", "42,0", "42,0"},
            Sub(f, e, d)
                Kwd("mess.kwd", 12, 30)
                DateiAuswerten(f)
                Dim folge As New Collections.Generic.List(Of Integer)
                For Each knopf As Windows.Forms.Button In {f.B_Pos, f.B_Neg, f.B_Pos, f.B_Pos, f.B_Neg, f.B_Pos, f.B_Pos, f.B_Pos, f.B_Pos, f.B_Neg, f.B_Pos, f.B_Neg}
                    knopf.PerformClick()
                    folge.Add(Zustand(f))
                Next
                ' Ohne Port führen Abbrechen, Kontrollmessung und Wiederholen zu 10 oder 0 statt 8
                Assert.Equal({11, 10, 11, 12, 10, 11, 12, 13, 10, 0, 10, 0}, folge)
            End Sub)
    End Sub

    ''' <summary>
    ''' Connect and B_Pos reach 2, and B_Neg skips to 8. Each round then starts from 8, measures to
    ''' 10 and must return to 8; a final B_Neg from 8 gives 0.
    ''' </summary>
    <Fact> Sub Zustaende_mit_Port()
        MitForm(True, Nothing, {"42,0"},
            Sub(f, e, d)
                Verbinden(f)
                f.B_Pos.PerformClick()
                Assert.Equal(2, Zustand(f))
                f.B_Neg.PerformClick()
                Assert.Equal(8, Zustand(f))
                ' Nach einer Messung (10): Wiederholen; Sieht gut aus, Abbrechen (11);
                ' Sieht gut aus, OK, OK, Kontrollmessung starten (13): jedes Mal zurück zu 8
                For Each klicks As Windows.Forms.Button() In {({f.B_Neg}), ({f.B_Pos, f.B_Neg}), ({f.B_Pos, f.B_Pos, f.B_Pos, f.B_Pos})}
                    f.B_Pos.PerformClick()
                    Assert.Equal(START, e.Empfangen())
                    Liefern(f, e, Block(800, 1.5, 12, 30, 0), 10)
                    For Each knopf As Windows.Forms.Button In klicks
                        knopf.PerformClick()
                    Next
                    Assert.Equal(8, Zustand(f))
                Next
                f.B_Neg.PerformClick()
                Assert.Equal(0, Zustand(f))
            End Sub)
    End Sub

    ''' <summary>
    ''' "abc" falls back to 42 cm, which is radius 0.21 m, compared to 9 decimal places. "x" falls
    ''' back to 10 g, which matches the block's 10 g, so the factor is still 241.0.
    ''' </summary>
    <Fact> Sub Ungueltiger_Durchmesser_und_ungueltiges_Gewicht()
        MitForm(True, Nothing, {"abc", "x"},
            Sub(f, e, d)
                LaufStarten(f, e, 4)
                Assert.Equal(0.21, Feld(f, "RadRadius"), 9)
                Assert.Contains("Ungültige Eingabe. Es werden 42cm angenommen.", d.Meldungen)
                Liefern(f, e, Block(320, 0, 0, 0, 0), 5)
                f.B_Pos.PerformClick()
                Assert.Equal(START, e.Empfangen())
                Liefern(f, e, Block(320, 0, 0, 0, 10), 7)
                Assert.Contains("Ungültige Eingabe. Es werden 10g angenommen.", d.Meldungen)
                Assert.Equal(241.0, Feld(f, "KalibS1"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Adding 180° gives 225 + 180 = 405, which is 45 after mod 360, and 135 + 180 = 315.
    ''' </summary>
    <Fact> Sub Winkel_in_den_anderen_Quadranten()
        ' Das Ausgleichsgewicht liegt gegenüber der Unwucht: 225° gibt 45°, 135° gibt 315°
        For Each fall() As Integer In {New Integer() {225, 45}, New Integer() {135, 315}}
            MitForm(False, Nothing, {"mess.kwd", "42,0"},
                Sub(f, e, d)
                    Kwd("mess.kwd", 12, fall(0))
                    DateiAuswerten(f)
                    Assert.InRange(CDbl(f.L_Gramm.Text), 11.4, 12.6)
                    Assert.InRange(CDbl(f.L_Grad.Text), fall(1) - 5, fall(1) + 5)
                End Sub)
        Next
    End Sub
End Class

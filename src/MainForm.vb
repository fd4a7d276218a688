''' <summary>
''' Runs a wheel-balancing rig from one form, with a numbered state machine (MacheZustand) that
''' leads the user through setup, an empty run, a weighted calibration run and a spinning run; the
''' two buttons jump to nextpos/nextneg. Each run sends the START byte over MSComm1. MSComm1_OnComm
''' fires once RThreshold characters have arrived, sends STOPP, splits the stream into DataPos and
''' DataMess and advances the state according to messmode. DisplayAndProcessData filters each
''' sensor, fits a sine to every period and combines the resulting masses and phases into one weight
''' and one angle.
''' </summary>
Friend Class MainForm
#Region "Declarations"
    'Defines
    Private Const KALFILE As String = "Wuchtbock.kal"
    Private Const KALTEXT As String = "Wuchtbock Kalibrierungsfile"

    ''' <summary>
    ''' Captions of B_Connect. B_Connect_Click compares the button text with CONNECT to decide
    ''' whether the click connects or disconnects.
    ''' </summary>
    Private Const CONNECT As String = "Connect"
    Private Const DISCONNECT As String = "Disconnect"
    Private Const SAVE As String = "Save"
    ''' <summary>
    ''' FILE is the first combo entry and also marks that the data come from a .kwd file instead of
    ''' a serial port. Several handlers test C_COMPorts.Text against it.
    ''' </summary>
    Private Const FILE As String = "File"

    ''' <summary>
    ''' Prefix for the progress percentage written by Timer_TUpdate_Tick and by states 4, 6 and 9.
    ''' </summary>
    Private Const MESSTEXT As String = "Messung läuft. "

    ''' <summary>
    ''' START is both state 0 of MacheZustand and the byte sent to the device to begin a run. STOPP
    ''' is only sent to halt a run and is not used as a state.
    ''' </summary>
    Private Const START As Byte = 0 ' Für Zustandsmachine
    Private Const STOPP As Byte = 255 ' Für Zustandsmachine

    ''' <summary>
    ''' Fallback calibration factors (sensor counts per gram). They stay in force when Wuchtbock.kal
    ''' cannot be read.
    ''' </summary>
    Private Const STDKALS1 As Double = 241
    Private Const STDKALS2 As Double = 229

    Private Const MMLEER As Byte = 0 ' Messen: Ohne Zusatztgewicht
    Private Const MMKALIB As Byte = 1 ' Kalibrieren: Mit Zusatzgewicht
    Private Const MMWUCHT As Byte = 2 ' Wuchten: Mmit rad

    ''' <summary>
    ''' Pixel margins kept free around each plot (left, right, top, bottom). The plots map the data
    ''' range into Width - RANDL - RANDR and Height - RANDO - RANDU.
    ''' </summary>
    Private Const RANDL As Byte = 1
    Private Const RANDR As Byte = 1
    Private Const RANDO As Byte = 5
    Private Const RANDU As Byte = 5

    ''' <summary>
    ''' Character counts used as RThreshold and InputLen: 3200 for the empty and weighted runs, 8000
    ''' for the spinning run.
    ''' </summary>
    Private Const ANZSAMPKALIB As Integer = 2000 * 1.6 '(3200/2*3+1)
    Private Const ANZSAMPMESS As Integer = 8000 '(4000/2*4+1)

    ' Globals
    Private connected As Boolean
    ''' <summary>
    ''' After a calibration these hold sensor counts per gram. Between the averaging step and the
    ''' conversion in MSComm1_OnComm they briefly hold the raw mean of the weighted run.
    ''' LoadKalibration and LoadData also set them.
    ''' </summary>
    Private KalibS1 As Double
    Private KalibS2 As Double
    ''' <summary>
    ''' Mean reading of each sensor in the empty run. The calibration subtracts it from the weighted
    ''' mean.
    ''' </summary>
    Private LeerS1 As Double
    Private LeerS2 As Double
    ''' <summary>
    ''' Wheel radius in metres, derived in state 1 from the entered diameter in cm (42 -&gt; 21
    ''' -&gt; 0.21).
    ''' </summary>
    Private RadRadius As Double

    ''' <summary>
    ''' DataPos holds one position sample per entry. DataMess holds one record per received 9-byte
    ''' frame, and each record's Index points into DataPos. While being filled, both arrays keep one
    ''' trailing spare slot that is cut off afterwards.
    ''' </summary>
    Private DataPos As Byte()
    Private DataMess As Messdatum()

    ''' <summary>
    ''' Current state number. Resize redraws results in states 10-13, and the right-click save works
    ''' only in state 10.
    ''' </summary>
    Private zustand As Byte
    ''' <summary>
    ''' Targets that each state sets for B_Pos and B_Neg respectively.
    ''' </summary>
    Private nextpos As Byte
    Private nextneg As Byte
    ''' <summary>
    ''' Set by states 4, 6 and 9 before START is sent. MSComm1_OnComm reads it to decide what the
    ''' received block means.
    ''' </summary>
    Private messmode As Byte

    Private WithEvents MSComm1 As New MSCommLib.MSComm

#End Region

#Region "Formevents"
    ''' <summary>
    ''' The defaults are assigned before LoadKalibration, so they survive when the file is missing
    ''' or has the wrong header. The buttons stay disabled until a source is connected.
    ''' </summary>
    Private Sub MainForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        FillCOMPortList()

        B_Connect.Text = CONNECT
        Timer_TUpdate.Enabled = False

        MacheZustand(START)
        B_Pos.Enabled = False
        B_Neg.Enabled = False

        Clear_Displays()

        KalibS1 = STDKALS1 ' Standard-Werte
        KalibS2 = STDKALS2

        LoadKalibration()

        Me.Show()
    End Sub

    ''' <summary>
    ''' connected is set only in the serial branch of B_Connect_Click, so a file source never tries
    ''' to close the port.
    ''' </summary>
    Private Sub MainForm_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Port offen? Connected? Dann schliessen.
        If connected And C_COMPorts.Text <> FILE Then
            MSComm1.PortOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Splits the height below P_S1 into two equal sensor panels separated by a 23-pixel gap. It
    ''' leaves 51 pixels below them and centres each panel's labels vertically beside it.
    ''' </summary>
    Private Sub MainForm_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Pos und Sens-Displays symmetrisch zur Seite aufteilen
        P_S1.Height = (Me.Height - P_S1.Top - 23 - 51) / 2
        P_S2.Height = P_S1.Height
        P_S2.Top = P_S1.Bottom + 23
        Label2.Top = (P_S1.Bottom - P_S1.Top) / 2 + P_S1.Top
        L_S1Gramm.Top = Label2.Bottom + 10
        L_S1Grad.Top = L_S1Gramm.Bottom + 10

        Label5.Top = (P_S2.Bottom - P_S2.Top) / 2 + P_S2.Top
        L_S2Gramm.Top = Label5.Bottom + 10
        L_S2Grad.Top = L_S2Gramm.Bottom + 10

        ' falls im Ergebnisanzeige: Neu Malen!
        If zustand = 10 Or zustand = 11 Or zustand = 12 Or zustand = 13 Then
            ' The bitmaps are built at panel size, so a resize reruns the full analysis instead of
            ' stretching the old image.
            DisplayAndProcessData()
        End If
    End Sub
#End Region

#Region "Buttonevents"
    ' COM-Port-Buttons
    Private Sub FillCOMPortList()
        Dim ser As String
        ' FILE is added first, so index 0 selects the file source by default. The Count check
        ' always passes because that entry exists.
        C_COMPorts.Items.Add(FILE)
        For Each ser In System.IO.Ports.SerialPort.GetPortNames()
            C_COMPorts.Items.Add(ser)
        Next
        If C_COMPorts.Items.Count > 0 Then
            C_COMPorts.SelectedIndex = 0
            B_Connect.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Toggles on the button caption. Connecting locks the source choice and either loads a .kwd
    ''' file or opens the serial port, then restarts at START. Disconnecting closes only a serial
    ''' port; loaded arrays remain.
    ''' </summary>
    Private Sub B_Connect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles B_Connect.Click
        If B_Connect.Text = CONNECT Then
            C_COMPorts.Enabled = False
            B_Connect.Text = DISCONNECT
            B_Pos.Enabled = True
            B_Neg.Enabled = True
            If C_COMPorts.Text = FILE Then
                LoadData()
            Else
                ' Portdefinitionen
                With MSComm1
                    ' The port number is read from the item text after "COM": "COM3" gives
                    ' Mid(...,4) = "3", so CommPort becomes 3.
                    .CommPort = Val(Mid(C_COMPorts.SelectedItem, 4)) ' com-Nr
                    ' MSComm settings string: baud rate, parity, data bits, stop bits.
                    .Settings = "38400,N,8,1"

                    ' Frame an zu sendende Anzahl Samples anpassen
                    .InBufferSize = Math.Max(ANZSAMPKALIB, ANZSAMPMESS) + 100 'Abweichungen wg Lock-Aenderungen

                    ' Ereignis auslösen wenn Anzahl Samples empfangen wurde
                    .RThreshold = ANZSAMPKALIB

                    ' Anzahl der erwarteten Samples festlegen
                    .InputLen = ANZSAMPKALIB 'Spaetestens nach diesen Zeichen passieren Aktionen!

                    ' Port öffnen
                    .PortOpen = True
                End With
                ' Only the serial path marks the form as connected. With a file source, state 1
                ' skips the calibration states and goes straight to state 10.
                connected = True
            End If
            ' The file load has already filled the arrays, so START is shown; the check below may
            ' immediately reverse the connection.
            MacheZustand(START)
            ' Ohne geladene Daten gibt es nichts auszuwerten: wieder trennen
            If C_COMPorts.Text = FILE AndAlso (DataPos Is Nothing OrElse DataPos.Length = 0 OrElse DataMess.Length = 0) Then B_Connect_Click(eventSender, eventArgs)
        Else
            ' Reached directly or through the recursive call above, which finds the caption
            ' already set to DISCONNECT.
            C_COMPorts.Enabled = True
            B_Connect.Text = CONNECT
            B_Pos.Enabled = False
            B_Neg.Enabled = False

            ' A file source holds no port, so only the caption and buttons change.
            If C_COMPorts.Text = FILE Then
            Else
                MSComm1.PortOpen = False
                connected = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' The buttons carry no logic of their own; each state decides where they lead.
    ''' </summary>
    Private Sub B_Pos_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles B_Pos.Click
        MacheZustand(nextpos)
    End Sub

    Private Sub B_Neg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles B_Neg.Click
        MacheZustand(nextneg)
    End Sub
#End Region

#Region "Mouseevents"
    Private Sub P_Pos_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles P_Pos.MouseClick
        ' Saving is offered only while results are on screen (state 10) and only on a right click.
        If zustand = 10 And e.Button = Windows.Forms.MouseButtons.Right Then
            SaveData()
        End If
    End Sub
#End Region

#Region "MSCommevent"
    ''' <summary>
    ''' The receive event arrives once RThreshold characters are buffered. The handler halts the
    ''' device, parses the block into DataPos/DataMess, then evaluates it according to messmode and
    ''' moves the state machine on to 5, 7 or 10.
    ''' </summary>
    Private Sub MSComm1_OnComm() Handles MSComm1.OnComm
        Dim ev As Short
        Dim kindex As Integer
        Dim bytin As Byte
        Dim empfang As String
        Dim byta As Integer
        Dim i As Integer
        Dim sync1err As Boolean

        Dim messzaehl As Integer
        Dim acc1 As Integer
        Dim acc2 As Integer

        Dim leerzaehl As Integer
        Dim lacc1 As Integer
        Dim lacc2 As Integer

        Dim inp As String
        Dim gewicht As Double

        ' CommEvent tells which of the MSComm conditions raised this OnComm call.
        ev = MSComm1.CommEvent
        ' Komm-Event behandeln
        Select Case ev
            ' Error
            Case MSCommLib.CommEventConstants.comEventOverrun
                ' Buffer errors are only reported. The run goes on and a receive event can still
                ' follow.
                MsgBox("Overrun")
            Case MSCommLib.CommEventConstants.comEventRxOver
                MsgBox("RxOver")

            ' Emfang: Messen oder Auswerten
            Case MSCommLib.OnCommConstants.comEvReceive
                MSComm1_SendByte(STOPP) ' gleich wieder anhalten, brauchen eh nur einmal 
                ' Stops the progress display. It also makes states 3, 5 and 8 skip sending another
                ' STOPP.
                Timer_TUpdate.Enabled = False

                ' Input returns at most InputLen characters, which the starting state set equal to
                ' RThreshold, so one block is taken.
                empfang = MSComm1.Input()
                ' DataPos always restarts with a single spare slot; only DataMess may carry over
                ' records.
                ReDim DataPos(0) ' Vorbereitung
                ' In calibration mode the new run is appended behind the records of the preceding
                ' empty run, and kindex marks where it begins. Every other mode starts a fresh
                ' array that holds just the spare slot.
                If messmode = MMKALIB Then
                    kindex = DataMess.Length
                    ReDim Preserve DataMess(DataMess.Length) ' Haengt neuen datensatz hinten an
                Else
                    ReDim DataMess(0)
                End If

                ' Set when a frame's 4th or 7th byte lacks the high bit that marks a framed
                ' position byte.
                sync1err = False

                ' Bestimmung der Sampleanzahl, Synchronisationskorrektur beim Einlesen
                i = 1
                ' byta counts the position samples stored so far and becomes each record's Index.
                byta = 0
                ' A frame reads characters i to i+8, so stopping at Length - 8 keeps every read in
                ' range. The last eight characters are never examined on their own.
                Do While i <= empfang.Length - 8
                    ' Mid is 1-based, so i starts at 1.
                    bytin = Asc(Mid(empfang, i, 1))

                    ' A byte below 128 is a lone position sample. A byte with the high bit set
                    ' starts a 9-byte frame that interleaves three position bytes with two 24-bit
                    ' sensor values.
                    If bytin < 128 Then
                        ' Position
                        DataPos(DataPos.Length - 1) = bytin ' Byta-letztes wieder wegschneiden
                        ' Writes into the spare slot, then grows by one so a new spare slot sits
                        ' at the end.
                        ReDim Preserve DataPos(DataPos.Length)
                        i += 1
                        byta += 1
                    Else
                        ' Messdaten
                        ReDim Preserve DataPos(DataPos.Length + 2)
                        ' Before the ReDim the length was L with the spare slot at L-1. After it
                        ' the length is L+3, so the three positions go to L-1, L and L+1, and L+2
                        ' is the new spare slot.
                        DataPos(DataPos.Length - 1 - 3) = bytin - 128 ' 1ter Byta ist ok

                        ' The 4th and 7th frame bytes should also carry the high bit. Without it
                        ' the raw byte is kept as the position and sync1err is flagged.
                        bytin = Asc(Mid(empfang, i + 3, 1))
                        If bytin < 128 Then
                            sync1err = True
                            DataPos(DataPos.Length - 1 - 2) = bytin - 0 'In dem =-0 steckt die Reparatur
                        Else
                            DataPos(DataPos.Length - 1 - 2) = bytin - 128
                        End If

                        bytin = Asc(Mid(empfang, i + 6, 1))
                        If bytin < 128 Then
                            sync1err = True
                            DataPos(DataPos.Length - 1 - 1) = bytin - 0 'In dem =-0 steckt die Reparatur
                        Else
                            DataPos(DataPos.Length - 1 - 1) = bytin - 128
                        End If

                        ' Messwerte extrahieren
                        DataMess(DataMess.Length - 1).Index = byta

                        ' Bytes i+1, i+4 and i+7 form a big-endian 24-bit value. For example 1, 2,
                        ' 3 gives 65536 + 512 + 3 = 66051. Sensor2 uses i+2, i+5 and i+8 the same
                        ' way.
                        DataMess(DataMess.Length - 1).Sensor1 = Asc(Mid(empfang, i + 1, 1)) * 65536 + Asc(Mid(empfang, i + 4, 1)) * 256 + Asc(Mid(empfang, i + 7, 1))
                        DataMess(DataMess.Length - 1).Sensor2 = Asc(Mid(empfang, i + 2, 1)) * 65536 + Asc(Mid(empfang, i + 5, 1)) * 256 + Asc(Mid(empfang, i + 8, 1))
                        ' Index was set to byta before the three positions were counted, so it
                        ' points at the first position sample of this frame.
                        ReDim Preserve DataMess(DataMess.Length) ' Haengt neuen datensatz hinten an

                        ' Skips the whole frame; byta advances by the three positions it carried.
                        i += 9
                        byta += 3
                    End If
                Loop

                ' Removes the trailing spare slot from each array.
                ReDim Preserve DataPos(DataPos.Length - 2) 'den Anfang wieder abschneiden
                ReDim Preserve DataMess(DataMess.Length - 2) 'den Anfang wieder abschneiden

                If sync1err = True Then MsgBox("Es gab Synchronistaionsfehler. Messung evtl. fehlerhaft.")

                ' messmode was set by the state that started this run.
                Select Case messmode
                    Case MMLEER ' Einlesen LEER -> Verarbeiten
                        ' demais auslesen und abspeichern
                        lacc1 = 0
                        lacc2 = 0
                        ' Averages every record of the empty run. In this mode DataMess was
                        ' restarted above, so nothing older is included.
                        For leerzaehl = 0 To DataMess.Length - 1
                            lacc1 += DataMess(leerzaehl).Sensor1
                            lacc2 += DataMess(leerzaehl).Sensor2
                        Next
                        ' The mean of the empty run becomes the zero reference for the
                        ' calibration.
                        LeerS1 = lacc1 / DataMess.Length
                        LeerS2 = lacc2 / DataMess.Length

                        ' State 5 asks for the test weight before the second run.
                        MacheZustand(5)

                    Case MMKALIB ' Einlesen KALIB -> Verarbeiten
                        ' demais auslesen und abspeichern
                        acc1 = 0
                        acc2 = 0
                        ' Only the records from kindex onward belong to the run with the test
                        ' weight.
                        For messzaehl = kindex To DataMess.Length - 1
                            acc1 += DataMess(messzaehl).Sensor1
                            acc2 += DataMess(messzaehl).Sensor2
                        Next
                        ' Divides by the number of new records only: DataMess.Length - kindex.
                        KalibS1 = acc1 / (DataMess.Length - kindex)
                        KalibS2 = acc2 / (DataMess.Length - kindex)

                        ' Gewicht ermitteln
                        inp = InputBox("Größe des Zusatzgewichts in Gramm eingeben", "Eingabe erforderlich", "10,0")
                        ' TryParse follows the current culture, hence the comma in the default
                        ' "10,0". A failed parse falls back to 10 g.
                        If Not Double.TryParse(inp, gewicht) Then
                            gewicht = 10 ' Ersatzbetrag von 10g
                            MsgBox("Ungültige Eingabe. Es werden 10g angenommen.")
                        End If

                        ' darstellen
                        DisplayKalib(kindex)

                        ' Verarbeiten
                        gewicht /= 2
                        ' Both sensors are credited with half the entered weight. Example: 10 g ->
                        ' 5, empty mean 5000, weighted mean 6205 gives (6205 - 5000) / 5 = 241
                        ' counts per gram. DisplayKalib ran before this line, so it plotted the
                        ' raw means.
                        KalibS1 = (KalibS1 - LeerS1) / gewicht
                        KalibS2 = (KalibS2 - LeerS2) / gewicht

                        ' abspeichern?
                        SaveKalibration()
                        ' SaveKalibration has already overwritten Wuchtbock.kal with the new
                        ' factors before state 7 shows them.
                        MacheZustand(7)

                    Case MMWUCHT ' Einlesen Messdaten -> Darstellen
                        ' State 10 runs DisplayAndProcessData on the freshly parsed arrays.
                        MacheZustand(10)

                    Case Else
                        ' Reached only if messmode holds a value no state assigns.
                        MsgBox("Ungültiger Mess-Modus")

                End Select
            Case Else
                'Ereignis ohne Bedeutung
        End Select
    End Sub
#End Region

#Region "Messhilfsroutinen"

    ''' <summary>
    ''' With InputLen set to 0, MSComm's Input returns everything buffered, so leftovers from an
    ''' earlier run are discarded. Restoring InputLen keeps the next read limited to one block.
    ''' States 4, 6 and 9 call this before sending START.
    ''' </summary>
    Private Sub MSComm1_RXFlush()
        Dim sch As Integer
        Dim leertmp As String

        sch = MSComm1.InputLen ' Zwischenspeichern
        MSComm1.InputLen = 0 ' Restdaten hochziehen
        leertmp = MSComm1.Input ' und weg damit
        MSComm1.InputLen = sch ' Wiederherstellen
    End Sub

    ' COM-Port-Sends
    Private Sub MSComm1_SendBytes(ByVal bytes() As Byte)
        Dim i As Integer
        Dim stout As String = ""

        ' Each byte becomes one character, and the whole string is sent in a single Output
        ' assignment.
        For i = 0 To bytes.Length - 1
            stout &= Chr(bytes(i))
        Next

        MSComm1.Output = stout
    End Sub

    ''' <summary>
    ''' Sends a single control byte; only START and STOPP are passed in the shown code.
    ''' </summary>
    Private Sub MSComm1_SendByte(ByVal bt As Byte)
        Dim stout As String

        stout = Chr(bt)
        MSComm1.Output = stout
    End Sub
#End Region

#Region "Datenhandling"
    ''' <summary>
    ''' Reads a .kwd file written by SaveData into DataPos, DataMess and the calibration factors. On
    ''' a read error it erases both arrays, and B_Connect_Click then disconnects again.
    ''' </summary>
    Private Sub LoadData()
        Dim dateiname As String = ""

        Dim inp As IO.StreamReader

        Dim Zeile As String
        Dim aufteiler() As String

        ' An empty FileName means the dialog was cancelled, which leaves dateiname empty and skips
        ' the load.
        With OpenFileDialog
            .Filter = "Wuchtbock-Files (*.kwd)|*.kwd"
            .FilterIndex = 1
            .Title = "Wuchtbock-Daten laden" 'Fensterüberschrift
            .FileName = ""
            If .ShowDialog = Windows.Forms.DialogResult.OK Then dateiname = .FileName
        End With

        If Len(dateiname) > 0 Then
            Try
                inp = New IO.StreamReader(dateiname)
            Catch
                MsgBox("Ladefehler", MsgBoxStyle.Critical + MsgBoxStyle.OkCancel Or _
                    MsgBoxStyle.DefaultButton1, "Fehler")
                Exit Sub
            End Try

            Try
                inp.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                Zeile = inp.ReadLine()
                ' Only the first seven characters are compared, so SaveData's longer header line
                ' "1.0:KWD - ..." matches.
                If Mid(Zeile, 1, 7) = "1.0:KWD" Then
                    ' Both arrays restart with one spare slot that is filled and then extended
                    ' line by line.
                    ReDim DataPos(0)
                    ReDim DataMess(0)

                    ' Implicit string-to-Double conversion under the current culture. These values
                    ' replace the factors loaded from Wuchtbock.kal, so the analysis uses the
                    ' calibration stored with the recording.
                    KalibS1 = inp.ReadLine()
                    KalibS2 = inp.ReadLine()

                    ' Skips the position header line written by SaveData.
                    Zeile = inp.ReadLine() ' Positionensensoren
                    Zeile = inp.ReadLine() ' 1. datensatz

                    ' Position lines run up to the literal "Messsensoren" marker; each must parse
                    ' as a Byte.
                    Do While Zeile <> "Messsensoren"
                        DataPos(DataPos.Length - 1) = Byte.Parse(Zeile)
                        ReDim Preserve DataPos(DataPos.Length)

                        Zeile = inp.ReadLine() ' nächster datensatz
                    Loop
                    ' Drops the spare slot left after the last position line.
                    ReDim Preserve DataPos(DataPos.Length - 2) 'den Anfang wieder abschneiden

                    Zeile = inp.ReadLine() ' 1.Messung
                    ' The next line is read after each record is stored, so reading the final
                    ' "End" line sets EndOfStream and exits before "End" is split.
                    Do While Not inp.EndOfStream
                        ' Each record line is Index|Sensor1|Sensor2.
                        aufteiler = Zeile.Split("|"c)

                        DataMess(DataMess.Length - 1).Index = CType(aufteiler(0), Integer)
                        DataMess(DataMess.Length - 1).Sensor1 = CType(aufteiler(1), Integer)
                        DataMess(DataMess.Length - 1).Sensor2 = CType(aufteiler(2), Integer)
                        ReDim Preserve DataMess(DataMess.Length)
                        Zeile = inp.ReadLine() ' nächster datensatz
                    Loop
                    ReDim Preserve DataMess(DataMess.Length - 2) 'den Anfang wieder abschneiden
                Else
                    ' The arrays keep whatever they held before, so B_Connect_Click may still
                    ' disconnect if nothing was loaded earlier.
                    MsgBox("Unbekanntes Fileformat")
                End If

                ' fertig
                inp.Close()

            Catch
                MsgBox("Lesefehler", MsgBoxStyle.Critical + MsgBoxStyle.OkCancel Or _
                    MsgBoxStyle.DefaultButton1, "Fehler")
                inp.Close()
                Erase DataPos, DataMess ' keine halb gelesenen Daten
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the layout LoadData expects: tagged header, KalibS1, KalibS2, position header, one
    ''' position per line, "Messsensoren", Index|Sensor1|Sensor2 records and a closing "End".
    ''' </summary>
    Private Sub SaveData()
        Dim dateiname As String = ""

        Dim x As Integer
        Dim srf As IO.FileStream
        Dim sw As IO.StreamWriter

        With SaveFileDialog
            .Filter = "Wuchtbock-Files (*.kwd)|*.kwd"
            .FilterIndex = 1
            .Title = "Daten in File speichern" 'Fensterüberschrift
            .FileName = ""
        End With
        ' Nothing is written if the dialog is cancelled.
        If SaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' Dateiname evtl. anpassen
            dateiname = SaveFileDialog.FileName

            ' Datei anlegen
            srf = New IO.FileStream(dateiname, IO.FileMode.Create)
            ' FileMode.Create replaces an existing file of the same name.
            sw = New IO.StreamWriter(srf)

            ' Daten reinschreiben
            sw.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            ' LoadData checks only the leading "1.0:KWD" of this line.
            sw.WriteLine("1.0:KWD - Datenfile einer Wuchtbock-Messung")
            ' Written with the current culture's number format; LoadData converts it back under
            ' the same culture.
            sw.WriteLine(KalibS1.ToString)
            sw.WriteLine(KalibS2.ToString)
            sw.WriteLine("Positionssensor")
            For x = 0 To DataPos.Length - 1
                sw.WriteLine(DataPos(x).ToString)
            Next

            sw.WriteLine("Messsensoren")
            For x = 0 To DataMess.Length - 1
                sw.WriteLine(DataMess(x).Index.ToString & "|" & DataMess(x).Sensor1.ToString & "|" & DataMess(x).Sensor2.ToString) 'wegschreiben
            Next

            ' LoadData never parses this line as a record because its loop ends at end of stream.
            sw.WriteLine("End")

            ' Dateien aufräumen
            sw.Close()
            srf.Close()

        End If
    End Sub

    ''' <summary>
    ''' Reads the two factors from Wuchtbock.kal. A missing file or wrong header leaves KalibS1/S2
    ''' unchanged, which at startup are the STDKAL defaults.
    ''' </summary>
    Private Sub LoadKalibration()
        Dim inp As IO.StreamReader

        Dim Zeile As String

        Try
            inp = New IO.StreamReader(KALFILE)
        Catch
            MsgBox("Ladefehler", MsgBoxStyle.Critical + MsgBoxStyle.OkCancel Or _
                MsgBoxStyle.DefaultButton1, "Fehler")
            Exit Sub
        End Try

        Try
            inp.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            Zeile = inp.ReadLine()
            ' The first line must match KALTEXT exactly; otherwise both values are left alone.
            If Zeile = KALTEXT Then
                ' Implicit string-to-Double conversion of the lines written by SaveKalibration.
                KalibS1 = inp.ReadLine()
                KalibS2 = inp.ReadLine()
            Else
                MsgBox("Unbekanntes Fileformat")
            End If

            ' fertig
            inp.Close()

        Catch
            MsgBox("Lesefehler", MsgBoxStyle.Critical + MsgBoxStyle.OkCancel Or _
                MsgBoxStyle.DefaultButton1, "Fehler")
            inp.Close()
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites Wuchtbock.kal with KALTEXT and the current factors. It is called right after a
    ''' calibration run, so the next start loads these values.
    ''' </summary>
    Private Sub SaveKalibration()
        Dim srf As IO.FileStream
        Dim sw As IO.StreamWriter

        ' Datei anlegen
        srf = New IO.FileStream(KALFILE, IO.FileMode.Create)
        sw = New IO.StreamWriter(srf)

        ' Daten reinschreiben
        sw.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        sw.WriteLine(KALTEXT)
        sw.WriteLine(KalibS1.ToString)
        sw.WriteLine(KalibS2.ToString)

        ' Dateien aufräumen
        sw.Close()
        srf.Close()
    End Sub
#End Region

#Region "Zustandsmachine"
    ''' <summary>
    ''' Stores the new state, then sets the instruction text, both captions and the next targets for
    ''' that state. States 4, 6 and 9 start a device run; states 3, 5 and 8 halt one that is still
    ''' running.
    ''' </summary>
    Private Sub MacheZustand(ByVal state As Byte)
        Dim inp As String

        ' zustand is updated before any side effects, so Resize and the mouse handler see the new
        ' state.
        zustand = state

        Select Case state
            Case START
                T_Anweisung.Text = "Zur Vorbereitung 6 Punkte (scrollbar):" & vbCrLf & _
                "1: Felgendurchmesser ermitteln (von einer Felgenfläche, auf der später die Auswuchtgewichte aufgeklebt werden zur gegenüberliegenden)" & vbCrLf & _
                "2: Magnete gegenüber an Rad anbringen" & vbCrLf & _
                "3: Achse fest im Rad montieren, Rad mittig auf Wuchtbock auflegen" & vbCrLf & _
                "4: Positionssensor so ausrichten, dass er ca. 5mm Abstand zu der Magnetbahn hat, Achse mit Klemmbrücken fixieren" & vbCrLf & _
                "5: Sicherungsstifte unter den Messensoren entfernen" & vbCrLf & _
                "6: Connecten"
                Clear_Displays()

                ' Both buttons lead to state 1, the diameter prompt.
                B_Pos.Text = "OK"
                nextpos = 1
                B_Neg.Text = "OK"
                nextneg = 1

            Case 1
                T_Anweisung.Text = "Der Reifendurchmesser ist nötig, um das Auswuchtgewicht entsprechend danach auszurichten."
                ' Parsing follows the current culture; an invalid entry falls back to 42 cm.
                inp = InputBox("Durchmesser des Rads in cm eingeben", "Eingabe erforderlich", "42,0")
                If Not Double.TryParse(inp, RadRadius) Then
                    RadRadius = 42
                    MsgBox("Ungültige Eingabe. Es werden 42cm angenommen.")
                End If
                ' Diameter to radius, then cm to metres.
                RadRadius /= 2
                RadRadius /= 100

                ' Kalibrieren nur bei verbundenem Rad
                If connected = True Then
                    ' Only a serial connection can calibrate. A file source goes directly to state
                    ' 10 with the factors loaded from the file.
                    MacheZustand(2)
                Else
                    'kalibwerte als okay ist aus file geladen, oder noch STDWERT
                    MacheZustand(10)
                End If

            Case 2
                T_Anweisung.Text = "Es sollte immer erst eine Kalibrierung gemacht werden." & vbCrLf & _
                "Evtl ist Radposition nicht ganz mittig, Veränderungen der Sensoren über Zeit, Temperatur und Gesamtgewicht des Rads, etc."

                B_Pos.Text = "Starten"
                ' Calibration is optional: "Überspringen" leads to state 8, the spinning run.
                nextpos = 3
                B_Neg.Text = "Überspringen"
                nextneg = 8
            Case 3
                T_Anweisung.Text = "Rad muss ruhig aufliegen, dann OK drücken"

                B_Pos.Text = "OK"
                nextpos = 4
                B_Neg.Text = "Überspringen"
                nextneg = 8

                ' The timer is on only while a run is in progress, so STOPP is sent only when the
                ' user aborts a run from state 4 or 6.
                If Timer_TUpdate.Enabled Then MSComm1_SendByte(STOPP)
                Timer_TUpdate.Enabled = False

            Case 4
                T_Anweisung.Text = MESSTEXT & "0%"
                B_Pos.Text = "Abbrechen"
                nextpos = 3
                B_Neg.Text = "Abbrechen"
                nextneg = 3

                ' falls irgendwelche overhangs aus spaeterer Mess noch übergeblieben sein sollten:
                MSComm1_RXFlush()

                ' Both values must match: RThreshold triggers OnComm and InputLen limits the
                ' characters read in one Input call.
                MSComm1.RThreshold = ANZSAMPKALIB
                MSComm1.InputLen = ANZSAMPKALIB
                ' Empty run; its mean becomes LeerS1/LeerS2.
                messmode = MMLEER
                MSComm1_SendByte(START) ' Los gehts

                ' Starts the progress display, which Timer_TUpdate_Tick updates until data arrive.
                Timer_TUpdate.Enabled = True

            Case 5
                T_Anweisung.Text = "Zusatzgewicht (ca. 10g) auf Rad auflegen, dann OK drücken. Im Anschluss genaue Höhe des Zusatzgewichts eingeben."

                B_Pos.Text = "OK"
                nextpos = 6
                B_Neg.Text = "Überspringen"
                nextneg = 8

                If Timer_TUpdate.Enabled Then MSComm1_SendByte(STOPP)
                ' Aborting state 6 lands here, and the device is halted only if that run was still
                ' active.
                Timer_TUpdate.Enabled = False

            Case 6
                T_Anweisung.Text = MESSTEXT & "0%"
                B_Pos.Text = "Abbrechen"
                nextpos = 5
                B_Neg.Text = "Abbrechen"
                nextneg = 5

                ' falls irgendwelche overhangs aus spaeterer Mess noch übergeblieben sein sollten:
                MSComm1_RXFlush()

                MSComm1.RThreshold = ANZSAMPKALIB
                MSComm1.InputLen = ANZSAMPKALIB
                ' Weighted run; OnComm appends its records behind the empty run's records.
                messmode = MMKALIB
                MSComm1_SendByte(START) ' Los gehts

                Timer_TUpdate.Enabled = True
            Case 7
                T_Anweisung.Text = "Kalibrierung ist beendet." & vbCrLf & _
                "Ermittelte Werte sind " & KalibS1.ToString("F1") & " und " & KalibS2.ToString("F1") & "." & vbCrLf & _
                "Bei zentral aufgesetztem Rad sollten die Werte im Rahmen 220-250 liegen." & vbCrLf & _
                "Weitermachen mit Messung?"

                ' OK continues to the spinning run, and "Kal. wiederholen" restarts at state 3.
                B_Pos.Text = "OK"
                nextpos = 8
                B_Neg.Text = "Kal. wiederholen"
                nextneg = 3

            Case 8
                T_Anweisung.Text = "Aufgelegtes Rad auf ca. 1-2 Umdrehungen/Sekunde bringen, dann OK drücken."
                Clear_Displays()

                B_Pos.Text = "OK"
                nextpos = 9
                B_Neg.Text = "Abbrechen"
                nextneg = START

                ' Halts a spinning run aborted from state 9, and also one running when this state
                ' is entered from elsewhere.
                If Timer_TUpdate.Enabled Then MSComm1_SendByte(STOPP)
                Timer_TUpdate.Enabled = False

            Case 9
                T_Anweisung.Text = MESSTEXT & "0%"
                B_Pos.Text = "Abbrechen"
                nextpos = 8
                B_Neg.Text = "Abbrechen"
                nextneg = 8

                MSComm1_RXFlush()

                ' The spinning run collects 8000 characters instead of 3200.
                MSComm1.RThreshold = ANZSAMPMESS
                MSComm1.InputLen = ANZSAMPMESS
                messmode = MMWUCHT
                MSComm1_SendByte(START) ' Los gehts

                Timer_TUpdate.Enabled = True

            Case 10
                T_Anweisung.Text = "Messung ist beendet, siehe Anzeigen." & vbCrLf & _
                "Sehen Kurven vernünftig aus?" & vbCrLf & _
                "Abspeichern der Messung mit Rechtsklick auf Positionsdiagramm"

                ' Computes and draws everything and fills L_Gramm and L_Grad, which states 12 and
                ' 13 read back.
                DisplayAndProcessData()

                B_Pos.Text = "Sieht gut aus"
                nextpos = 11
                B_Neg.Text = "Wiederholen"
                ' Without a port, a repeat means starting over, since no new run can be recorded.
                If connected Then
                    nextneg = 8
                Else
                    nextneg = START
                End If

            Case 11
                T_Anweisung.Text = "Zum Anbringen der Auswuchtgewichte:" & vbCrLf & _
                "Rad so drehen, dass der grüne Magnet genau am Positionssensor liegt."

                B_Pos.Text = "OK"
                nextpos = 12
                B_Neg.Text = "Abbrechen"
                ' Abort returns to a fresh spinning run when connected, otherwise to the file
                ' results.
                If connected Then
                    nextneg = 8
                Else
                    nextneg = 10
                End If

            Case 12
                Dim pos As Double
                ' Relies on L_Grad holding the number written by DisplayAndProcessData. Example:
                ' 90 gives 270 against the direction of rotation.
                pos = 360 - L_Grad.Text
                T_Anweisung.Text = "0-Uhr Position am Rad markieren und diese um angezeigte " & L_Grad.Text & "° in Drehrichtung bzw. um " & pos.ToString("F0") & "° gegen Drehrichtung verdrehen."

                B_Pos.Text = "OK"
                nextpos = 13
                B_Neg.Text = "Abbrechen"
                If connected Then
                    nextneg = 8
                Else
                    nextneg = 10
                End If

            Case 13
                T_Anweisung.Text = "Position für Auswuchtgewichte liegt nun genau auf 6 Uhr, also ganz unten." & vbCrLf & _
                "Klebegewichte (" & L_Gramm.Text & "g) dort anbringen, so mittig wie möglich, am besten gleichmäßig links und rechts."

                B_Pos.Text = "Kontrollmessung starten"
                ' The control measurement is a new spinning run when connected, or just the stored
                ' results again for a file source.
                If connected Then
                    nextpos = 8
                Else
                    nextpos = 10
                End If
                B_Neg.Text = "Neues Rad vermessen"
                nextneg = START

            Case Else
                ' Any unhandled state number offers a reset to START.
                T_Anweisung.Text = "Unerlaubter Zustand"

                B_Pos.Text = "Reset"
                nextpos = START
                B_Neg.Text = "Reset"
                nextneg = START
        End Select
    End Sub

    Private Sub Timer_TUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_TUpdate.Tick
        Dim voll As Double

        ' Fill level of the buffer relative to the trigger count. Example: 1600 of 3200 characters
        ' shows 50%.
        voll = MSComm1.InBufferCount / MSComm1.RThreshold * 100

        T_Anweisung.Text = MESSTEXT & voll.ToString("F0") & "%"
    End Sub

#End Region

#Region "Hilfsroutinen"
    ''' <summary>
    ''' Resets all plots to blank green and marks the result labels red "T.b.d." until
    ''' DisplayAndProcessData writes real values.
    ''' </summary>
    Private Sub Clear_Displays()
        P_Pos.BackColor = Color.Green
        P_Pos.Image = Nothing

        P_S1.BackColor = Color.Green
        P_S1.Image = Nothing

        P_S2.BackColor = Color.Green
        P_S2.Image = Nothing

        L_Gramm.Text = "T.b.d."
        L_Gramm.ForeColor = Color.Red

        L_Grad.Text = "T.b.d."
        L_Grad.ForeColor = Color.Red

        L_S1Gramm.Text = ""
        L_S1Grad.Text = ""
        L_S2Gramm.Text = ""
        L_S2Grad.Text = ""
    End Sub

    ' Darstellung der Kalibwerte
    Private Sub DisplayKalib(ByVal kindex As Integer)
        ' DisplayKalib plots each sensor over all records of the empty and weighted runs, with x
        ' taken from the record position rather than Index. Red lines mark the empty mean left of
        ' kindex and the weighted mean from kindex onward.
        Dim i As Integer
        Dim pen As New Pen(Color.GreenYellow, 1)

        Dim bild As Bitmap
        Dim bitti As Bitmap

        Dim x As Integer
        Dim y As Integer
        Dim lx As Integer
        Dim ly As Integer

        Dim max As Integer
        Dim min As Integer

        Dim hfak As Double
        Dim hnull As Double

        ' Displays Sensor 1
        bild = New Bitmap(P_S1.Width, P_S1.Height)

        ' Min - Max bestimmen
        max = DataMess(0).Sensor1
        min = DataMess(0).Sensor1
        ' Scans every record, including the empty-run part, so both levels fit the plot.
        For i = 1 To DataMess.Length - 1
            If DataMess(i).Sensor1 < min Then min = DataMess(i).Sensor1
            If DataMess(i).Sensor1 > max Then max = DataMess(i).Sensor1

        Next
        ' A flat curve would make the scale divide by zero, so its range is treated as 1.
        If max = min Then
            hfak = 1
        Else
            hfak = max - min
        End If

        ' Maps max to y = RANDO and min to y = Height - RANDU. Example: Height 110, min 1000, max
        ' 1100 gives hfak = 1 and hnull = 1105, so 1100 plots at 5 and 1000 at 105.
        hfak = (P_S1.Height - RANDO - RANDU) / hfak
        hnull = hfak * max + RANDO

        Using gbild As Graphics = Graphics.FromImage(bild)
            With gbild
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen.Color = Color.GreenYellow
                ' The first point sits at the left margin; each following point is joined to its
                ' predecessor.
                lx = RANDL
                ly = hnull - DataMess(0).Sensor1 * hfak
                For i = 1 To DataMess.Length - 1
                    ' x runs from RANDL to Width - RANDR across the whole record.
                    x = CInt(Math.Round(i / DataMess.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataMess(i).Sensor1 * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

                ' Markierung der zusatzgewichtfreien Zone
                pen.Color = Color.Red
                ' kindex is the first weighted record, so the empty-level line ends one record
                ' before it.
                x = CInt(Math.Round((kindex - 1) / DataMess.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                y = hnull - LeerS1 * hfak
                .DrawLine(pen, 0, y, x, y)

                ' Markierung der zusatzgewichtbehafteten Zone
                x = CInt(Math.Round(kindex / DataMess.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                ' KalibS1 here is still the raw weighted mean, because the conversion to counts
                ' per gram happens after this call.
                y = hnull - KalibS1 * hfak
                .DrawLine(pen, x, y, P_S1.Width, y)

            End With
        End Using

        P_S1.Image = bild

        ' Displays Sensor 2
        bitti = New Bitmap(P_S2.Width, P_S2.Height)

        ' Min - Max bestimmen
        max = DataMess(0).Sensor2
        ' Same scaling and markers for sensor 2, on its own bitmap and range.
        min = DataMess(0).Sensor2
        For i = 1 To DataMess.Length - 1
            If DataMess(i).Sensor2 < min Then min = DataMess(i).Sensor2
            If DataMess(i).Sensor2 > max Then max = DataMess(i).Sensor2
        Next
        If max = min Then
            hfak = 1
        Else
            hfak = max - min
        End If

        hfak = (P_S2.Height - RANDO - RANDU) / hfak
        hnull = hfak * max + RANDO

        Using gbitti As Graphics = Graphics.FromImage(bitti)
            With gbitti
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen.Color = Color.GreenYellow
                lx = RANDL
                ly = hnull - DataMess(0).Sensor2 * hfak
                For i = 1 To DataMess.Length - 1
                    x = CInt(Math.Round(i / DataMess.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataMess(i).Sensor2 * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next
                ' Markierung der zusatzgewichtfreien Zone
                pen.Color = Color.Red
                x = CInt(Math.Round((kindex - 1) / DataMess.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                y = hnull - LeerS2 * hfak
                .DrawLine(pen, 0, y, x, y)

                ' Markierung der zusatzgewichtbehafteten Zone
                x = CInt(Math.Round(kindex / DataMess.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                y = hnull - KalibS2 * hfak
                .DrawLine(pen, x, y, P_S2.Width, y)
            End With
        End Using

        P_S2.Image = bitti
    End Sub

    ' darstellung der Messwerte
    Private Sub DisplayAndProcessData()
        ' DisplayAndProcessData draws the position trace with its peak centres, then for each
        ' sensor draws the raw trace, a moving average, a baseline window, upward crossings and
        ' fitted sine periods. It then converts the amplitudes and phases into per-sensor masses
        ' and angles and sums them into one weight and direction.
        Dim i As Integer
        Dim bild As Bitmap
        Dim bitti As Bitmap

        Dim x As Integer
        Dim y As Integer
        Dim lx As Integer
        Dim ly As Integer

        Dim max As Integer
        Dim min As Integer

        Dim hfak As Double
        Dim hnull As Double
        Dim pen As Pen

        Dim quadsum As Double
        Dim nullwert As Integer
        Dim nullwerte() As Double
        Dim periods() As SinusPeriode
        Dim periods2() As SinusPeriode
        Dim posnull() As Integer 'Nulldurchgaenge in Pos
        Dim radius1 As Double
        Dim radius2 As Double
        Dim winkel1 As Double
        Dim winkel2 As Double
        Dim delta As Double
        Dim zeit As Double

        ' Despite their names, radius1/radius2 end up holding masses in kg computed per sensor
        ' below.
        radius1 = 0
        radius2 = 0

        Dim filterkurven As Integer()()
        ' Two filtered curves, index 0 for sensor 1 and index 1 for sensor 2.
        ReDim filterkurven(1)

        ' Half-width of the moving average (31 samples in all). It is also the margin the extremum
        ' searches keep from both ends, where the curve is unfiltered.
        Dim filtval As Byte = 15

        ' Displays Position
        bild = New Bitmap(P_Pos.Width, P_Pos.Height)

        ' Min - Max bestimmen
        max = DataPos(0)
        ' The position range sets both the plot scale and the 75% threshold used by
        ' GetPosPeakIndexes.
        min = DataPos(0)
        For i = 1 To DataPos.Length - 1
            If DataPos(i) < min Then min = DataPos(i)
            If DataPos(i) > max Then max = DataPos(i)
        Next
        ' A flat curve is given a range of 1 so the scale stays finite.
        If max = min Then
            hfak = 1
        Else
            hfak = max - min
        End If

        ' Same mapping as in DisplayKalib: max at the top margin, min at the bottom margin.
        hfak = (P_Pos.Height - RANDO - RANDU) / hfak
        hnull = hfak * max + RANDO

        ' DataPos indices at the centre of each position peak; the angle step below measures each
        ' sensor phase from them.
        posnull = GetPosPeakIndexes(min, max)

        Using gbild As Graphics = Graphics.FromImage(bild)
            With gbild
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen = New Pen(Color.GreenYellow, 1)
                lx = RANDL
                ly = hnull - DataPos(0) * hfak
                For i = 1 To DataPos.Length - 1
                    x = CInt(Math.Round(i / DataPos.Length * (P_Pos.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataPos(i) * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

                ' Nulldurchgaenge markieren
                pen.Color = Color.Red
                ' Red vertical lines at each peak centre, on the same x scale as the trace.
                For i = 0 To posnull.Length - 1
                    x = CInt(Math.Round(posnull(i) / DataPos.Length * (P_Pos.Width - RANDL - RANDR), 0)) + RANDL
                    .DrawLine(pen, x, 0, x, P_Pos.Height - 1)
                Next

            End With
        End Using

        ' Frees the previous bitmap before replacing it, because this method runs again on every
        ' resize in states 10-13.
        If P_Pos.Image IsNot Nothing Then P_Pos.Image.Dispose() ' altes Bild freigeben
        P_Pos.Image = bild

        ' Displays Effektivsensor 1
        bitti = New Bitmap(P_S1.Width, P_S1.Height)

        ' Min - Max bestimmen
        min = DataMess(0).Sensor1
        max = DataMess(0).Sensor1
        For i = 1 To DataMess.Length - 1
            If DataMess(i).Sensor1 < min Then min = DataMess(i).Sensor1
            If DataMess(i).Sensor1 > max Then max = DataMess(i).Sensor1
        Next
        If max = min Then
            hfak = 1
        Else
            hfak = max - min
        End If

        hfak = (P_S1.Height - RANDO - RANDU) / hfak
        hnull = hfak * max + RANDO

        ' Messkurve zeichnen
        filterkurven(0) = GetFilteredCurve(1, filtval)
        ' Finds the first high and first low. Whichever comes first opens the window, and the last
        ' extremum of the same kind closes it, so the window spans whole periods. Example: high at
        ' 40 and low at 70 gives a window from 40 to the last high.
        nullwert = GetFirstHighLowInFilteredS(filterkurven(0), filtval, True)
        max = GetFirstHighLowInFilteredS(filterkurven(0), filtval, False)
        If nullwert < max Then
            max = GetLastHighLowInFilteredS(filterkurven(0), filtval, True)
        Else
            nullwert = max
            max = GetLastHighLowInFilteredS(filterkurven(0), filtval, False)
        End If

        ' The mean of the filtered curve over that window serves as the baseline (quadsum) for
        ' crossings and sine fits.
        quadsum = GetNullwertFromFilteredS(filterkurven(0), nullwert, max)
        ' Fractional DataMess indices where the filtered curve rises through the baseline. The
        ' baseline is narrowed to Integer by the parameter type.
        nullwerte = GetNullDurchgaengeInFilteredS(filterkurven(0), nullwert, max, quadsum)

        ' Aufteilen inPeriods
        periods = GetSinusPeriods(nullwerte, quadsum, 1)

        Using gbitti As Graphics = Graphics.FromImage(bitti)
            With gbitti
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen.Color = Color.GreenYellow
                lx = RANDL
                ly = hnull - DataMess(0).Sensor1 * hfak
                For i = 1 To DataMess.Length - 1
                    ' x uses each record's Index over the DataPos length, so the sensor traces
                    ' line up with the position plot.
                    x = CInt(Math.Round(DataMess(i).Index / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataMess(i).Sensor1 * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

                ' Filterkurve zeichnen Blau
                pen.Color = Color.Blue
                lx = RANDL
                ' The filtered curve is drawn against the same Index-based x positions as the raw
                ' one.
                ly = hnull - filterkurven(0)(0) * hfak
                For i = 1 To DataMess.Length - 1
                    x = CInt(Math.Round(DataMess(i).Index / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - filterkurven(0)(i) * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

                ' Nullwert markieren
                lx = CInt(Math.Round(DataMess(nullwert).Index / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                ' Blue verticals mark the window ends, and the horizontal line between them shows
                ' the baseline level.
                .DrawLine(pen, lx, 0, lx, P_S1.Height - 1)
                x = CInt(Math.Round(DataMess(max).Index / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                .DrawLine(pen, x, 0, x, P_S1.Height - 1)
                y = hnull - quadsum * hfak
                .DrawLine(pen, lx, y, x, y)

                ' Nulldurchgaenge markieren
                pen.Color = Color.Red
                For i = 0 To nullwerte.Length - 1
                    ' Crossings are fractional record indices, so they are interpolated into
                    ' position indices before being placed.
                    x = CInt(Math.Round(GetPosIndexFromMessIndex(nullwerte(i)) / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                    .DrawLine(pen, x, 0, x, P_S1.Height - 1)
                Next

                ' Perioden abtragen
                For i = 0 To periods.Length - 1
                    ' Each fitted period starts on the baseline at its opening crossing.
                    lx = CInt(Math.Round(GetPosIndexFromMessIndex(periods(i).start) / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                    ly = hnull - quadsum * hfak ' wo?
                    ' Steps through position indices, so the fitted sine is drawn at position
                    ' resolution between the two crossings.
                    For t = GetPosIndexFromMessIndex(periods(i).start + 1) To GetPosIndexFromMessIndex(periods(i).ende)
                        x = CInt(Math.Round(t / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                        ' Evaluates the fitted amplitude on the position-index scale of the same
                        ' period.
                        y = hnull - SinusWert(periods(i).Amplitude, t, GetPosIndexFromMessIndex(periods(i).start), GetPosIndexFromMessIndex(periods(i).ende), quadsum) * hfak
                        .DrawLine(pen, lx, ly, x, y)
                        lx = x
                        ly = y
                    Next
                Next


            End With
        End Using

        If P_S1.Image IsNot Nothing Then P_S1.Image.Dispose() ' altes Bild freigeben
        P_S1.Image = bitti

        ' Displays Effektivsensor2
        Dim biline As Bitmap
        biline = New Bitmap(P_S2.Width, P_S2.Height)

        ' Min - Max bestimmen
        min = DataMess(0).Sensor2
        max = DataMess(0).Sensor2
        For i = 1 To DataMess.Length - 1
            If DataMess(i).Sensor2 < min Then min = DataMess(i).Sensor2
            If DataMess(i).Sensor2 > max Then max = DataMess(i).Sensor2
        Next
        If max = min Then
            hfak = 1
        Else
            hfak = max - min
        End If

        hfak = (P_S2.Height - RANDO - RANDU) / hfak
        hnull = hfak * max + RANDO

        ' Messkurve zeichnen
        filterkurven(1) = GetFilteredCurve(2, filtval)
        nullwert = GetFirstHighLowInFilteredS(filterkurven(1), filtval, True)
        max = GetFirstHighLowInFilteredS(filterkurven(1), filtval, False)
        If nullwert < max Then
            max = GetLastHighLowInFilteredS(filterkurven(1), filtval, True)
        Else
            nullwert = max
            max = GetLastHighLowInFilteredS(filterkurven(1), filtval, False)
        End If

        quadsum = GetNullwertFromFilteredS(filterkurven(1), nullwert, max)
        nullwerte = GetNullDurchgaengeInFilteredS(filterkurven(1), nullwert, max, quadsum)

        ' Aufteilen inPeriods
        periods2 = GetSinusPeriods(nullwerte, quadsum, 2)

        Using gbitti As Graphics = Graphics.FromImage(biline)
            With gbitti
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen.Color = Color.GreenYellow
                lx = RANDL
                ly = hnull - DataMess(0).Sensor2 * hfak
                For i = 1 To DataMess.Length - 1
                    x = CInt(Math.Round(DataMess(i).Index / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataMess(i).Sensor2 * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

                ' Filterkurve zeichnen Blau
                pen.Color = Color.Blue
                lx = RANDL
                ly = hnull - filterkurven(1)(0) * hfak
                For i = 1 To DataMess.Length - 1
                    x = CInt(Math.Round(DataMess(i).Index / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - filterkurven(1)(i) * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

                ' Nullwert markieren
                lx = CInt(Math.Round(DataMess(nullwert).Index / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                .DrawLine(pen, lx, 0, lx, P_S2.Height - 1)
                x = CInt(Math.Round(DataMess(max).Index / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                .DrawLine(pen, x, 0, x, P_S2.Height - 1)
                y = hnull - quadsum * hfak
                .DrawLine(pen, lx, y, x, y)

                ' Nulldurchgaenge markieren
                pen.Color = Color.Red
                For i = 0 To nullwerte.Length - 1
                    x = CInt(Math.Round(GetPosIndexFromMessIndex(nullwerte(i)) / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                    .DrawLine(pen, x, 0, x, P_S2.Height - 1)
                Next

                ' Perioden abtragen
                For i = 0 To periods2.Length - 1
                    lx = CInt(Math.Round(GetPosIndexFromMessIndex(periods2(i).start) / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                    ly = hnull - quadsum * hfak ' wo?
                    For t = GetPosIndexFromMessIndex(periods2(i).start + 1) To GetPosIndexFromMessIndex(periods2(i).ende)
                        x = CInt(Math.Round(t / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                        y = hnull - SinusWert(periods2(i).Amplitude, t, GetPosIndexFromMessIndex(periods2(i).start), GetPosIndexFromMessIndex(periods2(i).ende), quadsum) * hfak
                        .DrawLine(pen, lx, ly, x, y)
                        lx = x
                        ly = y
                    Next
                Next
            End With
        End Using
        ' One pen served all three plots through colour changes and is released only here.
        pen.Dispose()

        If P_S2.Image IsNot Nothing Then P_S2.Image.Dispose() ' altes Bild freigeben
        P_S2.Image = biline

        '--- Ergebnisverarbeitungen ---

        ' Radius ermitteln
        quadsum = 0
        ' For each period: Amplitude / KalibS1 gives grams, / 1000 gives kg and * 9.81 gives
        ' newtons. The period length in position samples times 0.001024 gives zeit, and m = F *
        ' zeit^2 / (4 * pi^2 * RadRadius) gives the mass in kg.
        For i = 0 To periods.Length - 1
            radius2 = periods(i).Amplitude / KalibS1 / 1000 * 9.81
            delta = GetPosIndexFromMessIndex(periods(i).ende) - GetPosIndexFromMessIndex(periods(i).start)
            zeit = delta * 0.001024
            ' Rearranged from F = m * (2*pi/zeit)^2 * RadRadius.
            radius2 = radius2 * zeit ^ 2 / (4 * RadRadius * Math.PI ^ 2)
            quadsum += radius2
        Next
        ' Averages the per-period masses and shows them in grams.
        radius1 = quadsum / periods.Length
        L_S1Gramm.Text = (radius1 * 1000).ToString("F1") & " g"

        quadsum = 0
        For i = 0 To periods2.Length - 1
            radius2 = periods2(i).Amplitude / KalibS2 / 1000 * 9.81
            delta = GetPosIndexFromMessIndex(periods2(i).ende) - GetPosIndexFromMessIndex(periods2(i).start)
            zeit = delta * 0.001024
            radius2 = radius2 * zeit ^ 2 / (4 * RadRadius * Math.PI ^ 2)
            quadsum += radius2
        Next
        radius2 = quadsum / periods2.Length
        L_S2Gramm.Text = (radius2 * 1000).ToString("F1") & " g"

        ' Winkel ermitteln
        quadsum = 0
        For i = 0 To periods.Length - 1
            ' Three quarters into a period is where the fitted sine reaches -Amplitude. That
            ' point, converted to a position index, is taken as the sensor's phase.
            zeit = periods(i).start + periods(i).Dauer * 0.75
            x = GetPosIndexFromMessIndex(zeit)
            nullwert = posnull.Length - 1
            ' Walks back to the last position peak at or before that point.
            While posnull(nullwert) > x
                nullwert -= 1
            End While
            ' One revolution is taken as the gap to the next peak, or to the previous one when the
            ' last peak was used.
            If nullwert < posnull.Length - 1 Then
                delta = posnull(nullwert + 1) - posnull(nullwert)
            Else
                delta = posnull(nullwert) - posnull(nullwert - 1)
            End If
            ' Fraction of a revolution in degrees. Example: peaks at 100 and 500 and x = 300 give
            ' 360 * 200 / 400 = 180.
            winkel2 = 360 * (x - posnull(nullwert)) / delta
            quadsum += winkel2
        Next
        ' Averages the per-period angles.
        winkel1 = quadsum / periods.Length
        L_S1Grad.Text = winkel1.ToString("F0") & " °"

        quadsum = 0
        For i = 0 To periods2.Length - 1
            zeit = periods2(i).start + periods2(i).Dauer * 0.75
            x = GetPosIndexFromMessIndex(zeit)
            nullwert = posnull.Length - 1
            While posnull(nullwert) > x
                nullwert -= 1
            End While
            If nullwert < posnull.Length - 1 Then
                delta = posnull(nullwert + 1) - posnull(nullwert)
            Else
                delta = posnull(nullwert) - posnull(nullwert - 1)
            End If
            winkel2 = 360 * (x - posnull(nullwert)) / delta
            quadsum += winkel2
        Next
        winkel2 = quadsum / periods2.Length
        L_S2Grad.Text = winkel2.ToString("F0") & " °"

        ' 'Gesamtwuchtgewicht und Winkel ermitteln
        delta = Math.Sqrt(radius1 ^ 2 + radius2 ^ 2 + (2 * radius1 * radius2 * Math.Cos(Math.PI * 2 * (winkel1 - winkel2) / 360))) * 1000
        ' delta above is the law-of-cosines sum of the two mass vectors in grams. Example: equal
        ' masses r at 30 deg and 90 deg give sqrt(3) * r * 1000.
        L_Gramm.Text = delta.ToString("F1")
        L_Gramm.ForeColor = Color.Black

        ' zeit and delta are the summed sine and cosine components of the two mass vectors.
        zeit = radius1 * Math.Sin(Math.PI * 2 * winkel1 / 360) + radius2 * Math.Sin(Math.PI * 2 * winkel2 / 360)
        delta = radius1 * Math.Cos(Math.PI * 2 * winkel1 / 360) + radius2 * Math.Cos(Math.PI * 2 * winkel2 / 360)
        ' Atan covers only -90 to 90 deg, so the quadrant is fixed afterwards. In the example
        ' above, 1.5 / 0.866 gives 60 deg.
        winkel2 = Math.Atan(zeit / delta) * 360 / (Math.PI * 2)
        ' Both components positive keeps the angle, a negative sine with a positive cosine adds
        ' 360, and the remaining cases add 180.
        If zeit > 0 And delta > 0 Then
            winkel2 = winkel2
        ElseIf zeit < 0 And delta > 0 Then
            winkel2 = winkel2 + 360
        Else
            winkel2 = winkel2 + 180
        End If
        L_Grad.Text = winkel2.ToString("F0")
        L_Grad.ForeColor = Color.Black


    End Sub

    ' darstellung der Messwerte
    Private Sub xDisplayAndProcessData()
        ' xDisplayAndProcessData draws only the raw position and sensor traces with the same
        ' scaling as DisplayAndProcessData, without filtering, markers or result labels.
        Dim bild As Bitmap = New Bitmap(P_Pos.Width, P_Pos.Height) ' Bitmap und Zeichenfläche einrichten
        Dim bitti As Bitmap
        Dim biline As Bitmap

        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim pen As Pen

        Dim hfak As Double
        Dim hnull As Double
        ' min/max are Bytes here, matching the DataPos element type.
        Dim min, max As Byte

        Dim max1, max2 As Integer
        Dim min1, min2 As Integer

        ' Displays Position

        ' Min - Max bestimmen
        max = DataPos(0)
        min = DataPos(0)
        For i = 1 To DataPos.Length - 1
            If DataPos(i) < min Then min = DataPos(i)
            If DataPos(i) > max Then max = DataPos(i)
        Next
        If max = min Then
            hfak = 1
        Else
            hfak = max - min
        End If

        hfak = (P_Pos.Height - RANDO - RANDU) / hfak
        hnull = hfak * max + RANDO

        Using gbild As Graphics = Graphics.FromImage(bild)
            With gbild
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen = New Pen(Color.GreenYellow, 1)
                lx = RANDL
                ly = hnull - DataPos(0) * hfak
                For i = 1 To DataPos.Length - 1
                    x = CInt(Math.Round(i / DataPos.Length * (P_Pos.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataPos(i) * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

            End With
        End Using

        P_Pos.Image = bild

        ' Displays Effektivsensor 1
        bitti = New Bitmap(P_S1.Width, P_S1.Height) ' Bitmap und Zeichenfläche einrichten

        ' Min - Max bestimmen
        min1 = DataMess(0).Sensor1
        max1 = DataMess(0).Sensor1
        For i = 1 To DataMess.Length - 1
            If DataMess(i).Sensor1 < min1 Then min1 = DataMess(i).Sensor1
            If DataMess(i).Sensor1 > max1 Then max1 = DataMess(i).Sensor1
        Next
        If max1 = min1 Then
            hfak = 1
        Else
            hfak = max1 - min1
        End If

        hfak = (P_S1.Height - RANDO - RANDU) / hfak
        hnull = hfak * max1 + RANDO

        Using gbitti As Graphics = Graphics.FromImage(bitti)
            With gbitti
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen.Color = Color.GreenYellow
                lx = RANDL
                ly = hnull - DataMess(0).Sensor1 * hfak
                For i = 1 To DataMess.Length - 1
                    ' Sensor x positions use Index, as in DisplayAndProcessData.
                    x = CInt(Math.Round(DataMess(i).Index / DataPos.Length * (P_S1.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataMess(i).Sensor1 * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

            End With
        End Using

        P_S1.Image = bitti

        ' Displays Effektivsensor2
        biline = New Bitmap(P_S2.Width, P_S2.Height) ' Bitmap und Zeichenfläche einrichten

        ' Min - Max bestimmen
        min2 = DataMess(0).Sensor2
        max2 = DataMess(0).Sensor2
        For i = 1 To DataMess.Length - 1
            If DataMess(i).Sensor2 < min2 Then min2 = DataMess(i).Sensor2
            If DataMess(i).Sensor2 > max2 Then max2 = DataMess(i).Sensor2
        Next
        If max2 = min2 Then
            hfak = 1
        Else
            hfak = max2 - min2
        End If

        hfak = (P_S2.Height - RANDO - RANDU) / hfak
        hnull = hfak * max2 + RANDO

        Using gbiline As Graphics = Graphics.FromImage(biline)
            With gbiline
                .Clear(Color.Green)

                ' SmoothingMode setzen
                .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' Messkurve zeichnen
                pen.Color = Color.GreenYellow
                lx = RANDL
                ly = hnull - DataMess(0).Sensor2 * hfak
                For i = 1 To DataMess.Length - 1
                    x = CInt(Math.Round(DataMess(i).Index / DataPos.Length * (P_S2.Width - RANDL - RANDR), 0)) + RANDL
                    y = hnull - DataMess(i).Sensor2 * hfak
                    .DrawLine(pen, lx, ly, x, y)
                    lx = x
                    ly = y
                Next

            End With
        End Using

        P_S2.Image = biline
    End Sub

    ''' <summary>
    ''' Returns the DataPos indices of the middle of each pulse that rises above 75% of the position
    ''' range. It skips 3 samples after each edge so noise near the threshold is not counted twice.
    ''' Uses the same spare-slot growth as the parsers.
    ''' </summary>
    Private Function GetPosPeakIndexes(ByVal min As Byte, ByVal max As Byte) As Integer()
        Dim pos As Integer
        Dim start As Integer
        Dim ende As Integer
        Dim loc(0) As Integer
        Dim pause As Boolean
        Dim schwelle As Byte

        ' Bottum not higer 3/4 start
        schwelle = (max - min) * 0.75 + min

        ' First Bottom
        pos = 0
        ' Skips samples that start above the threshold, so the first pulse counted begins with a
        ' rising edge.
        While DataPos(pos) > schwelle And pos < DataPos.Length
            pos += 1
        End While

        ' First Top
        pos += 3
        ' Each pass looks for one rising edge (>= threshold) and then one falling edge (<=
        ' threshold).
        While pos < DataPos.Length
            ' Up-Phase
            pause = False
            While pos < DataPos.Length And Not pause
                If DataPos(pos) >= schwelle Then
                    pause = True
                    start = pos
                End If
                pos += 1
            End While
            If pause Then
                ' Down-Phase
                pos += 3
                ' The falling edge is searched only after a rising edge was found.
                pause = False
                While pos < DataPos.Length And Not pause
                    If DataPos(pos) <= schwelle Then
                        pause = True
                        ende = pos
                    End If
                    pos += 1
                End While
            End If

            If pause Then
                ' Midpoint of the pulse. Example: start 200 and ende 220 gives 210.
                loc(loc.Length - 1) = (ende - start) / 2 + start
                ReDim Preserve loc(loc.Length)
                ' Down-Phase(s)
                pos += 3
            End If
        End While
        ' Drops the spare slot; with no complete pulse the result is empty.
        ReDim Preserve loc(loc.Length - 2)

        Return loc
    End Function

    ''' <summary>
    ''' Centred moving average over 2*anz+1 records of the chosen sensor (kan 1 or 2). The first and
    ''' last anz entries keep the raw value because they lack a full window. Example: anz 15
    ''' averages indices 15 to Length-16 over 31 records.
    ''' </summary>
    Private Function GetFilteredCurve(ByVal kan As Byte, ByVal anz As Byte) As Integer()
        Dim w, z As Integer
        Dim lo As Integer()

        ReDim lo(DataMess.Length - 1)

        ' Leading records are copied unfiltered.
        For w = 0 To anz - 1
            If kan = 1 Then lo(w) = DataMess(w).Sensor1
            If kan = 2 Then lo(w) = DataMess(w).Sensor2
        Next

        For w = anz To DataMess.Length - anz - 1
            lo(w) = 0

            For z = w - anz To w + anz
                If kan = 1 Then lo(w) += DataMess(z).Sensor1
                If kan = 2 Then lo(w) += DataMess(z).Sensor2
            Next

            ' Integer assignment rounds the average.
            lo(w) = lo(w) / (2 * anz + 1)
        Next

        ' Trailing records are copied unfiltered.
        For w = DataMess.Length - anz To DataMess.Length - 1
            If kan = 1 Then lo(w) = DataMess(w).Sensor1
            If kan = 2 Then lo(w) = DataMess(w).Sensor2
        Next

        Return lo
    End Function

    ''' <summary>
    ''' Scans forward for the first index whose 7-sample centred mean is above (high) or below (low)
    ''' both the 7-sample means just before and just after it. glwert keeps the scan clear of the
    ''' unfiltered edges. Returns 0 when nothing qualifies.
    ''' </summary>
    Private Function GetFirstHighLowInFilteredS(ByVal filteredS() As Integer, ByVal glwert As Integer, ByVal high As Boolean) As Integer
        Dim filt As Byte = 3
        Dim anz As Byte
        Dim z As Integer
        Dim acc As Double
        Dim posw As Integer
        Dim result As Boolean
        Dim outc As Double
        Dim incom As Double

        ' filt 3 gives a window of anz = 7 samples.
        anz = 2 * filt + 1
        result = False

        ' Max/Min finden
        posw = glwert + anz
        ' Starts at glwert + anz and stops anz short of the far unfiltered zone, so every window
        ' stays inside the array.
        While posw < filteredS.Length - 1 - glwert - anz And Not result

            acc = 0
            For z = posw - filt To posw + filt
                acc += filteredS(z)
            Next
            acc /= anz

            outc = 0
            For z = posw - anz To posw - 1
                outc += filteredS(z)
            Next
            outc /= anz

            incom = 0
            For z = posw + 1 To posw + anz
                incom += filteredS(z)
            Next
            incom /= anz

            ' A strict comparison on both sides is required, so a plateau of equal means is passed
            ' over.
            If high Then
                If acc > outc And acc > incom Then
                    result = True
                Else
                    posw += 1
                End If
            Else
                If acc < outc And acc < incom Then
                    result = True
                Else
                    posw += 1
                End If
            End If
        End While

        ' Je nach Ergebnis
        If result Then
            Return posw
        Else
            ' 0 lies below every start index used by the scan, so callers can treat it as "none
            ' found".
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Mirror of GetFirstHighLowInFilteredS that scans backward from the end. It returns the last
    ''' qualifying index, or 0.
    ''' </summary>
    Private Function GetLastHighLowInFilteredS(ByVal filteredS() As Integer, ByVal glwert As Integer, ByVal high As Boolean) As Integer
        Dim filt As Byte = 3
        Dim anz As Byte
        Dim z As Integer
        Dim acc As Double
        Dim posw As Integer
        Dim result As Boolean
        Dim outc As Double
        Dim incom As Double

        anz = 2 * filt + 1
        result = False

        ' Max/Min finden
        posw = filteredS.Length - 1 - glwert - anz
        ' Stops glwert + anz from the start, so the window never reaches the unfiltered head.
        While posw > glwert + anz And Not result

            acc = 0
            For z = posw - filt To posw + filt
                acc += filteredS(z)
            Next
            acc /= anz

            outc = 0
            For z = posw - anz To posw - 1
                outc += filteredS(z)
            Next
            outc /= anz

            incom = 0
            For z = posw + 1 To posw + anz
                incom += filteredS(z)
            Next
            incom /= anz

            If high Then
                If acc > outc And acc > incom Then
                    result = True
                Else
                    posw -= 1
                End If
            Else
                If acc < outc And acc < incom Then
                    result = True
                Else
                    posw -= 1
                End If
            End If
        End While

        ' Je nach Ergebnis
        If result Then
            Return posw
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Mean of filteredS over the inclusive range start..ende. Example: start 10 and ende 19 divide
    ''' the sum by 10.
    ''' </summary>
    Private Function GetNullwertFromFilteredS(ByVal filteredS() As Integer, ByVal start As Integer, ByVal ende As Integer) As Double
        Dim acc As Double
        Dim idx As Integer

        acc = 0
        For idx = start To ende
            acc += filteredS(idx)
        Next
        ' The inclusive count is ende - start + 1.
        acc /= ende - start + 1

        Return acc
    End Function

    ''' <summary>
    ''' Finds upward crossings of Nullwert between start and ende, using 4-sample means just before
    ''' and just after each index. A crossing opens when the trailing mean is below and the leading
    ''' mean above, and closes once both are above. The result holds fractional indices of upward
    ''' crossings only.
    ''' </summary>
    Private Function GetNullDurchgaengeInFilteredS(ByVal filteredS() As Integer, ByVal start As Integer, ByVal ende As Integer, ByVal Nullwert As Integer) As Double()
        Dim anz As Byte
        Dim idx2 As Integer
        Dim idx As Integer
        Dim out, inc As Double
        Dim nulldurch As Double
        Dim acthit As Boolean
        Dim oldidx As Integer
        Dim result(0) As Double

        ' Four-sample averages smooth out single-sample jitter around the baseline.
        anz = 4 ' Anzahl K
        acthit = False
        idx = start + anz

        ' Keeps idx + anz - 1 inside the range given by the caller.
        Do While idx < ende - anz ' Prevent out of bounds
            ' out value
            out = 0
            For idx2 = idx - anz + 1 To idx
                out += filteredS(idx2)
            Next
            out /= anz ' Durchschnitt!!

            ' incoming value
            inc = 0
            For idx2 = idx To idx + anz - 1
                inc += filteredS(idx2)
            Next
            inc /= anz

            ' oldidx remembers the last point whose trailing mean was still below the baseline.
            If Not acthit And out < Nullwert And inc > Nullwert Then
                oldidx = idx - 1
                acthit = True
            End If

            If acthit And out > Nullwert And inc > Nullwert Then
                ' geht pass, berechnung
                nulldurch = idx
                acthit = False

                out -= Nullwert
                inc = 0
                For idx2 = oldidx To oldidx + anz - 1
                    inc += filteredS(idx2)
                Next
                inc /= anz
                inc = Nullwert - inc
                ' Linear interpolation between oldidx (inc below the baseline) and idx (out above
                ' it). Example: oldidx 100, idx 104, 30 below and 10 above gives 100 + 4 * 30 / 40
                ' = 103.
                nulldurch = oldidx + (nulldurch - oldidx) * inc / (inc + out)

                ' speichern
                result(result.Length - 1) = nulldurch
                ReDim Preserve result(result.Length)
            End If

            idx += 1
        Loop

        ' Drops the spare slot; no crossings give an empty array.
        ReDim Preserve result(result.Length - 2)

        Return result
    End Function

    ''' <summary>
    ''' For each pair of consecutive crossings, fits the amplitude of one sine period around
    ''' Nullwert by least squares over the records between them. Amplitude is the only free
    ''' parameter; start, end and baseline are fixed by the crossings.
    ''' </summary>
    Private Function GetSinusPeriods(ByVal NullIndexes() As Double, ByVal Nullwert As Integer, ByVal kan As Byte) As SinusPeriode()
        Dim val As Double
        Dim result As SinusPeriode() = New SinusPeriode(0) {}
        Dim i As Integer
        Dim x As Integer
        Dim wert As Integer
        Dim ende As Integer
        Dim sinq, sinok As Long
        Dim sindelta As Integer
        Dim oldsinok As Long
        ' Coarse-to-fine step sizes: up by 2000, back down by 500, then up by 200.
        Dim steigerung() As Integer = New Integer() {2000, 500, 200}
        Dim y As Integer
        Dim start As Integer

        ' Alle Perioden durchgehen
        For i = 0 To NullIndexes.Length - 2
            ' Zeitdauer
            val = NullIndexes(i + 1) - NullIndexes(i)
            ' Starts from amplitude 0; its error is the first reference.
            sinq = 0
            sinok = 0
            sindelta = 0
            ' Only whole records strictly inside the crossing pair are compared: Ceiling of the
            ' opening crossing up to Floor of the closing one.
            start = Math.Ceiling(NullIndexes(i))
            ende = Math.Floor(NullIndexes(i + 1))

            ' alle Werte der Periode durchgehen, beginnend von 0
            For x = start To ende
                If kan = 1 Then wert = DataMess(x).Sensor1
                If kan = 2 Then wert = DataMess(x).Sensor2
                ' Sinusamplitude
                y = SinusWert(sindelta, x, NullIndexes(i), NullIndexes(i + 1), Nullwert)
                ' quadquad für die Differenz ermitteln
                sinq = (wert - y) ^ 2
                ' aufaddieren
                sinok += sinq
            Next
            ' oldsinok starts above the error, so each search loop runs at least once.
            oldsinok = sinok + 1

            ' gleich erstes ok?
            While sinok < oldsinok
                ' dann einmal erhöhen
                oldsinok = sinok
                sinok = 0
                ' Each loop keeps stepping while the squared error falls, so it ends one step past
                ' the best value. The next, smaller step in the opposite direction walks back.
                sindelta += steigerung(0)
                For x = start To ende
                    If kan = 1 Then wert = DataMess(x).Sensor1
                    If kan = 2 Then wert = DataMess(x).Sensor2
                    ' Sinusamplitude
                    y = SinusWert(sindelta, x, NullIndexes(i), NullIndexes(i + 1), Nullwert)
                    ' quadquad für die Differenz ermitteln
                    sinq = (wert - y) ^ 2
                    ' aufaddieren
                    sinok += sinq
                Next

            End While

            oldsinok = sinok + 1
            While sinok < oldsinok
                ' dann einmal erhöhen
                oldsinok = sinok
                sinok = 0
                ' Example with a best amplitude near 5350: the 2000 steps stop at 6000, and the
                ' 500 steps stop at 5000.
                sindelta -= steigerung(1)
                For x = start To ende
                    If kan = 1 Then wert = DataMess(x).Sensor1
                    If kan = 2 Then wert = DataMess(x).Sensor2
                    ' Sinusamplitude
                    y = SinusWert(sindelta, x, NullIndexes(i), NullIndexes(i + 1), Nullwert)
                    ' quadquad für die Differenz ermitteln
                    sinq = (wert - y) ^ 2
                    ' aufaddieren
                    sinok += sinq
                Next

            End While

            oldsinok = sinok + 1
            While sinok < oldsinok
                ' dann einmal erhöhen
                oldsinok = sinok
                sinok = 0
                ' Continuing that example, the 200 steps stop at 5600, and the correction below
                ' leaves 5400.
                sindelta += steigerung(2)
                For x = start To ende
                    If kan = 1 Then wert = DataMess(x).Sensor1
                    If kan = 2 Then wert = DataMess(x).Sensor2
                    ' Sinusamplitude
                    y = SinusWert(sindelta, x, NullIndexes(i), NullIndexes(i + 1), Nullwert)
                    ' quadquad für die Differenz ermitteln
                    sinq = (wert - y) ^ 2
                    ' aufaddieren
                    sinok += sinq
                Next

            End While
            ' Undoes the last 200 step, which had raised the error.
            sindelta -= steigerung(2)

            ' Dauer is the crossing distance in records; start and ende stay fractional record
            ' indices.
            result(result.Length - 1).Dauer = val
            result(result.Length - 1).Amplitude = sindelta
            result(result.Length - 1).start = NullIndexes(i)
            result(result.Length - 1).ende = NullIndexes(i + 1)
            ReDim Preserve result(result.Length)
        Next
        ReDim Preserve result(result.Length - 2)

        Return result
    End Function

    ''' <summary>
    ''' One fitted sine period: Amplitude in raw sensor counts, and Dauer, start and ende in
    ''' (fractional) DataMess indices.
    ''' </summary>
    Public Structure SinusPeriode
        Public Amplitude As Integer
        Public Dauer As Double
        Public start As Double
        Public ende As Double
    End Structure

    ''' <summary>
    ''' Value of a full sine period that starts at start, on top of nullwert. The Integer parameters
    ''' round fractional crossing positions. Example: amplitude 1000, start 0, ende 40, index 10
    ''' gives nullwert + 1000.
    ''' </summary>
    Private Function SinusWert(ByVal amplitude As Integer, ByVal index As Integer, ByVal start As Integer, ByVal ende As Integer, ByVal nullwert As Integer) As Integer
        Return nullwert + Math.Round(amplitude * Math.Sin(2 * Math.PI * (index - start) / (ende - start)))
    End Function

    ''' <summary>
    ''' Converts a fractional DataMess index into a DataPos index by interpolating between the Index
    ''' fields of the neighbouring records. Example: 10.25 with Index values 30 and 33 gives 30 +
    ''' Round(0.75) = 31.
    ''' </summary>
    Private Function GetPosIndexFromMessIndex(ByVal MessIndex As Double) As Integer
        Dim start, ende As Integer
        Dim delta As Double
        start = DataMess(Math.Floor(MessIndex)).Index
        ende = DataMess(Math.Ceiling(MessIndex)).Index
        delta = MessIndex - Math.Floor(MessIndex)
        Return start + Math.Round((ende - start) * delta)
    End Function

    ''' <summary>
    ''' One parsed frame: Index is the DataPos position of its first position byte, and
    ''' Sensor1/Sensor2 are its 24-bit readings.
    ''' </summary>
    Public Structure Messdatum
        Dim Index As Integer
        Dim Sensor1 As Integer
        Dim Sensor2 As Integer
    End Structure

#End Region

End Class

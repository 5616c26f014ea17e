' Lets the user pick an MSCONS text file and, on a BackgroundWorker, checks it, splits it by
' location and hands it to a CSV, Excel or Calc converter. The open button starts the worker.
' DoWork shows the file dialog, reads the whole file into one string and then runs fixed steps in
' order: the mandatory segment check, the location and city lookup, the message type, distinct
' location keys, splitting into parts, counting LIN segments and choosing the converter. Status
' lines reach the list box through ReportProgress and ProgressChanged, and the worker replaces the
' newest line through Invoke. The cancel button only sets the shared abbruch flag, which the
' worker polls inside its loops.
Imports System.Threading
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds "Csv", "Excel" or "Calc", set just before the matching converter is called, and reset
    ''' to an empty string after the conversion step.
    ''' </summary>
    Dim konverterStatus As String
    ''' <summary>
    ''' Set on the UI thread and polled by the worker. DoWork clears it only after the conversion
    ''' step, so the Exit Sub paths taken when it is seen skip that reset.
    ''' </summary>
    Dim abbruch As Boolean
    ''' <summary>
    ''' Assigned from BackgroundWorker1 on load and used for every ReportProgress call. VB names
    ''' ignore case, so inside this class this field hides the Thread type, which is why the Sleep
    ''' calls spell out System.Threading.
    ''' </summary>
    Dim thread As BackgroundWorker

    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ImageButton1 As VbPowerPack.ImageButton
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents ImageButton2 As VbPowerPack.ImageButton

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        thread = BackgroundWorker1
        BalloonTipps()
    End Sub

    'Öffnen und konvertieren, der Dateidialog kommt aus DoWork
    Private Sub ImageButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImageButton1.Click
        ' RunWorkerAsync throws InvalidOperationException if the worker is still busy with an
        ' earlier run.
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub ImageButton2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImageButton2.Click
        ' The worker only notices the flag at its next poll, in the postcode search, the LOC scan,
        ' the split loop or the LIN count. It does not see it during sleeps or dialogs.
        abbruch = True
    End Sub

    'Tipp neben dem Button einblenden, solange die Maus darüber steht
    Private Sub ImageButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImageButton1.MouseEnter, ImageButton2.MouseEnter
        If sender Is ImageButton1 Then
            frmToolTip.GlobalForm.lblToolTip.Text = "MSCONS-Datei öffnen und konvertieren"
        Else
            frmToolTip.GlobalForm.lblToolTip.Text = "Konvertierung abbrechen"
        End If
        ' Width and PointToScreen are called late-bound on sender. The window is placed 5 pixels
        ' to the right of the button's top edge in screen coordinates and opens fully transparent.
        frmToolTip.GlobalForm.Opacity = 0
        frmToolTip.GlobalForm.Location = sender.PointToScreen(New Point(sender.Width + 5, 0))
        frmToolTip.GlobalForm.Show()
    End Sub

    Private Sub ImageButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImageButton1.MouseLeave, ImageButton2.MouseLeave
        frmToolTip.GlobalForm.Close()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so it touches controls only through Invoke and shows dialogs
    ''' through dialogZeigen. The Finally below runs prozessAbschliessen on every way out, including
    ''' each Exit Sub.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try

            Dim o As New OpenFileDialog
            Dim Path As String = ""
            ' oeffnen.txt in the program folder remembers the directory of the last opened file.
            If File.Exists(My.Application.Info.DirectoryPath & "\oeffnen.txt") Then
                Path = (My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\oeffnen.txt"))
            End If
            ' And evaluates both sides, so Directory.Exists also runs for an empty path, where it
            ' returns False.
            If Not Path = "" And Directory.Exists(Path) Then
                o.InitialDirectory = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\oeffnen.txt")
            End If
            o.Filter = "MSCONS-Dateien (*.txt)|*.txt"
            o.FilterIndex = 1
            o.RestoreDirectory = True
            o.Title = "MSCONS-Datei öffnen:"
            Invoke(Sub() Me.BringToFront())
            ' The dialog result is ignored. A cancelled dialog shows up as an empty FileName in
            ' the check below.
            dialogZeigen(Function() o.ShowDialog(Me))
            Path = o.FileName

            ' On success the chosen file's directory overwrites oeffnen.txt, written in the system
            ' default encoding.
            If Path = "" Then
                Exit Sub
            Else : My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\oeffnen.txt", System.IO.Path.GetDirectoryName(o.FileName), False, Encoding.Default)
            End If

            System.Threading.Thread.Sleep(500)
            Invoke(New image2AktivierenDelegate(AddressOf image2Aktivieren), New Object() {""})

            ' TextFieldParser is used only for ReadToEnd, so the whole file becomes one string
            ' read in the system default encoding.
            Using MSCONSDatei1 As New TextFieldParser((Path), Encoding.Default)

                Dim dateiText As String
                dateiText = MSCONSDatei1.ReadToEnd
                ' Steuerelemente ändert der Worker nur über Invoke auf dem Thread des Fensters; so kommt
                ' jedes Entfernen einer Statuszeile nach den zuvor gemeldeten Zeilen an.
                Invoke(Sub() TextBox1.Text = Path)
                ' Each segment tag is looked up with Contains anywhere in the text. It does not
                ' have to start a segment.
                Dim pflichtSegmente As String() = {"UNB+", "UNH+", "BGM+", "DTM+", "UNS+", "UNT+", "UNZ+"}
                Dim zaehlerSegmente As Integer
                Invoke(Sub() ListBox1.Items.Clear())
                zaehlerSegmente = 0


                'Überprüfung der vorhandenen Serviegsegmente
                thread.ReportProgress(0, "Überprüfung, ob alle wichtigen Service-Segmente vorhanden...")
                'Threads (ListBoxen) hintereinander abarbeiten!
                System.Threading.Thread.Sleep(1000)

                ' The first missing tag stops the run. For example, if BGM+ is absent, i reaches
                ' 2, the error box appears and the pending status line is replaced with "failed".
                ' "ok" is written only when index 6 also passes.
                For i As Integer = 0 To pflichtSegmente.Length - 1
                    If Not dateiText.Contains(pflichtSegmente(i)) Then
                        dialogZeigen(Function() MessageBox.Show(Me, "Bezeichner """ & pflichtSegmente(i) & """ fehlt in der MSCONS-Datei!", "Überprüfung nicht bestanden", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1))
                        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                        thread.ReportProgress(0, "Überprüfung, ob alle wichtigen Service-Segmente vorhanden... fehlgeschlagen!")
                        Exit Sub
                    Else
                        If i = pflichtSegmente.Length - 1 Then
                            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                            thread.ReportProgress(0, "Überprüfung, ob alle wichtigen Service-Segmente vorhanden... ok!")
                        End If
                    End If
                Next

                Dim infoDaten As New List(Of String)
                'Lokation zum Zähler
                zaehlerSegmente = 0

                ' Takes the 33 characters that end just before the terminator of the first LOC
                ' segment. If they contain a colon, the window moves left until it does not. For
                ' example, with ":89" before the apostrophe, z stops at 3 and the window ends
                ' right before the colon. If fewer characters precede the window, Substring throws
                ' and the outer Catch reports it.
                If Not dateiText.IndexOf("LOC+", zaehlerSegmente) = -1 Then
                    zaehlerSegmente = dateiText.IndexOf("LOC+", zaehlerSegmente)
                    zaehlerSegmente = dateiText.IndexOf("'", zaehlerSegmente)
                    Dim z As Integer = 0
                    While (dateiText.Substring(zaehlerSegmente - 33 - z, 33).Contains(":") = True)
                        z += 1
                    End While
                    infoDaten.Add(dateiText.Substring(zaehlerSegmente - 33 - z, 33))

                    ' The first two characters of the location id pick a country name. Any other
                    ' code is stored unchanged as entry 1.
                    Select Case infoDaten(0).Substring(0, 2)
                        Case "DE" : infoDaten.Add("Deutschland")
                        Case "AT" : infoDaten.Add("Österreich")
                        Case "CH" : infoDaten.Add("Schweiz")
                        Case "LU" : infoDaten.Add("Luxemburg")
                        Case "FR" : infoDaten.Add("Frankreich")
                        Case Else : infoDaten.Add(infoDaten(0).Substring(0, 2))
                    End Select

                    ' Characters 8 to 12 of the id are the starting postcode. CInt drops leading
                    ' zeros, so "01067" becomes 1067, and the padding below turns it back into
                    ' "01067".
                    Dim zaehler As Integer = CInt(infoDaten(0).Substring(8, 5))
                    ' Caps the search at 4100 postcodes, counting down from the id's postcode. At
                    ' 3600, after 500 misses, the status line is replaced with a "takes longer"
                    ' note.
                    Dim suchiterationen As Integer = 4100
                    Dim stadt As String = ""
                    Dim plz As String = ""
                    zaehlerSegmente = 0

                    System.Threading.Thread.Sleep(2000)
                    thread.ReportProgress(0, "Ermittle Stadt aus PLZ...")
                    Using plzDatei As New TextFieldParser((My.Application.Info.DirectoryPath & "\plz.txt"), Encoding.Default)
                        Dim plzText As String
                        plzText = plzDatei.ReadToEnd

                        ' Only German locations are searched. For any other country, stadt stays
                        ' empty and the step is reported as failed.
                        If infoDaten(1) = "Deutschland" Then
                            While (suchiterationen > 0)
                                If (abbruch = True) Then Exit Sub

                                If zaehler.ToString.Length < 5 Then
                                    plz = "0" & zaehler.ToString
                                Else
                                    plz = zaehler.ToString
                                End If
                                ' On a hit the code steps back 80 characters, finds the next "#",
                                ' and takes the text from there up to three spaces as the city
                                ' name. It relies on that layout in plz.txt.
                                If Not plzText.IndexOf(plz, zaehlerSegmente) = -1 Then
                                    zaehlerSegmente = plzText.IndexOf(plz, zaehlerSegmente) - 80
                                    zaehlerSegmente = plzText.IndexOf("#", zaehlerSegmente)
                                    Dim endePos As Integer = plzText.IndexOf("   ", zaehlerSegmente)
                                    stadt = plzText.Substring(zaehlerSegmente + 1, endePos - zaehlerSegmente - 1)
                                    Exit While
                                Else
                                    ' On a miss the search restarts from the beginning of plz.txt
                                    ' with the next lower number, and stops once the number
                                    ' reaches 0.
                                    zaehlerSegmente = 0
                                    zaehler -= 1
                                    If zaehler = 0 Then Exit While
                                End If

                                If suchiterationen = 3600 Then
                                    Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                                    thread.ReportProgress(0, "Ermittle Stadt aus PLZ... (Suche dauert länger an!)")
                                End If

                                suchiterationen -= 1
                            End While
                        End If
                    End Using

                    If Not stadt = "" Then
                        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                        thread.ReportProgress(0, "Ermittle Stadt aus PLZ... ok!")
                    Else : Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                        thread.ReportProgress(0, "Ermittle Stadt aus PLZ... fehlgeschlagen!")
                    End If

                    ' Stores the id's own five digits, not the lower number that may have produced
                    ' the city.
                    infoDaten.Add(infoDaten(0).Substring(8, 5) & " " & stadt)
                    ' Characters 13 to 32 are the rest of the 33-character id.
                    infoDaten.Add(infoDaten(0).Substring(13, 20))

                    System.Threading.Thread.Sleep(2000)
                    thread.ReportProgress(0, "Überprüfung, ob alle Lokationsdaten vorhanden...")
                    For i As Integer = 0 To infoDaten.Count - 1
                        ' In VB, comparing a String to Nothing with = is also true for an empty
                        ' string.
                        If infoDaten(i) = Nothing Then
                            System.Threading.Thread.Sleep(500)
                            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                            thread.ReportProgress(0, "Überprüfung, ob alle Lokationsdaten vorhanden... fehlgeschlagen!")
                        End If
                        If i = infoDaten.Count - 1 Then
                            System.Threading.Thread.Sleep(500)
                            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                            thread.ReportProgress(0, "Überprüfung, ob alle Lokationsdaten vorhanden... ok!")
                        End If
                    Next
                End If

                'Nachrichtenart und Empfänger
                zaehlerSegmente = 0
                ' Reads the two characters before the first apostrophe after UNB+, which are the
                ' last two characters of the UNB segment. For example, "...+EM'" gives
                ' "Energiemenge". Without a LOC segment, this entry becomes the first item in the
                ' list.
                If dateiText.IndexOf("UNB+", zaehlerSegmente) = -1 Then
                    infoDaten.Add("nicht bekannt!")
                Else
                    zaehlerSegmente = dateiText.IndexOf("UNB+", zaehlerSegmente)
                    zaehlerSegmente = dateiText.IndexOf("'", zaehlerSegmente)
                    Dim typ As String = dateiText.Substring(zaehlerSegmente - 2, 2)
                    Select Case typ
                        Case "LG" : infoDaten.Add("Tages-Lastgang")
                        Case "EM" : infoDaten.Add("Energiemenge")
                        Case "TL" : infoDaten.Add("Lastgang für beliebige Zeiträume")
                        Case "VL" : infoDaten.Add("Zählerstand")
                        Case Else : infoDaten.Add("nicht bekannt!")
                    End Select
                End If

                thread.ReportProgress(0, "Überprüfung, wieviele Spalten benötigt werden...")
                'Überprüfung der benötigten "Spaltenanzahl"
                Dim vergleichsListe As New List(Of String)
                Dim vergleichsString As String = ""
                zaehlerSegmente = 0
                ' Collects the 20 characters before each LOC segment's terminator as a key.
                ' Duplicates are skipped, so the keys keep the order in which they first appear.
                ' Adding 1 moves past the apostrophe so the next search moves forward.
                While (dateiText.IndexOf("LOC+", zaehlerSegmente) > -1)
                    Application.DoEvents()
                    If (abbruch = True) Then Exit Sub

                    zaehlerSegmente = dateiText.IndexOf("LOC+", zaehlerSegmente)
                    zaehlerSegmente = dateiText.IndexOf("'", zaehlerSegmente)
                    vergleichsString = dateiText.Substring(zaehlerSegmente - 20, 20)
                    If Not vergleichsListe.Contains(vergleichsString) Then
                        vergleichsListe.Add(vergleichsString)
                    End If
                    zaehlerSegmente += 1
                End While

                'Jetzt werden die verschiedenen Teildateien nach Lokationen sortiert!
                Dim ausgabe As New List(Of String)
                zaehlerSegmente = 0
                Dim schluessel As String = ""
                Dim startDatei As Integer
                ' On pass i the key is the next distinct location. On the last pass the index is
                ' past the end of the list, and the caught exception makes UNZ+ the key.
                For i As Integer = 1 To vergleichsListe.Count
                    Application.DoEvents()
                    If (abbruch = True) Then Exit Sub
                    Try
                        schluessel = vergleichsListe(i) 'alten Text speichern!
                    Catch ex As Exception
                        schluessel = "UNZ+"
                    End Try
                    zaehlerSegmente = dateiText.IndexOf(schluessel, zaehlerSegmente)
                    ' Backs up 120 characters before the key, then moves to the first segment
                    ' start after an apostrophe. QTY-like segments starting with Q are stepped
                    ' over, so the cut lands before the first segment that does not start with Q.
                    zaehlerSegmente -= 120
                    Do
                        zaehlerSegmente = dateiText.IndexOf("'", zaehlerSegmente)
                        While (dateiText.Substring(zaehlerSegmente + 1, 1).ToUpper < "A") Or (dateiText.Substring(zaehlerSegmente + 1, 1).ToUpper > "Z")
                            zaehlerSegmente += 1
                        End While
                        If Not dateiText.Substring(zaehlerSegmente + 1, 1) = "Q" Then Exit Do
                        zaehlerSegmente += 1
                    Loop
                    ' With three keys: pass 1 cuts from the start of the text, pass 2 cuts from
                    ' startDatei, and pass 3 takes the rest, giving three parts. With one key,
                    ' pass 1 is also the last, so the whole text becomes one part. Every part
                    ' except the last gets the marker text appended.
                    If i = vergleichsListe.Count Then
                        ausgabe.Add(dateiText.Substring(startDatei, dateiText.Length - startDatei))
                        Exit For
                    Else
                        If i = 1 Then
                            ausgabe.Add(dateiText.Substring(0, zaehlerSegmente + 1) & "zusetzlicher-30-Zeichen-Text")
                        Else : ausgabe.Add(dateiText.Substring(startDatei, zaehlerSegmente - startDatei + 1) & "zusetzlicher-30-Zeichen-Text")
                        End If
                    End If
                    startDatei = zaehlerSegmente + 1
                Next

                ' Counts LIN+ segments, starting again for each part. With no LOC segment there
                ' are no parts, so the count stays 0.
                Dim tzaehler As UShort = Nothing
                For i As Integer = 0 To ausgabe.Count - 1
                    tzaehler = 0
                    zaehlerSegmente = 0
                    While (True)
                        If abbruch = True Then Exit Sub

                        If Not ausgabe(i).IndexOf("LIN+", zaehlerSegmente) = -1 Then

                            tzaehler += 1
                            zaehlerSegmente = ausgabe(i).IndexOf("LIN+", zaehlerSegmente)
                            zaehlerSegmente += 1

                            ' The 255th LIN segment in one part offers a CSV-only conversion.
                            ' Choosing OK converts and leaves the count at 255, so the format
                            ' dialog below is skipped.
                            If tzaehler > 254 Then
                                Dim msgResult As DialogResult
                                msgResult = dialogZeigen(Function() MessageBox.Show(Me, "Ihre MSCONS-Datei überschreitet die zulässige Spaltenzahl von 255! Daher können Sie nur in das CSV-Format konvertieren!", "Achtung!", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1))
                                If msgResult = DialogResult.OK Then
                                    Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                                    thread.ReportProgress(0, "Überprüfung, wieviele Spalten benötigt werden... ok!")
                                    konverterStatus = "Csv"
                                    csvConvert(dateiText, Path)
                                    Exit For
                                Else
                                    thread.ReportProgress(0, "Konvertierung... fehlgeschlagen!")
                                    Exit Sub
                                End If
                            End If
                        Else
                            Exit While
                        End If
                    End While
                Next

                Invoke(Sub() Me.BringToFront())

                ' Otherwise the count is that of the last part. Dialog1 maps OK to CSV, Yes to
                ' Excel and No to Calc, and any other result is reported as failed. Only Excel and
                ' Calc receive the location data.
                If tzaehler < 255 Then

                    Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                    thread.ReportProgress(0, "Überprüfung, wieviele Spalten benötigt werden... ok!")

                    Select Case dialogZeigen(Function() Dialog1.ShowDialog(Me))
                        Case Windows.Forms.DialogResult.OK
                            konverterStatus = "Csv"
                            csvConvert(dateiText, Path)
                        Case Windows.Forms.DialogResult.Yes
                            konverterStatus = "Excel"
                            excelConvert(infoDaten, dateiText, Path)
                        Case Windows.Forms.DialogResult.No
                            konverterStatus = "Calc"
                            calcConvert(infoDaten, dateiText, Path)
                        Case Else
                            thread.ReportProgress(0, "Konvertierung... fehlgeschlagen!")
                    End Select
                End If

                If abbruch = True Then prozessAbschliessen()
                Invoke(Sub() Me.TextBox1.Text = "")
                konverterStatus = ""
                abbruch = False

            End Using
            Invoke(Sub() Me.ImageButton2.Visible = False)
            Invoke(Sub() Me.ImageButton1.Visible = True)

        Catch ex As Exception
            ' Every exception in the run, including out-of-range Substring calls from unexpected
            ' file layouts, ends here as a message box.
            dialogZeigen(Function() MsgBox(ex.Message))
        Finally
            prozessAbschliessen()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It appends the status text as a new line and scrolls to it. Every
    ''' call shown passes 0, so the bar stays at 0.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Me.ListBox1.Items.Add(e.UserState)
        Me.ListBox1.TopIndex = Me.ListBox1.Items.Count - 1
        Me.ProgressBar1.Value = e.ProgressPercentage
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Me.ProgressBar1.Value = 0
    End Sub

End Class

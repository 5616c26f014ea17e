' Converts the text of an MSCONS file into a semicolon-separated table and offers it for saving.
' Several passes run over the same string, each keeping its own search position: one gathers the
' distinct PIA measurement codes, which become the sorted columns. Another counts the DTM+163
' dates, one per day. The main loop then walks day by day through the PIA codes, QTY values and
' LOC segments of each block and writes one row per quarter-hour value. The rows are built in
' chunks, joined, and written to the file the user picks. Setting abbruch stops the conversion at
' the next check, and nothing is saved.
Imports System.IO
Partial Public Class Form1
    Inherits Form

    ' Convert-Funktion für die CSV-Datei
    Private Sub csvConvert(ByVal allText, ByVal dateiname)

        'Lastprofildefinition, welche für die Überschrift benötigt wird
        Dim lastprofilDefinition() As String = {"", "kWh", "kWh", "kvarh", "kvarh", "kvarh", "kvarh", "kvarh", "kvarh", "kVAh", "kVAh", "", "", "", "Hz"}
        ' Unit tables for the column headers, indexed by the C field of a code. The first table
        ' holds energy units and the LM table holds power units. Indices 0 and 11 to 13 give an
        ' empty unit.
        Dim lastprofilDefinitionLM() As String = {"", "kW", "kW", "kvar", "kvar", "kvar", "kvar", "kvar", "kvar", "kVA", "kVA", "", "", "", "Hz"}
        ' Status text goes through thread.ReportProgress. Controls are only touched through Invoke
        ' further down.
        thread.ReportProgress(0, "Konvertierung wird vorbereitet, bitte warten!")
        thread.ReportProgress(0, "(Je größer die MSCONS-Datei ist, desto länger kann die Startphase dauern!)")
        'Array, welcher die größen Daten in Text-Strings "pakete" splitet
        Dim strArr As New List(Of String)
        ' Counts the days written since ueberschrift was last moved into strArr.
        Dim schrittung As Integer = 0
        '########################################################################################
        'Herrausfiltern der im File enthalten Messpunkte...
        Dim laengeB As Byte
        ' laengeB, laengeC and laengeD hold the digit count, 1 or 2, of the B, C and D fields of
        ' the code being read. Both PIA scans below reuse them.
        Dim laengeC As Byte
        Dim laengeD As Byte

        Dim zaehlerpunkt As String = ""
        ' Search position for the first pass. It moves one character past each PIA+ it finds, so
        ' every occurrence is visited once.
        Dim startPIA As Integer = 0
        Dim myList As New List(Of String)

        Do
            'Abbruch
            If (abbruch = True) Then
                Exit Sub
            End If
            If Not allText.IndexOf("PIA+", startPIA) = -1 Then
                startPIA = allText.IndexOf("PIA+", startPIA)
                ' Skips the six characters "PIA+x+" so that index 0 of zaehlerpunkt is the first
                ' character of the code (field A). The length runs up to the segment's closing
                ' apostrophe.
                zaehlerpunkt = allText.Substring(startPIA + 6, allText.IndexOf("'", startPIA) - startPIA - 5)
                'Ermittlung der Länge, (durch Fehler entstehen oft sehr große Zähler, welche die Messgröße erhalten haben, dies kann zum verfälschten Ergebniss führen!)
                Dim laengeA As Byte = 1
                Dim laengeE As Byte = 1
                ' B starts at index 2 of the code. Two digits in a row make it two characters
                ' long. For "1-1:1.29.0", index 3 is ":", so laengeB = 1.
                If IsNumeric(zaehlerpunkt.Substring(2, 1)) And IsNumeric(zaehlerpunkt.Substring(3, 1)) Then
                    laengeB = 2
                Else
                    laengeB = 1
                End If
                ' C begins after "A-B:". In "1-1:1.29.0" it is "1", followed by ".", so laengeC =
                ' 1.
                If IsNumeric(zaehlerpunkt.Substring(4 + laengeB, 1)) And IsNumeric(zaehlerpunkt.Substring(5 + laengeB, 1)) Then
                    laengeC = 2
                Else
                    laengeC = 1
                End If
                ' D begins after the dot that follows C. In "1-1:1.29.0" the characters "2" and
                ' "9" give laengeD = 2. E is then read as a single character, "0".
                If IsNumeric(zaehlerpunkt.Substring(5 + laengeB + laengeC, 1)) And IsNumeric(zaehlerpunkt.Substring(6 + laengeB + laengeC, 1)) Then
                    laengeD = 2
                Else
                    laengeD = 1
                End If

                'Messgröße rausfiltern
                zaehlerpunkt = allText.Substring(startPIA + 6, laengeA) _
                    & "-" & allText.Substring(startPIA + 8, laengeB) _
                    & ":" & allText.Substring(startPIA + 10 + laengeB, laengeC) _
                    & "." & allText.Substring(startPIA + 11 + laengeB + laengeC, laengeD) _
                    & "." & allText.Substring(startPIA + 12 + laengeB + laengeC + laengeD, laengeE)

                ' A code is kept once, however often it appears, so each code gives exactly one
                ' column.
                If Not myList.Contains(zaehlerpunkt) Then
                    myList.Add(zaehlerpunkt)
                End If
                ' Moves past this PIA+ so that the next IndexOf finds the following segment.
                startPIA = allText.IndexOf("PIA+", startPIA) + 1
            Else
                Exit Do
            End If
        Loop

        'List sortieren!
        myList.Sort()


        '########################################################################################
        'Anzahl der Messtage ermitteln.... 
        Dim schreibListe As New List(Of String)
        ' Search position for the day count. schreibListe ends up with one entry per DTM+163
        ' segment, and later only its count is used.
        Dim startDTM As Integer = 0

        'Schleife, welche für den Datumanfang zuständig ist!
        Do
            'Abbruch
            If (abbruch = True) Then
                Exit Sub
            End If
            If Not allText.IndexOf("DTM+163:", startDTM) = -1 Then
                'Datum anfang
                startDTM = allText.IndexOf("DTM+163:", startDTM)
                'Datum anfang übergeben!
                If IsNumeric(allText.Substring(startDTM + 14, 2)) And IsNumeric(allText.Substring(startDTM + 12, 2)) And IsNumeric(allText.Substring(startDTM + 8, 4)) Then
                    ' The date after "DTM+163:" is read as CCYYMMDD (year at +8, month at +12, day
                    ' at +14) and stored as day·month·year with a middle dot.
                    schreibListe.Add(allText.Substring(startDTM + 14, 2) & "·" & allText.Substring(startDTM + 12, 2) & "·" & allText.Substring(startDTM + 8, 4))
                Else
                    ' A single non-numeric date ends the whole conversion before any output is
                    ' built.
                    thread.ReportProgress(0, "Datum falsch! Anzahl der Tage ermitteln... fehlgeschlagen!")
                    Exit Sub
                End If
                startDTM = startDTM + 1
            End If
            ' Stops when no DTM+163 follows. A file without any such segment leaves schreibListe
            ' empty, and no day rows are written.
            If allText.IndexOf("DTM+163:", startDTM) = -1 Then
                thread.ReportProgress(0, "Anzahl der Tage ermitteln... ok!")
                Exit Do
            End If
        Loop

        '########################################################################################
        'Überschrift (Name der Datei) erstellen....
        Dim ueberschrift As String = "Zeitstempel;"

        ' The header row is "Zeitstempel", then one "code [unit]" column per sorted code, then the
        ' Zählpunkt column.
        For az As Integer = 0 To myList.Count - 1

            If az > 0 Then
                ueberschrift = ueberschrift & ";"
            End If
            ueberschrift = ueberschrift & myList.Item(az) & " ["
            Try
                ' C and D are read from this entry itself, which is built as A-B:C.D.E, so each
                ' entry uses its own field lengths.
                Dim felder As String() = myList.Item(az).Split("-"c, ":"c, "."c)
                ' felder holds A, B, C, D, E. A D of "8" or "9" selects the energy table. For
                ' example, "1-1:1.8.0" gives lastprofilDefinition(1) = "kWh", while "1-1:1.29.0"
                ' gives lastprofilDefinitionLM(1) = "kW". The string in felder(2) is converted
                ' implicitly to an index.
                If felder(3) = "8" Or felder(3) = "9" Then
                    ' The C digits index the unit table. A non-numeric or out-of-range index
                    ' lands in the Catch.
                    ueberschrift = ueberschrift & lastprofilDefinition(felder(2))
                Else
                    ueberschrift = ueberschrift & lastprofilDefinitionLM(felder(2))
                End If
            Catch
                ' A C field that does not fit the table gets this text instead of a unit.
                ueberschrift = ueberschrift & "keine Einheit bekannt!"
            End Try
            ueberschrift = ueberschrift & "]"
        Next
        'Zusätzlicher text, welcher immer vorhanden sein sollte...
        ueberschrift = ueberschrift & "; " & "Zählpunkt"
        'Zeilenumbruch
        ueberschrift = ueberschrift & vbNewLine

        '########################################################################################
        'Messwerte rauskommen!
        thread.ReportProgress(0, "Daten werden nun geschrieben (siehe Fortschrittbalken)...")

        'Variablendeklaration
        Dim zeilenzhlPIA As Integer = 0
        ' Each of these positions in allText moves forward day by day, so the PIA, DTM, LOC and
        ' QTY searches of one day continue from where the previous day stopped.
        Dim zeilenZaehlDTM As Integer = 0
        Dim zeilenzhlLOC As Integer = 0
        Dim datumPosi As Integer = 0
        Dim zeilenzhlQTY As Integer = 0
        Dim zeilenenden As Integer = 0
        ' zaehlerListe receives every code read in the main loop, in file order. Each new profile
        ' takes its code from this list by position.
        Dim zaehlerListe As New List(Of String)
        Dim endedatum As Integer
        Dim untzwerg As Byte
        Dim zeileAnfang As Integer
        Dim ueberpruefung As Boolean = False
        ' One list per load profile: the converted values in file order, with the profile's code
        ' as the last element.
        Dim MesspunktgregJahr As New List(Of List(Of String))

        ' One pass per DTM+163 date. Each pass appends that day's rows to ueberschrift.
        For X As Integer = 0 To (schreibListe.Count - 1)

            'Abbruch
            If (abbruch = True) Then
                Exit Sub
            End If

            Do
                zaehlerpunkt = ""
                ' Reads the codes of the current block. It stops once the next PIA+ lies beyond
                ' the next LOC+ (the next block), or beyond the next UNT+ when no LOC+ follows.
                If Not allText.IndexOf("PIA+", zeilenzhlPIA) = -1 Then
                    'wenn dann wird zähler gesucht
                    zeilenzhlPIA = allText.IndexOf("PIA+", zeilenzhlPIA)
                    zaehlerpunkt = allText.Substring(zeilenzhlPIA + 6, allText.IndexOf("'", zeilenzhlPIA) - zeilenzhlPIA - 5)

                    'Ermittlung der Länge, (durch Fehler entstehen oft sehr große Zähler, welche die Messgröße erhalten haben, dies kann zum verfälschten Ergebniss führen!)
                    Dim laengeA As Byte = 1
                    Dim laengeE As Byte = 1
                    If IsNumeric(zaehlerpunkt.Substring(2, 1)) And IsNumeric(zaehlerpunkt.Substring(3, 1)) Then
                        laengeB = 2
                    Else
                        laengeB = 1
                    End If
                    If IsNumeric(zaehlerpunkt.Substring(4 + laengeB, 1)) And IsNumeric(zaehlerpunkt.Substring(5 + laengeB, 1)) Then
                        laengeC = 2
                    Else
                        laengeC = 1
                    End If
                    If IsNumeric(zaehlerpunkt.Substring(5 + laengeB + laengeC, 1)) And IsNumeric(zaehlerpunkt.Substring(6 + laengeB + laengeC, 1)) Then
                        laengeD = 2
                    Else
                        laengeD = 1
                    End If

                    'Messgröße rausfiltern
                    zaehlerpunkt = allText.Substring(zeilenzhlPIA + 6, laengeA) _
                        & "-" & allText.Substring(zeilenzhlPIA + 8, laengeB) _
                        & ":" & allText.Substring(zeilenzhlPIA + 10 + laengeB, laengeC) _
                        & "." & allText.Substring(zeilenzhlPIA + 11 + laengeB + laengeC, laengeD) _
                        & "." & allText.Substring(zeilenzhlPIA + 12 + laengeB + laengeC + laengeD, laengeE)
                    'Die Zähler werden in das große Array geschrieben!
                    zaehlerListe.Add(zaehlerpunkt)

                    'Die Zeile wird nach dem PIA - befehl weitergesetzt
                    zeilenzhlPIA = allText.IndexOf("PIA+", zeilenzhlPIA) + 1
                    'schraenke ein
                    If allText.IndexOf("LOC+", zeilenzhlPIA) = -1 Then
                        If allText.IndexOf("PIA+", zeilenzhlPIA) > allText.IndexOf("UNT+", zeilenzhlPIA) Then
                            Exit Do
                        End If
                    Else
                        'Auch hier sicherheits-eingriff, damit der Loconly nicht "PIA+" als erstes sieht
                        'anfang des nächsten parameters
                        If allText.IndexOf("PIA+", zeilenzhlPIA) > allText.IndexOf("LOC+", zeilenzhlPIA) Then
                            Exit Do
                        End If
                    End If
                Else
                    'dann wurde kein neuer Parameter gefunden.... Bedeutet, dass Datenblock zuende ist...
                    Exit Do
                End If
            Loop

            '########################################################################################
            'Messdatum herausholen
            Dim eintrag As String = ""
            'wort suchen
            If allText.IndexOf("DTM+163:", zeilenZaehlDTM) Then
                'Datum anfang
                datumPosi = allText.IndexOf("DTM+163:", zeilenZaehlDTM)
                'Datum anfang übergeben!
                eintrag = allText.Substring(datumPosi + 14, 2) & "·" & allText.Substring(datumPosi + 12, 2) & "·" & allText.Substring(datumPosi + 8, 4)
                ' eintrag is the date shown in this day's rows, in the same day·month·year form as
                ' in the day count.
                zeilenZaehlDTM = datumPosi + 1
            End If

            '########################################################################################
            'Zeichenlänge (Anzahl der Messwerte) herrausfinden....
            zeileAnfang = allText.IndexOf("LOC+", zeilenzhlQTY)
            'Ermittle das Ende des aktuellen Blockes
            If Not zeileAnfang = -1 Then
                ' The second LOC+ after the QTY position marks the end of the current block, so
                ' QTY reading stops before the next block's values.
                zeileAnfang = allText.IndexOf("LOC+", (zeileAnfang + 1))
            End If
            endedatum = allText.IndexOf("UNT+", zeilenzhlQTY)

            'Wenn keine Messdaten im Block sind, ermittle das Ende um in diesem den Schleifen Datumdurchlauf beizubehalten!!!
            If zeileAnfang = -1 Then
                ' Without a following LOC+, the block ends at the next UNT+. This way a day
                ' without a next block still advances the date loop.
                zeileAnfang = endedatum
            End If
            Dim schleifenPosi As Integer = 0
            Dim ErsteZeitIndex As Byte
            Dim lastprofil As New List(Of String)
            ' Reads QTY segments until the end of the block. zeilenenden is the apostrophe of the
            ' last segment read.
            While zeilenenden + 5 < zeileAnfang
                If (abbruch = True) Then
                    Exit Sub
                End If


                ' A new profile starts with its code as the only element. Each value is inserted
                ' before the last element, so the code stays at the end. When zaehlerListe has no
                ' entry left, reading of the block stops.
                If lastprofil.Count = 0 Then
                    Try
                        lastprofil.Add(zaehlerListe(schleifenPosi))
                        schleifenPosi = schleifenPosi + 1
                    Catch
                        Exit While
                    End Try
                End If

                Dim aus As String = ""
                'Block bearbeiten solange eine Zeile mit der Messgröße und dem Bbetrag vorhanden ist.
                If allText.IndexOf("QTY+", zeilenzhlQTY) Then
                    zeilenzhlQTY = allText.IndexOf("QTY+", zeilenzhlQTY)
                    'Zwischenabbrucht mit "-1", falls ausversehen die "LOC" Zeile oder mehr kommen sollte.
                    If zeilenzhlQTY = -1 Then
                        Exit While
                    End If

                    zeilenenden = allText.IndexOf("'", zeilenzhlQTY)

                    ' A "K" three characters before the apostrophe marks a unit suffix, which is
                    ' cut off. "QTY+220:12.345:KWH'" gives ":12.345", and after replacing "." with
                    ' "," and removing ":" the value is "12,345".
                    If allText.Substring(zeilenenden - 3, 1).ToUpper.Contains("K") Then
                        aus = allText.Substring(zeilenzhlQTY + 7, zeilenenden - zeilenzhlQTY - 11)
                        aus = Replace(aus, ".", ",")
                        aus = Replace(aus, ":", "")
                        lastprofil.Insert(lastprofil.Count - 1, aus)
                    Else
                        ' Without a suffix, everything after "QTY+xxx" up to the apostrophe is
                        ' kept. "QTY+220:12.345'" also gives "12,345".
                        aus = allText.Substring(zeilenzhlQTY + 7, zeilenenden - zeilenzhlQTY - 7)
                        aus = Replace(aus, ".", ",")
                        aus = Replace(aus, ":", "")
                        lastprofil.Insert(lastprofil.Count - 1, aus)

                    End If
                End If
                zeilenzhlQTY = zeilenzhlQTY + 1
                ' When no QTY+ starts within the next 20 characters, the profile is complete. A
                ' NAD segment found there is skipped to its apostrophe, so the next block search
                ' starts after it.
                If Not allText.substring(zeilenenden, 20).contains("QTY+") Then
                    If allText.substring(zeilenenden, 20).contains("NAD+") Then
                        zeilenenden = allText.IndexOf("NAD+", zeilenenden)
                        zeilenenden = allText.IndexOf("'", zeilenenden + 1)
                    End If
                    MesspunktgregJahr.Add(lastprofil)
                    lastprofil = New List(Of String)
                End If
            End While

            '########################################################################################
            'Messdatum letztes Datum! Setzt sich aus der Anfangszeit des letzten Tages und der LO-Grösse zusammen!
            'Datum anfang übergeben!
            Dim anfangDatum As String = ""
            Dim posi As Integer = 0
            ' The trailing Zählpunkt column is taken from the next LOC segment. That position
            ' advances once per day.
            If Not allText.IndexOf("LOC+", zeilenzhlLOC) = -1 Then
                'Datum anfang
                zeilenzhlLOC = allText.IndexOf("LOC+", zeilenzhlLOC)
                zeilenzhlLOC = allText.IndexOf("'", zeilenzhlLOC)
                Do
                    ' Steps back one character at a time from the LOC segment's apostrophe. It
                    ' takes the first 20-character window that contains no ":" as the value of the
                    ' last column.
                    If Not allText.Substring(zeilenzhlLOC - 20 - posi, 20).Contains(":") Then
                        anfangDatum = allText.Substring(zeilenzhlLOC - 20 - posi, 20)
                        Exit Do
                    End If
                    posi = posi + 1
                Loop
                zeilenzhlLOC = zeilenzhlLOC + 1
            End If

            '########################################################################################
            'Zeile-anfang finden und LO-Wert hinzufügen und Angehängten Quantity wert gleich normalisieren! (Rausstreichen)
            ' Ein Tag ohne Messwerte hat kein Profil und bekommt keine Zeile.
            For ID3 As Integer = 0 To If(MesspunktgregJahr.Count = 0, -1, MesspunktgregJahr(0).Count - 2)
                'Sucht die Option heraus, bei der es vollständige Datumsblöcke nicht gibt!
                'Fall GM kompletten satz abholen
                If abbruch = True Then
                    Exit Sub
                End If
                'Fängt falsche Settings beim Export auf
                If MesspunktgregJahr(0).Count - 1 = 92 Then
                    If ID3 < 8 Then
                        ErsteZeitIndex = ((ID3 + 1) \ 4)
                        untzwerg = ((ID3 + 1) Mod 4)
                    Else
                        ErsteZeitIndex = ((ID3 + 5) \ 4)
                        untzwerg = ((ID3 + 5) Mod 4)
                    End If
                ElseIf MesspunktgregJahr(0).Count - 1 = 100 Then
                    ' With 100 values, index 11 gives 03:00 and index 12 goes back to 02:15
                    ' ((12-3)\4 = 2, remainder 1). The labels 02:15 to 03:00 therefore appear
                    ' twice.
                    If ID3 <= 11 Then
                        ErsteZeitIndex = ((ID3 + 1) \ 4)
                        untzwerg = ((ID3 + 1) Mod 4)
                    Else
                        ErsteZeitIndex = ((ID3 - 3) \ 4)
                        untzwerg = ((ID3 - 3) Mod 4)
                    End If
                Else
                    ' Each label is the end of its quarter hour: index 0 gives 00:15, index 3
                    ' gives 01:00, and index 95 of a 96-value day gives 24:00.
                    ErsteZeitIndex = ((ID3 + 1) \ 4)
                    untzwerg = ((ID3 + 1) Mod 4)
                End If

                Dim untzwergStr As String

                ' The remainder is never negative in the cases above, so one of the four minute
                ' values is always chosen.
                Select Case untzwerg
                    Case 0
                        untzwergStr = "00"
                    Case 1
                        untzwergStr = "15"
                    Case 2
                        untzwergStr = "30"
                    Case 3
                        untzwergStr = "45"
                End Select

                'Das erste Datum eintragen!
                If ErsteZeitIndex < 10 Then
                    ' Hours below 10 get a leading zero, for example "01:00". A row is the date
                    ' and time, then one value per column in myList order, then the Zählpunkt
                    ' text.
                    ueberschrift = ueberschrift & eintrag & " 0" & ErsteZeitIndex & ":" & untzwergStr & ";"
                    For ID2 As Integer = 0 To (myList.Count - 1)
                        If ID2 > 0 Then
                            ueberschrift = ueberschrift & ";"
                        End If
                        'In diesem Block wird durchlaufendes Datum dem nummerischen wr gegenübergestellt!
                        For h As Integer = 0 To MesspunktgregJahr.Count - 1
                            ' A profile belongs to a column when its trailing code is contained in
                            ' that column's code. Its value at the row index is then written into
                            ' the cell.
                            If myList(ID2).Contains(MesspunktgregJahr(h).Item(MesspunktgregJahr(h).Count - 1)) Then
                                ueberschrift = ueberschrift & MesspunktgregJahr(h).Item(ID3)
                                ueberpruefung = True
                            End If
                        Next
                        If ueberpruefung = False Then
                            ' A column without a matching profile on this day gets "0,0".
                            ueberschrift = ueberschrift & "0,0"
                        End If
                        ueberpruefung = False
                    Next
                    ' Every row ends with the LOC-derived text of this day.
                    ueberschrift = ueberschrift & ";" & anfangDatum
                    'Zeilenumbruch
                    ueberschrift = ueberschrift & vbNewLine
                Else
                    ueberschrift = ueberschrift & eintrag & " " & ErsteZeitIndex & ":" & untzwergStr & ";"

                    For ID2 As Integer = 0 To (myList.Count - 1)
                        If ID2 > 0 Then
                            ueberschrift = ueberschrift & ";"
                        End If

                        'In diesem Block wird durchlaufendes Datum dem nummerischen wr gegenübergestellt!
                        For h As Integer = 0 To MesspunktgregJahr.Count - 1

                            If myList(ID2).Contains(MesspunktgregJahr(h).Item(MesspunktgregJahr(h).Count - 1)) Then
                                ueberschrift = ueberschrift & MesspunktgregJahr(h).Item(ID3)
                                ueberpruefung = True
                            End If
                        Next
                        If ueberpruefung = False Then
                            ueberschrift = ueberschrift & "0,0"
                        End If
                        ueberpruefung = False
                    Next
                    ueberschrift = ueberschrift & ";" & anfangDatum
                    'Zeilenumbruch
                    ueberschrift = ueberschrift & vbNewLine
                End If
                'if Label updaten

                Invoke(Sub() ListBox1.Text = X + 1 & ". Tag wird geschrieben")
                ueberpruefung = False
            Next ID3


            ' Progress is the share of days done before this one. For example, day index 2 of 10
            ' gives 20. The text sent is read from ListBox1 through Invoke.
            thread.ReportProgress(CInt(((X / schreibListe.Count) * 100)), Invoke(Function() ListBox1.Text))

            ' Profiles are per day. Clearing them here stops the rows of the next day from using
            ' this day's values.
            MesspunktgregJahr = New List(Of List(Of String))

            '########################################################################################
            'Steuerung-Zwischen schreiben!
            schrittung = schrittung + 1
            ' Every five days, the text built so far is moved to strArr and a new string is
            ' started. This keeps each concatenation on a shorter string.
            If schrittung = 5 Then
                strArr.Add(ueberschrift)
                ueberschrift = ""
                schrittung = 0
            End If

        Next X

        'Mögliche last schreiben
        If ueberschrift.Length Then
            ' Keeps the rows of the last, incomplete group of five days. A nonzero Length counts
            ' as True.
            strArr.Add(ueberschrift)
        End If

        If strArr.Count Then
            ueberschrift = ""
            ' Joins the chunks in order. The header written before the first day is at the start
            ' of the first chunk.
            For L As Integer = 0 To strArr.Count - 1
                ueberschrift = ueberschrift & strArr.Item(L)
            Next
        End If


        '########################################################################################
        'Fertige Datei abspeichern, je nach einstellungs datei - Kalender wird beim öffnen des Speicherdialoges auf diesen Path gesetzt
        thread.ReportProgress(0, "Daten wurden erstellt... ok!")


        Dim sfd As New SaveFileDialog()
        Dim speicherPath As String = ""
        ' speichern.txt next to the program holds the last folder used. It only becomes the start
        ' folder when its content names an existing directory.
        If File.Exists(My.Application.Info.DirectoryPath & "\speichern.txt") Then
            speicherPath = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\speichern.txt")
        End If
        If speicherPath <> "" And Directory.Exists(speicherPath) Then
            sfd.InitialDirectory = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\speichern.txt")
        End If

        'Filter auf CSV oder Txt Datei setzen!
        sfd.Filter = "Text-Datei (*.txt)|*.txt|CSV-Datei (*.csv)|*.csv"
        ' FilterIndex counts from 1, so 2 preselects the CSV filter.
        sfd.FilterIndex = 2
        sfd.RestoreDirectory = True
        sfd.Title = "Datei speichern unter:"
        ' The proposed name is the input file's name without its extension. The dialog adds the
        ' extension of the chosen filter.
        sfd.FileName = Path.GetFileNameWithoutExtension(dateiname)
        sfd.OverwritePrompt = True
        Invoke(Sub() Me.BringToFront())
        ' The dialog is shown through dialogZeigen. After OK, the chosen folder is written back to
        ' speichern.txt, whether or not writing the table worked.
        If dialogZeigen(Function() sfd.ShowDialog(Me)) = DialogResult.OK Then
            Try
                ' Encoding.Default writes the text in the system's ANSI code page, which also
                ' applies to "·" and "Zählpunkt".
                My.Computer.FileSystem.WriteAllText(sfd.FileName, ueberschrift, False, System.Text.Encoding.Default)
                Threading.Thread.Sleep(2000)
                thread.ReportProgress(0, "CSV-Datei wurde erfolgreich abgespeichert... ok!")
            Catch ex As Exception
                dialogZeigen(Function() MsgBox(ex.Message))
            End Try
            'Speicherpath hinterlegen
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\speichern.txt", Path.GetDirectoryName(sfd.FileName), False, System.Text.Encoding.Default)

        Else
            Threading.Thread.Sleep(2000)
            ' When the dialog is not confirmed, nothing is written and only the failure message is
            ' reported.
            thread.ReportProgress(0, "CSV-Datei wurde erfolgreich abgespeichert... fehlgeschlagen!")
        End If

    End Sub

End Class

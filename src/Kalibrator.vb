' Calibrates a precipitation cascade model from hourly station series. importSeries reduces a raw
' hourly text file to a "_Tage.txt" file of complete 40-hour days. calcCascade reads that file
' twice: first through calcVolumeClassBorder for mean volumes per cell, then to count how each wet
' 8-, 4- and 2-hour value and each day splits into its sub-periods, filling a structCalib sized by
' initCalibStruct and a Weibullator sample of weighting factors. Every count is kept per volume
' class (below or above the mean), weather-pattern class (only class 0 unless separation is
' requested), position class relative to the neighbouring periods, time level and half-year.
' outputDIV and outputWF turn the counts into relative frequencies for one parameter file per
' half-year. Neighbouring daily values and weather-pattern classes come from two .mdb databases
' opened through OLE DB in the Data folder.
Imports System.IO
Imports System.Data.OleDb ' notwendig für OleDB-Datenbankzugriff
Module Kalibrator

#Region "Strukturvorlage für Kalibrierung"
    ''' <summary>
    ''' The arrays have no size until initCalibStruct ReDims them. calcCascade increments the
    ''' counters, and outputDIV, outputWF and Weibullator.analyseWFSample read them, one cell per
    ''' volume class, weather-pattern class, position class, level or pattern index, and half-year.
    ''' </summary>
    Friend Structure structCalib ' Clustercontainer, um alle Klassen der Zeitreihe beherbergen zu können
        ' lngDiv10, lngDiv01, lngDivXX, lngN: 1. Volumenklasse, 2. Wetterlagenklasse, 3. Positionsklasse, 4. Zeitklasse, 5. JZ
        Dim lngDiv01(,,,,) As Long, lngDiv10(,,,,) As Long, lngDivXX(,,,,) As Long, lngDivBF3(,,,,) As Long, lngN(,,,,) As Long, lngNWF(,,,,) As Long, _
        lngNWFK(,,,,,) As Long, lngNWFKBF3(,,,,,) As Long, lngNWFKXXX(,,,,,) As Long, lngNWL(,) As Long
        ' lngNWL: 1. Wetterlagenklasse, 2. JZ
        ' lngNW...K: 1. WF-Klasse, 2. Volumenklasse, 3. Wetterlagenklasse, 4. Positionsklasse, 5. Zeitklasse, 6. JZ
        Dim intWF1KN(,,,) As Integer ' 1. Volumenklasse, 2. Wetterlagenklasse, 3. Positionsklasse, 4. JZ
    End Structure
#End Region

#Region "Eigenschaften"
    ' Konstanten für Datenbanken, Tabellen und Pfade
    Friend Const strConstDBTGW As String = "Tageswerte.mdb"
    Friend Const strConstDBWL As String = "WL_WEREXIV.mdb"
    Friend Const strConstTabTGW As String = "KDB_TGW_", strConstTabWL As String = "objWL_WEREXIV_", strConstTabGaps As String = "Lücken", _
        strConstTabSTW As String = "Stundendaten", strConstTabWLRe As String = "objWL_ERA40_Re_feuchte"
    ''' <summary>
    ''' Each path constant begins and ends with a backslash, so getDirectory can append it straight
    ''' to the program folder and a file name can follow the result directly.
    ''' </summary>
    Friend Const strConstPathData As String = "\Data\", strConstPathDays As String = "\Stationen_Tage\", strConstPathLogs As String = "\Logs\", _
        strConstPathOutput As String = "\Output\", strConstPathParam As String = "\Stationen_Parameter\"
    Friend Const strConstJZWin As String = "WiHJ", strConstJZSom As String = "SoHJ"
    ''' <summary>
    ''' The half-year dimension gets the upper bound intConstJZ - 1, so every counter holds the
    ''' indices 0 and 1.
    ''' </summary>
    Friend Const intConstJZ As Integer = 2 ' zu berechnende Jahreszeiten (0=Sommer; 1=Winter)
    ''' <summary>
    ''' initCalibStruct also uses this value itself as the upper bound of the weather-pattern
    ''' dimension, giving classes 0 to 7. The weighting-factor class dimension of the lngNWFK arrays
    ''' ends at intConstWF - 1, giving seven classes.
    ''' </summary>
    Friend Const intConstWF As Integer = 7 ' number of steps to draw for the WF-classes
    ''' <summary>
    ''' With the value 2 the volume dimension has index 0 (at or below the mean border) and index 1
    ''' (above it), matching the two results of getVolumeClass.
    ''' </summary>
    Friend Const intConstVK As Integer = 2 ' number of classes in the main and in the subordinated volume distribution

#End Region

#Region "Initialize"
    ''' <summary>
    ''' Every bound below is an upper index, so a dimension holds one more entry than its bound. For
    ''' example, intlLvl22 = 7 gives eight weather-pattern classes, and intlLvl1 = 3 gives the
    ''' levels 0 (day), 1 (8 hours), 2 (4 hours) and 3 (2 hours).
    ''' </summary>
    Private Sub initCalibStruct(ByRef Calibration As structCalib)
        Dim intlJZ As Short = intConstJZ - 1
        Dim intlLvl1 As Short = 3
        Dim intlLvl12 As Short = 3
        Dim intlLvl2 As Short = intConstVK - 1
        Dim intlLvl21 As Short = intConstWF - 1
        Dim intlLvl22 As Short = intConstWF

        ReDim Calibration.lngDiv01(intlLvl2, intlLvl22, intlLvl12, intlLvl1, intlJZ)
        ReDim Calibration.lngDiv10(intlLvl2, intlLvl22, intlLvl12, intlLvl1, intlJZ)
        ReDim Calibration.lngDivXX(intlLvl2, intlLvl22, intlLvl12, intlLvl1, intlJZ)
        ' The fourth index here is the day pattern code 0 to 6 set in calcCascade, not a time
        ' level.
        ReDim Calibration.lngDivBF3(intlLvl2, intlLvl22, intlLvl12, intConstWF - 1, intlJZ)
        ReDim Calibration.lngN(intlLvl2, intlLvl22, intlLvl12, intlLvl1, intlJZ)
        ' The upper bound 6 + 7 = 13 gives 14 rows: 0 to 2 for the cascade levels, 3 to 5 for the
        ' two-block day patterns, and 6 to 13, which outputWF reads together with lngNWFKXXX.
        ReDim Calibration.lngNWF(intlLvl2, intlLvl22, intlLvl12, intlLvl21 + 7, intlJZ)
        ReDim Calibration.lngNWFK(intlLvl21, intlLvl2, intlLvl22, intlLvl12, intlLvl1, intlJZ)
        ' This index is the day pattern code minus 4, so 0 to 2 stand for patterns 4, 5 and 6.
        ReDim Calibration.lngNWFKBF3(intlLvl21, intlLvl2, intlLvl22, intlLvl12, 2, intlJZ)
        ' The upper bound 6 + 1 = 7 gives the eight rows that outputWF reads for this array.
        ReDim Calibration.lngNWFKXXX(intlLvl21, intlLvl2, intlLvl22, intlLvl12, intlLvl21 + 1, intlJZ)
        ReDim Calibration.lngNWL(intlLvl22, intlJZ)
        ReDim Calibration.intWF1KN(intlLvl2, intlLvl22, intlLvl12, intlJZ)

    End Sub
#End Region

#Region "Datenaufbereitung, nur für einmalige Datenaufbereitung"
    ''' <summary>Für eine Station werden zunächst alle lückenhaften Tage entfernt. Die restliche Zeitreihe wird als Datei gespeichert.</summary>
    ''' <param name="strPath">Absoluter Pfad zur Originaldatei (bzw.der Teilreihe)</param>
    ''' <remarks>Dies bezieht sich auf die Aufbereitung der zunächst eingelesenen Daten. 
    ''' Die Lückenlängen werden verwaltet und die größte Lücke im Dateikopf festgehalten.
    ''' </remarks>
    Public Sub importSeries(ByVal strPath As String)
        ' Ermitteln des Dateinamens (ohne Erweiterung!)
        Dim strDateiname As String = Path.GetFileNameWithoutExtension(strPath)
        ' lastHour is the first of the 40 day positions still to be read: 0 after a restart, 16
        ' when the previous day was complete. lngPeek holds the reader's Peek after each read and
        ' is -1 once no line follows.
        Dim lngDate, lngIndex, lngBreaks, lastHour, lngHour, lngPeek, lngDays As Integer
        Dim lngMaxGap As Long
        ' bFlagNew marks the current run of consecutive days as broken. For each pre-run or
        ' post-run block, bFlagWet and bFlagExcess collect whether the block held rain and whether
        ' it held the gap marker -9.9.
        Dim bFlagNew, bFlagWet, bFlagRestart, bFlagExcess As Boolean
        ' dtSD is the day being assembled and dtED the first day of the current unbroken run.
        ' dtGapStart, dtGapEnd and lngMaxGap keep the longest such span for the output header.
        Dim dtSD, dtED, dtGapStart, dtGapEnd As Date
        Dim DateC As Date
        Dim NYear, NMonth, NDay As Integer
        Dim VD As Double

        ' Lege lokale Objekte für Reader und Writer an
        Dim streamReader As StreamReader
        Dim streamWriter As StreamWriter
        Dim Filestream, FilestreamOutput As FileStream
        Dim Input() As String
        Dim strTemp, strBuffer As String

        ' Feldarray mit der erwarteten Stundenfolge eines Tages
        Dim AStunden() As Integer = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15}
        ' ADatum and ValuesC keep the date and value for each of the 40 positions of AStunden. A
        ' day spans hour 0 to hour 15 of the next date, so positions 24 to 39 carry the following
        ' date.
        Dim ADatum(39) As Integer
        Dim ValuesC(39) As Double

        'StromReader aufsetzen auf Quelldatei
        bFlagNew = True
        bFlagWet = False
        bFlagRestart = False
        bFlagExcess = False
        ' For a wrong extension or an unopenable file, streamInput shows its own message and
        ' returns Nothing, so the method just stops.
        Filestream = streamInput(strPath, ".txt")
        If Filestream Is Nothing Then Exit Sub
        streamReader = New StreamReader(Filestream)

        ' StromReader aufsetzen auf TemporäreDatei
        strPath = getDirectory(strConstPathDays)
        ' die Zwischendatei ist beim Close des Writers bereits gelöscht
        strTemp = strPath & strDateiname & "_Temp.txt"
        ' The temporary file is created with an 8-byte buffer and DeleteOnClose. The same stream
        ' is rewound and read back at the end, so its content must be copied before the stream is
        ' closed, because closing deletes it.
        FilestreamOutput = File.Create(strTemp, 8, FileOptions.DeleteOnClose)
        streamWriter = New StreamWriter(FilestreamOutput)
        ' damit der Inhalt auch sofort geflusht wird: 
        ' Ohne diese Anweisung kann es vorkommen, dass der Inhalt nicht gleich in die Datei geschrieben wird -> Fehler
        streamWriter.AutoFlush = True

        ' Zwei Zeilen Kopfdaten überspringen
        streamReader.ReadLine()
        streamReader.ReadLine()

        'Kopfdaten für Spaltenanzahl auslesen (Trennzeichen=";")
        Input = Split(streamReader.ReadLine(), ";")
        Dim lngLength2 As Integer = Input.Length
        If lngLength2 < 3 Then
            MessageBox.Show("Die Zeilen der Inputdatei haben nicht die erforderliche Spaltenanzahl!" & ControlChars.CrLf & _
                "Mindestens 3 semikolonseparierte Spalten erforderlich.", "Inputfehler...")
        End If

        Try
            ' Alle Zeilen auslesen, bis zum Dateiende
            lngHour = CInt(Input(lngLength2 - 2))
            ' Each pass assembles at most one 40-hour day. A day is accepted only if its hours
            ' arrive in AStunden order from lastHour on and the gap rules for pre-run, core and
            ' post-run hold. Any failure breaks the run, and the next pass starts over at hour 0.
            Do ' genau einen Tag durchlaufen
                If bFlagNew Then
                    ' After a break, lines are skipped until one with hour 0, because a fresh day
                    ' can only begin at position 0.
                    Do Until lngHour = 0 Or streamReader.Peek = -1
                        Input = Split(streamReader.ReadLine, ";")
                        lngHour = CInt(Input(lngLength2 - 2))
                        lngPeek = streamReader.Peek
                    Loop
                End If
                ' The date column is an integer in the form yyyymmdd: integer division by 10000
                ' gives the year, the remainder divided by 100 the month, and what is left the
                ' day.
                lngDate = CInt(Input(lngLength2 - 3))
                ' Tag auflösen
                NYear = lngDate \ 10000
                NMonth = (lngDate - NYear * 10000) \ 100
                NDay = lngDate - (NYear * 10000) - (NMonth * 100)
                dtSD = DateSerial(NYear, NMonth, NDay)
                ' dtED is set only at the start of a run, so it keeps the run's first day until
                ' the run breaks.
                If bFlagNew Then
                    dtED = dtSD
                End If

                'Stundenwerte eines Tages einlesen
                For lngIndex = lastHour To 39
                    ' Rounding to one decimal makes the equality tests against the gap marker -9.9
                    ' compare values at the same precision.
                    VD = Math.Round(Double.Parse(Input(lngLength2 - 1)), 1)

                    ' An hour that does not match the expected position breaks the run at once.
                    If lngHour = AStunden(lngIndex) Then 'Ist die Reihenfolge wie sie sein soll?
                        'Gleich die Werte aufbereiten, um einen zweiten Durchlauf zu sparen
                        ADatum(lngIndex) = lngDate
                        ValuesC(lngIndex) = VD
                        bFlagNew = False

                        ' Überprüfe die auftretenden Lücken im Vorlauf
                        ' bei Auftreten von -9.9 (Lücke) muss im selben Abschnitt Niederschlag vorhanden sein, um den Tag aufnehmen zu können
                        If lngIndex < 7 Then
                            If VD > 0 Then bFlagWet = True
                            If VD = -9.9 Then bFlagExcess = True
                            If lngIndex = 3 Or lngIndex = 6 Then
                                If bFlagExcess Then
                                    If bFlagWet Then
                                        bFlagNew = False
                                    Else
                                        bFlagNew = True
                                    End If
                                End If
                                bFlagExcess = False
                                bFlagWet = False
                            End If
                        End If
                        ' Im Kernzeitraum führt jede Lücke zum Verwerfen des Tages
                        If lngIndex >= 7 And lngIndex <= 32 Then
                            If VD = -9.9 Then bFlagNew = True
                        End If
                        ' Überprüfe die auftretenden Lücken im Nachlauf
                        If lngIndex > 32 Then
                            If VD > 0 Then bFlagWet = True
                            If VD = -9.9 Then bFlagExcess = True
                            ' Post-run blocks end at indices 35 and 39. A block with a gap but
                            ' also rain keeps the day and sets bFlagRestart, so the next day starts
                            ' again at hour 0 and does not reuse this incomplete overlap.
                            If lngIndex = 35 Or lngIndex = 39 Then
                                If bFlagExcess Then
                                    If bFlagWet Then
                                        bFlagNew = False
                                        bFlagRestart = True
                                    Else
                                        bFlagNew = True
                                    End If
                                End If
                                bFlagExcess = False
                                bFlagWet = False
                            End If
                        End If
                    Else
                        'Die Folge stimmt nicht!
                        bFlagNew = True
                    End If

                    ' Nächste Zeile einlesen
                    If lngPeek <> -1 Then
                        Input = Split(streamReader.ReadLine, ";")
                        lngDate = CInt(Input(lngLength2 - 3))
                        lngHour = CInt(Input(lngLength2 - 2))
                    Else
                        ' With no further line the day cannot be completed, so the run breaks and
                        ' the buffered days are written below.
                        bFlagNew = True
                    End If
                    lngPeek = streamReader.Peek
                    'Tag nicht durchlaufen, Schleife verlassen
                    If bFlagNew Then
                        'Lücke zählen
                        lngBreaks = lngBreaks + 1
                        Exit For
                    End If
                Next lngIndex

                'Tag auflösen
                NYear = lngDate \ 10000
                NMonth = (lngDate - NYear * 10000) \ 100
                NDay = lngDate - (NYear * 10000) - (NMonth * 100)
                ' DateC is the date of the line read after the last consumed one. After a complete
                ' day this is the hour-16 line of the next date, one day after dtSD. A larger
                ' difference means missing dates: it breaks the run and also leaves the
                ' just-completed day out of the buffer.
                DateC = DateSerial(NYear, NMonth, NDay)

                'Überprüfen, ob die Folge mit dem nächsten Tag weitergeht
                If DateDiff("d", dtSD, DateC) > 1 Then bFlagNew = True

                ' On a break, the run's span in days, from its first day dtED to the day dtSD
                ' being processed, is compared with the longest so far. Then the buffered days are
                ' written and the next day restarts at position 0.
                If bFlagNew Then
                    ' Überprüfung der Länge der lückenlosen Teilreihe
                    If DateDiff("d", dtED, dtSD) > lngMaxGap Then
                        dtGapStart = dtED
                        dtGapEnd = dtSD
                        lngMaxGap = DateDiff("d", dtGapStart, dtGapEnd)
                    End If

                    ' Accepted days reach the temporary file only here and after the loop, in the
                    ' order they were read.
                    streamWriter.Write(strBuffer)
                    strBuffer = Nothing
                    lastHour = 0
                Else
                    'String zum Schreiben in Datei zusammensetzen                        
                    For lngIndex = lastHour To 39
                        ' Good days are buffered in strBuffer and written only when the run
                        ' ends.
                        strBuffer = strBuffer & ADatum(lngIndex) & ";" & AStunden(lngIndex) & ";" & ValuesC(lngIndex) & ControlChars.CrLf
                    Next lngIndex
                    lngDays = lngDays + 1
                    If bFlagRestart Then ' Lückenhafter Nachlauf mit Niederschlag: der Folgetag beginnt wieder um 0 Uhr
                        bFlagRestart = False
                        lastHour = 0
                    Else
                        'Die Abfolge der gewünschten Stunden ist fehlerlos erkannt worden -> lastHour-Verschiebung
                        lastHour = 16
                    End If
                End If
            Loop Until streamReader.Peek = -1

            ' Writes whatever is still buffered when the input ends.
            streamWriter.Write(strBuffer)
            strBuffer = Nothing
            FilestreamOutput.Flush()

            ' Zwischendatei erneut lesen
            streamReader.Close()
            ' Closing the first reader also closes the raw input file. The temporary stream is
            ' rewound to position 0 and read from the start by a new reader.
            Filestream = FilestreamOutput
            Filestream.Position = 0
            streamReader = New StreamReader(Filestream)

            ' Neue Datei aufsetzen
            strPath = strPath & strDateiname & "_Tage.txt"
            FilestreamOutput = File.Create(strPath)
            streamWriter = New StreamWriter(FilestreamOutput)

            'Kopfdaten neu zusammenbauen
            strTemp = Format(dtGapStart, "dd.MM.yyyy") & ";" & Format(dtGapEnd, "dd.MM.yyyy") & ";" & CStr(lngMaxGap) & ";" & CStr(lngDays) & ";" & CStr(lngBreaks) & ControlChars.CrLf
            streamWriter.WriteLine(strTemp)
            streamWriter.Flush()
            While streamReader.Peek <> -1
                strTemp = streamReader.ReadLine
                streamWriter.WriteLine(strTemp)
            End While
            streamWriter.Flush()

        Catch ex As Exception
            ' The error is only shown, not rethrown; the Finally block still closes everything.
            MessageBox.Show("Ein Fehler ist aufgetreten!" & ControlChars.CrLf & _
                ex.Message & ControlChars.CrLf & ex.ToString, "Fehler beim Datenimport...")
        Finally
            ' Aufräumen
            streamReader.Close()
            streamWriter.Close()
            Filestream.Close()
            FilestreamOutput.Close()
            streamReader = Nothing
            streamWriter = Nothing
            Filestream = Nothing
            FilestreamOutput = Nothing
        End Try
    End Sub
#End Region

#Region "Kalibrierung"
    ''' <summary>
    ''' Reads a station's "_Tage.txt" file twice. calcVolumeClassBorder consumes it once for the
    ''' mean volumes; then the stream is rewound, and each day with rain in the core is split into
    ''' 2-, 4- and 8-hour sums whose divisions are counted in Calibration and whose weighting
    ''' factors go to the Weibullator sample. bWLSpec adds a weather-pattern class per day and "WL_"
    ''' to the output names. bKEOutput also writes the core of every level as series files.
    ''' </summary>
    Public Sub calcCascade(ByVal strPath As String, ByVal bWLSpec As Boolean, ByVal bKEOutput As Boolean)
        ' Aufruf: zu bearbeitende Station, Kennzeichnung, ob mit WL-Separierung und Kennzeichnung, ob eine KE-Datei ausgegeben werden soll.
        'Variablen- und Objektdeklaration
        Dim Calibration As New structCalib
        Dim conTGW As OleDbConnection, conWetterlage As OleDbConnection
        ' dblBorders is indexed by position class, weather-pattern class, level and half-year, and
        ' holds the mean volume that getVolumeClass compares against.
        Dim dblBorders(,,,) As Double
        Dim dblTGW() As Double
        Dim VD, dblKE1 As Double
        ' VL holds the current day's 40 hourly values. VL2, VL4 and VL8 hold the sums of 2, 4 and
        ' 8 consecutive hours over the same 40 hours, so VL8(0) and VL8(4) are pre-run and
        ' post-run, and VL8(1) to VL8(3) are the three 8-hour blocks of the core.
        Dim VL(), VL2(), VL4(), VL8() As Double
        Dim dblWeibull(,) As Double
        Dim FirstBF1, SecondBF1 As Double
        ' Code 0 to 6 for how the day volume spreads over the three core 8-hour blocks; it indexes
        ' lngDivBF3.
        Dim lngCountVerl2 As Short
        Dim dtSD, Ro As Date
        Dim dtMin, dtMax As Date
        Dim Filestream As FileStream
        Dim i, lngDate, NDay, lngStart, NMonth, NYear, lngHourFormat As Integer
        ' lngCount(0) to lngCount(4) sum the values returned by arrayToStream for the day, 8-hour,
        ' 4-hour, 2-hour and hourly KE streams.
        Dim lngCount() As Integer
        Dim intJZ, IndWD, PositionClass1, VolumeClass, lngJB, lngWL As Short
        ' The memory streams collect the KE series during the loop and are turned back into arrays
        ' after it.
        Dim memKE1, memKE2, memKE3, memKE4, memKE5, msForMD As MemoryStream
        Dim wrKE1, wrKE2, wrKE3, wrKE4, wrKE5, wrMD As StreamWriter
        Dim zwSampleP As New Weibullator.structSample
        Dim Reader As StreamReader
        Dim input() As String
        Dim strStationShort, strStationLong, strJZ, strLine, strExc, strDIV, strWF As String
        Dim strExt As String = Nothing

        ' ############ Statische Daten ##############
        Dim bFirst As Boolean = True
        ' Expected hour text for each of the 40 positions. Column 0 is unpadded and column 1
        ' zero-padded; lngHourFormat chooses the column.
        Dim strHours(,) As String = {{"0", "00"}, {"1", "01"}, {"2", "02"}, {"3", "03"}, {"4", "04"}, {"5", "05"}, {"6", "06"}, {"7", "07"}, {"8", "08"}, {"9", "09"}, {"10", "10"}, {"11", "11"}, {"12", "12"}, {"13", "13"}, {"14", "14"}, {"15", "15"}, _
            {"16", "16"}, {"17", "17"}, {"18", "18"}, {"19", "19"}, {"20", "20"}, {"21", "21"}, {"22", "22"}, {"23", "23"}, _
            {"0", "00"}, {"1", "01"}, {"2", "02"}, {"3", "03"}, {"4", "04"}, {"5", "05"}, {"6", "06"}, {"7", "07"}, {"8", "08"}, {"9", "09"}, {"10", "10"}, {"11", "11"}, {"12", "12"}, {"13", "13"}, {"14", "14"}, {"15", "15"}}

        ' ############### Dynamische Datenobjekte ##############
        ReDim lngCount(5)
        ReDim dblTGW(1)
        ReDim VL(39)
        ReDim VL2(19)
        ReDim VL4(9)
        ReDim VL8(4)
        ' Ro is the start time passed to every seriesToFile call.
        Ro = #7:00:00 AM#

        'Datenobjekte initialsieren
        memKE1 = New MemoryStream()
        memKE2 = New MemoryStream()
        memKE3 = New MemoryStream()
        memKE4 = New MemoryStream()
        memKE5 = New MemoryStream()
        msForMD = New MemoryStream()
        wrKE1 = New StreamWriter(memKE1)
        wrKE2 = New StreamWriter(memKE2)
        wrKE3 = New StreamWriter(memKE3)
        wrKE4 = New StreamWriter(memKE4)
        wrKE5 = New StreamWriter(memKE5)
        wrMD = New StreamWriter(msForMD)
        ' Must run before the loop, because the arrays have no size until they are ReDimmed.
        initCalibStruct(Calibration)
        Weibullator.initSampleStruct(zwSampleP)

        'Pfaddaten aufbereiten
        Filestream = streamInput(strPath, "_Tage.txt")
        If Filestream Is Nothing Then Exit Sub
        strStationLong = System.IO.Path.GetFileNameWithoutExtension(strPath)
        ' Drops the last five characters of the name without extension: "X_Tage.txt" gives
        ' "X_Tage" and then "X". This short name is also the column name for getTGW.
        strStationLong = Left(strStationLong, Len(strStationLong) - 5)
        strStationShort = strStationLong
        Reader = New StreamReader(Filestream)

        ' Laden der Volumenklassengrenzen
        dblBorders = calcVolumeClassBorder(Reader, strStationShort, bWLSpec)
        If dblBorders Is Nothing Then Reader.Close() : Exit Sub
        Filestream.Position = 0
        Reader = New StreamReader(Filestream)

        ' Datumsgrößen vorbelegen
        If bWLSpec Then
            strStationLong = "WL_" & strStationLong
            conWetterlage = connectDB(strConstDBWL)
            dtMax = getWLMaxDate(conWetterlage, "max")
            dtMin = getWLMaxDate(conWetterlage, "min")
            If dtMax = #12:00:00 AM# Or dtMin = #12:00:00 AM# Then Reader.Close() : conWetterlage.Close() : Exit Sub
        End If

        conTGW = connectDB(strConstDBTGW)
        ' Base name for the two parameter files; "_Sommer.txt" or "_Winter.txt" is added when
        ' writing.
        strPath = getDirectory(strConstPathParam) & strStationLong & "_Parameter"

        ' main calibration loop: every day with precipitation in the core period is analysed
        ' on three time levels, the results are stored in the calibration structure

        strLine = Reader.ReadLine ' remove the first line of the intermediate file
        strLine = Reader.ReadLine ' remove the titles of the data colums
        While Reader.Peek() <> -1
            ' do this for every day

            dblKE1 = 0
            input = Split(Reader.ReadLine, ";")

            ' Months 4 to 9 count as summer (index 0) and all others as winter (1). strJZ also
            ' picks the summer or winter table of daily values.
            lngDate = CInt(input(0))
            NYear = lngDate \ 10000
            NMonth = (lngDate - NYear * 10000) \ 100
            NDay = lngDate - (NYear * 10000) - (NMonth * 100)
            dtSD = DateSerial(NYear, NMonth, NDay)
            If NMonth < 10 And NMonth > 3 Then
                intJZ = 0
                strJZ = "_SoHJ"
            Else
                intJZ = 1
                strJZ = "_WiHJ"
            End If

            ' The first line with an hour below 10 fixes the hour format for the whole file.
            ' Zero-padded text selects column 1 of strHours and makes "00" the day start;
            ' otherwise "0" is the day start.
            If bFirst Then
                If Integer.Parse(input(1)) < 10 Then
                    If input(1).ToString.Length > 1 Then
                        strExt = "0"
                        lngHourFormat = 1
                    End If
                    bFirst = False
                End If
            End If


            ' A day starts either at hour 0, after a break, or at hour 16, continuing the previous
            ' day. In the second case, positions 24 to 39 of the previous day become this day's
            ' positions 0 to 15, and their positions 8 to 15 already count toward this day's core
            ' sum.
            If StrComp(input(1), strExt & "0") = 0 Then
                ' in case a day starts at 00:00
                lngStart = 0
            ElseIf StrComp(input(1), "16") = 0 Then
                ' in case a day begins at 16:00, the overlap of the precedent day is taken over
                lngStart = 16
                For i = 0 To 15
                    VL(i) = VL(i + 24)
                    ' Summe nur für den Kernzeitraum, hier 8-15 Uhr, weil der Rest durch den Vortag bereits vorliegt
                    If i > 7 Then dblKE1 = dblKE1 + VL(i)
                Next i
            Else
                ' Kontrolle des Tagesbeginns
                MessageBox.Show("Der Beginn des Tages " & dtSD.ToString & " der reduzierten Zeitreihe entsprechen nicht der erwarteten Uhrzeit!" & ControlChars.CrLf & _
                    "Ein Tag der reduzierten Zeitreihe beginnt um 0 Uhr und endet 15 Uhr des Folgetages (8 Stunden Vor- und Nachlauf).", _
                    "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Reader.Close() : conTGW.Close()
                If bWLSpec Then conWetterlage.Close()
                Exit Sub
            End If

            ' Each line must match the expected hour for its position. The next line is read only
            ' up to position 38, so after position 39 the While loop's own ReadLine begins the
            ' next day. Core positions 8 to 31 (hour 8 to hour 7 of the next date) make up dblKE1.
            For i = lngStart To 39
                ' do this for every hour of (the given part of) a day
                If StrComp(input(1), strHours(i, lngHourFormat)) = 0 Then
                    ' Wert auf eine Stelle begrenzen, Lücken als 0 werten
                    VD = Math.Round(CDbl(input(2)), 1)
                    If VD = -9.9 Then VD = 0
                    VL(i) = VD
                    If i > 7 And i < 32 Then dblKE1 = dblKE1 + VD
                    If i < 39 Then input = Split(Reader.ReadLine, ";")
                Else
                    MessageBox.Show("Die Stunden entsprechen nicht der erwarteten Abfolge!" & ControlChars.CrLf & _
                         "Ordnen Sie die Zeitreihe.", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Reader.Close() : conTGW.Close()
                    If bWLSpec Then conWetterlage.Close()
                    Exit Sub
                End If
            Next i

            ' end of the data collection for one day;
            ' first check for a positive volume in the core period
            dblKE1 = Math.Round(dblKE1, 1)

            If dblKE1 > 0 Then
                If bWLSpec Then
                    ' getWL returns 999 on failure, which skips the day without counting it.
                    If dtSD <= dtMax And dtSD >= dtMin Then
                        lngWL = getWL(conWetterlage, dtSD, strConstTabWLRe)
                        If lngWL = 999 Then Continue While
                        Calibration.lngNWL(lngWL, intJZ) += 1
                    Else
                        If dtSD < dtMin Then
                            strExc = "vor dem Beginn der Wetterlagenzeitreihe am " & dtMin.ToShortDateString
                        Else
                            strExc = "hinter dem Ende der Wetterlagenzeitreihe am " & dtMax.ToShortDateString
                        End If
                        MessageBox.Show("Das Datum " & dtSD.ToShortDateString & " liegt " & strExc & "!" & ControlChars.CrLf & _
                            "Parametrisierung nur bis zum " & dtSD.AddDays(-1).ToShortDateString & " durchgeführt.", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                        Exit While
                    End If
                Else
                    lngWL = 0
                End If

                ' step 1: create sums of two consecutive values on each level
ran:            If lngWL <> 999 Then
                    ' Each sum adds only positive parts and is rounded to one decimal; for
                    ' example, VL(8) = 0.3 and VL(9) = 0.5 give VL2(4) = 0.8. VL4 and VL8 are
                    ' built the same way from the level below.
                    For i = 0 To 19
                        VL2(i) = 0
                        If VL(i * 2) > 0 Then VL2(i) = VL2(i) + VL(i * 2)
                        If VL(i * 2 + 1) > 0 Then VL2(i) = VL2(i) + VL(i * 2 + 1)
                        VL2(i) = Math.Round(VL2(i), 1)
                    Next i

                    For i = 0 To 9
                        VL4(i) = 0
                        If VL2(i * 2) > 0 Then VL4(i) = VL4(i) + VL2(i * 2)
                        If VL2(i * 2 + 1) > 0 Then VL4(i) = VL4(i) + VL2(i * 2 + 1)
                        VL4(i) = Math.Round(VL4(i), 1)
                    Next i

                    For i = 0 To 4
                        VL8(i) = 0
                        If VL4(i * 2) > 0 Then VL8(i) = VL8(i) + VL4(i * 2)
                        If VL4(i * 2 + 1) > 0 Then VL8(i) = VL8(i) + VL4(i * 2 + 1)
                        VL8(i) = Math.Round(VL8(i), 1)
                    Next i

                    ' step 2: analyse the divisions of every level into the two subordinated values

                    IndWD = 3
                    ' 2-Stunden-Volumina
                    For i = 4 To 15
                        ' Positions 4 to 15 are the twelve 2-hour values of the core, and
                        ' positions 3 and 16 are their outer neighbours, so every neighbour lookup
                        ' stays inside the array. IndWD 3 marks the 2-hour level, 2 the 4-hour, 1
                        ' the 8-hour and 0 the day.
                        If VL2(i) > 0 Then
                            ' position relative to precedent and subsequent time class
                            PositionClass1 = getPositionClass(VL2(i - 1), VL2(i + 1))
                            ' The value is compared with the mean volume of its own position
                            ' class, weather pattern, level and half-year.
                            VolumeClass = getVolumeClass(dblBorders(PositionClass1, lngWL, IndWD, intJZ), VL2(i))
                            ' A zero product means one half is empty. Since the sum contains only
                            ' positive parts, the other half then carries the whole volume.
                            If VL(i * 2) * VL(i * 2 + 1) = 0 Then
                                ' the whole volume falls into one of the two sub periods
                                If VL(i * 2) > 0 Then
                                    Calibration.lngDiv10(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                End If
                                If VL(i * 2 + 1) > 0 Then
                                    Calibration.lngDiv01(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                End If
                            Else
                                ' the volume is divided into both sub periods
                                Calibration.lngDivXX(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                ' The weighting factor is the first half's share of the whole; for
                                ' example, 0.3 of 0.8 gives 0.375, which getWFK places in class 2.
                                FirstBF1 = getWF(VL2(i), VL(i * 2))
                                ' store the WF into the Weighting structure
                                Weibullator.storeWF(zwSampleP, FirstBF1, VolumeClass, lngWL, PositionClass1, IndWD, intJZ, 0, 3)
                                ' lngNWF takes row IndWD - 1 (2 for the 2-hour level), while
                                ' lngNWFK takes IndWD itself. outputWF relies on this shift when
                                ' it divides lngNWFK at level lngIZ + 1 by lngNWF row lngIZ.
                                Calibration.lngNWF(VolumeClass, lngWL, PositionClass1, IndWD - 1, intJZ) += 1
                                ' categorise the WF, store the WFK
                                lngJB = getWFK(FirstBF1)
                                Calibration.lngNWFK(lngJB, VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                            End If

                            ' Every wet value is counted in lngN, the denominator for the Div01,
                            ' Div10 and DivXX fractions written by outputDIV.
                            Calibration.lngN(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                        End If
                    Next i

                    IndWD = 2
                    ' 4-Stunden-Volumina
                    For i = 2 To 7
                        ' Positions 2 to 7 are the six 4-hour values of the core, each split into
                        ' the 2-hour values 2i and 2i + 1.
                        If VL4(i) > 0 Then
                            PositionClass1 = getPositionClass(VL4(i - 1), VL4(i + 1))
                            VolumeClass = getVolumeClass(dblBorders(PositionClass1, lngWL, IndWD, intJZ), VL4(i))
                            If VL2(i * 2) * VL2(i * 2 + 1) = 0 Then
                                If VL2(i * 2) > 0 Then
                                    Calibration.lngDiv10(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                End If
                                If VL2(i * 2 + 1) > 0 Then
                                    Calibration.lngDiv01(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                End If
                            Else
                                Calibration.lngDivXX(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                FirstBF1 = getWF(VL4(i), VL2(i * 2))
                                Weibullator.storeWF(zwSampleP, FirstBF1, VolumeClass, lngWL, PositionClass1, IndWD, intJZ, 0, 3)
                                Calibration.lngNWF(VolumeClass, lngWL, PositionClass1, IndWD - 1, intJZ) += 1
                                lngJB = getWFK(FirstBF1)
                                Calibration.lngNWFK(lngJB, VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                            End If

                            Calibration.lngN(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                        End If
                    Next i

                    IndWD = 1
                    ' 8-Stunden-Volumina
                    For i = 1 To 3
                        ' Positions 1 to 3 are the three 8-hour blocks of the core, with the
                        ' pre-run and post-run sums as outer neighbours.
                        If VL8(i) > 0 Then
                            PositionClass1 = getPositionClass(VL8(i - 1), VL8(i + 1))
                            VolumeClass = getVolumeClass(dblBorders(PositionClass1, lngWL, IndWD, intJZ), VL8(i))
                            If VL4(i * 2) * VL4(i * 2 + 1) = 0 Then
                                If VL4(i * 2) > 0 Then
                                    Calibration.lngDiv10(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                End If
                                If VL4(i * 2 + 1) > 0 Then
                                    Calibration.lngDiv01(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                End If
                            Else
                                Calibration.lngDivXX(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                                FirstBF1 = getWF(VL8(i), VL4(i * 2))
                                Weibullator.storeWF(zwSampleP, FirstBF1, VolumeClass, lngWL, PositionClass1, IndWD, intJZ, 0, 3)
                                Calibration.lngNWF(VolumeClass, lngWL, PositionClass1, IndWD - 1, intJZ) += 1
                                lngJB = getWFK(FirstBF1)
                                Calibration.lngNWFK(lngJB, VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                            End If

                            Calibration.lngN(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1
                        End If
                    Next i
                End If

                ' Tagesebene
                IndWD = 0
                ' Tageswerte des Vor- und Folgetages ermitteln
                dblTGW = getTGW(conTGW, dtSD, strStationShort, "KDB_TGW" & strJZ)
                ' A missing neighbour day is replaced by this day's pre-run or post-run 8-hour
                ' sum.
                If dblTGW(0) = -9.9 Then dblTGW(0) = VL8(0)
                If dblTGW(1) = -9.9 Then dblTGW(1) = VL8(4)

                ' The day's position class follows from the neighbour values, and its volume class
                ' from the core total dblKE1.
                PositionClass1 = getPositionClass(dblTGW(0), dblTGW(1))
                VolumeClass = getVolumeClass(dblBorders(PositionClass1, lngWL, IndWD, intJZ), dblKE1)

                ' Verlaufsschema des Tagesvolumens (KE1) auf die drei 8-Stunden-Volumina
                If VL8(1) = dblKE1 Or VL8(2) = dblKE1 Or VL8(3) = dblKE1 Then
                    If VL8(1) > 0 Then lngCountVerl2 = 2
                    If VL8(2) > 0 Then lngCountVerl2 = 1
                    If VL8(3) > 0 Then lngCountVerl2 = 0
                Else
                    ' das Tagesvolumen verteilt sich auf mehrere 8-Stunden-Volumina
                    If VL8(1) * VL8(2) > 0 Then lngCountVerl2 = 4
                    If VL8(1) * VL8(3) > 0 Then lngCountVerl2 = 5
                    If VL8(2) * VL8(3) > 0 Then lngCountVerl2 = 6
                    If VL8(1) * VL8(2) * VL8(3) > 0 Then lngCountVerl2 = 3

                    If lngCountVerl2 = 3 Then
                        ' Fall alle drei Volumina belegt
                        FirstBF1 = getWF(dblKE1, VL8(1))
                        SecondBF1 = getWF(dblKE1, VL8(2))
                        Weibullator.storeWF(zwSampleP, FirstBF1, VolumeClass, lngWL, PositionClass1, 0, intJZ, SecondBF1, 3)
                    ElseIf lngCountVerl2 < 6 Then
                        ' Fall zwei Volumina belegt, mit VL8(1) als erstem Anteil
                        FirstBF1 = getWF(dblKE1, VL8(1))
                        Weibullator.storeWF(zwSampleP, FirstBF1, VolumeClass, lngWL, PositionClass1, 0, intJZ, 0, lngCountVerl2)
                        lngJB = getWFK(FirstBF1)
                        Calibration.lngNWF(VolumeClass, lngWL, PositionClass1, lngCountVerl2 - 1, intJZ) += 1
                        Calibration.lngNWFKBF3(lngJB, VolumeClass, lngWL, PositionClass1, lngCountVerl2 - 4, intJZ) += 1

                    Else
                        ' Fall VL8(2) und VL8(3) belegt
                        FirstBF1 = getWF(dblKE1, VL8(2))
                        Weibullator.storeWF(zwSampleP, FirstBF1, VolumeClass, lngWL, PositionClass1, 0, intJZ, 0, lngCountVerl2)
                        lngJB = getWFK(FirstBF1)
                        Calibration.lngNWF(VolumeClass, lngWL, PositionClass1, lngCountVerl2 - 1, intJZ) += 1
                        Calibration.lngNWFKBF3(lngJB, VolumeClass, lngWL, PositionClass1, lngCountVerl2 - 4, intJZ) += 1
                    End If
                End If

                ' Every counted day adds to its pattern count and to the day-level total, which is
                ' the denominator of the seven pattern fractions in outputDIV.
                Calibration.lngDivBF3(VolumeClass, lngWL, PositionClass1, lngCountVerl2, intJZ) += 1
                Calibration.lngN(VolumeClass, lngWL, PositionClass1, IndWD, intJZ) += 1

                ' Reduzierte Reihen für die KE-Ausgabe zwischenspeichern
                If bKEOutput Then
                    ' dblTGW(0) is overwritten with the day total so it can be written as a
                    ' one-element array. Each level writes only its core positions, and the values
                    ' returned by arrayToStream are summed in lngCount.
                    dblTGW(0) = dblKE1
                    lngCount(4) += Disaggregator.arrayToStream(wrKE5, VL, 8, 31)
                    lngCount(3) += Disaggregator.arrayToStream(wrKE4, VL2, 4, 15)
                    lngCount(2) += Disaggregator.arrayToStream(wrKE3, VL4, 2, 7)
                    lngCount(1) += Disaggregator.arrayToStream(wrKE2, VL8, 1, 3)
                    lngCount(0) += Disaggregator.arrayToStream(wrKE1, dblTGW, 0, 0)
                End If
            End If
        End While

        'DB-Trennung
        If bWLSpec Then
            conWetterlage.Close()
            conWetterlage.Dispose()
        End If
        conTGW.Close()


        ' analyseWFSample receives the counts and the collected weighting factors. outputDIV reads
        ' its result row by row, two values per row.
        dblWeibull = Weibullator.analyseWFSample(Calibration, zwSampleP, bWLSpec)

        'Output der Divisionsanteile und Wichtungsfaktoren je Jahreszeit
        For intJZ = 0 To 1
            ' Each half-year gets its own file: the division part from outputDIV followed by the
            ' weighting-factor part from outputWF. strExt is reused here as the file suffix.
            strDIV = outputDIV(intJZ, Calibration, dblWeibull, bWLSpec)
            strWF = outputWF(intJZ, dblBorders, Calibration, bWLSpec)
            If intJZ = 0 Then
                strExt = "_Sommer.txt"
            Else
                strExt = "_Winter.txt"
            End If
            writeData(strPath & strExt, strDIV & strWF)
        Next intJZ

        If bKEOutput Then
            ' KE-Output
            ' The writers are flushed into their memory streams, and the counts become the upper
            ' indices that streamToArray and seriesToFile take.
            wrKE1.Flush() : wrKE2.Flush() : wrKE3.Flush() : wrKE4.Flush() : wrKE5.Flush()
            For i = 0 To 4 : lngCount(i) -= 1 : Next i
            VL = Disaggregator.streamToArray(lngCount(4), memKE5)
            VL2 = Disaggregator.streamToArray(lngCount(3), memKE4)
            VL4 = Disaggregator.streamToArray(lngCount(2), memKE3)
            VL8 = Disaggregator.streamToArray(lngCount(1), memKE2)
            dblTGW = Disaggregator.streamToArray(lngCount(0), memKE1)
            ' getDirectory creates the station's subfolder under Logs if needed. The last argument
            ' of each seriesToFile call equals the hours one value covers on that level: 24, 8, 4,
            ' 2 and 1.
            strPath = getDirectory(strConstPathLogs & strStationShort & "_KE_Reihen\") & strStationShort & "_Kalib"
            Disaggregator.seriesToFile(strPath & "_KE1.txt", lngCount(0), Ro, dblTGW, 24)
            Disaggregator.seriesToFile(strPath & "_KE2.txt", lngCount(1), Ro, VL8, 8)
            Disaggregator.seriesToFile(strPath & "_KE3.txt", lngCount(2), Ro, VL4, 4)
            Disaggregator.seriesToFile(strPath & "_KE4.txt", lngCount(3), Ro, VL2, 2)
            Disaggregator.seriesToFile(strPath & "_KE5.txt", lngCount(4), Ro, VL, 1)
        End If

        'Datenobjekte und Streams trennen
        Reader.Close()
        Filestream.Close()
        conTGW.Dispose() : Reader.Dispose() : Filestream.Dispose()
        memKE1.Close() : memKE2.Close() : memKE3.Close() : memKE4.Close() : memKE5.Close() : msForMD.Close()
        memKE1.Dispose() : memKE2.Dispose() : memKE3.Dispose() : memKE4.Dispose() : memKE5.Dispose() : msForMD.Dispose()

    End Sub
    ''' <summary>
    ''' Builds the "[Modellparameter]" section for one half-year. For each volume class,
    ''' weather-pattern class (only 0 without bFlagWL) and position class, it writes one line per
    ''' level: first the day level with seven pattern fractions and eleven parameter pairs, then the
    ''' 8-, 4- and 2-hour levels with the Div01, Div10 and DivXX fractions and one pair each.
    ''' </summary>
    Private Function outputDIV(ByVal JZ As Short, ByRef Calibration As structCalib, ByRef dblWeibull(,) As Double, ByVal bFlagWL As Boolean) As String
        Dim lngOffset, lngXMax, lngX As Integer
        Dim s As New Text.StringBuilder("[Modellparameter]" & ControlChars.CrLf, 200)
        Dim lngWDR As Short
        Dim zwh1 As String = Nothing
        Dim lngWD, iz, lngIV, lngJB, lngK, lngIZ As Integer
        Dim strVK() As String = {"Below Mean", "Above Mean"}
        Dim strWDK() As String = {"Starting Box", "Enclosed Box", "Ending Box", "Isolated Box"}
        lngX = 0

        If bFlagWL Then
            lngWDR = intConstWF
        Else
            lngWDR = 0
        End If
        ' Per half-year the loops consume 2 × (lngWDR + 1) × 4 × 14 rows of dblWeibull (11 on the
        ' day level, 1 on each other level), which is 112 × (lngWDR + 1). The offset 224 × (lngWDR
        ' + 1) \ 2 equals that for JZ = 1, so winter starts right after the summer rows: at row
        ' 112 without and 896 with weather patterns.
        lngOffset = JZ * (224 * (lngWDR + 1) \ 2)

        For lngWD = 0 To 1
            ' lngWD: 0 - below mean, 1 - above mean
            s.Append(" [" & strVK(lngWD) & "]" & ControlChars.CrLf)
            For iz = 0 To lngWDR
                If bFlagWL Then s.Append("  [Zirkulationsmuster " & iz + 1 & "]" & ControlChars.CrLf)
                For lngIV = 0 To 3
                    ' lngIV: Positionsklasse
                    s.Append("   [" & strWDK(lngIV) & "]" & ControlChars.CrLf)
                    For lngJB = 0 To 3
                        ' lngJB: Zeitebene, 0 - Tagesvolumen
                        If lngJB = 0 Then
                            For lngK = 0 To 6
                                ' A cell without observations writes zeros instead of dividing by
                                ' zero.
                                If Calibration.lngN(lngWD, iz, lngIV, lngJB, JZ) = 0 Then
                                    s.Append("0;")
                                Else
                                    ' Fraction of the cell's counted days that have pattern code
                                    ' lngK, rounded to three decimals; for example, 3 of 12 days
                                    ' gives 0.25.
                                    s.Append(Math.Round(CDbl(Calibration.lngDivBF3(lngWD, iz, lngIV, lngK, JZ) / Calibration.lngN(lngWD, iz, lngIV, lngJB, JZ)), 3) & ";")
                                End If
                            Next lngK
                            lngXMax = 10
                        Else
                            If Calibration.lngN(lngWD, iz, lngIV, lngJB, JZ) = 0 Then
                                s.Append("0;0;0;")
                            Else
                                ' The file order is Div01, Div10, DivXX, each divided by the
                                ' cell's lngN.
                                s.Append(Math.Round(CDbl(Calibration.lngDiv01(lngWD, iz, lngIV, lngJB, JZ) / Calibration.lngN(lngWD, iz, lngIV, lngJB, JZ)), 3) & ";")
                                s.Append(Math.Round(CDbl(Calibration.lngDiv10(lngWD, iz, lngIV, lngJB, JZ) / Calibration.lngN(lngWD, iz, lngIV, lngJB, JZ)), 3) & ";")
                                s.Append(Math.Round(CDbl(Calibration.lngDivXX(lngWD, iz, lngIV, lngJB, JZ) / Calibration.lngN(lngWD, iz, lngIV, lngJB, JZ)), 3) & ";")
                            End If
                            lngXMax = 0
                        End If

                        ' Parameter der angepassten Verteilungen fortlaufend ausgeben
                        For lngIZ = 0 To lngXMax
                            ' lngX advances by one for every pair written, so dblWeibull rows are
                            ' read strictly in output order.
                            s.Append(Math.Round(dblWeibull(lngX + lngOffset, 0), 3) & ";" & Math.Round(dblWeibull(lngX + lngOffset, 1), 3) & ";")
                            lngX = lngX + 1
                        Next lngIZ

                        ' Turns the line's trailing semicolon into a line break.
                        s.Replace(";", ControlChars.CrLf, s.Length - 1, 1)
                    Next lngJB
                    s.Append(ControlChars.CrLf)
                Next lngIV
                s.Append(ControlChars.CrLf)
            Next iz
        Next lngWD

        outputDIV = s.ToString : s = Nothing
    End Function
    ''' <summary>
    ''' Builds the rest of one half-year's parameter file: the mean-volume borders, the
    ''' weather-pattern counts when bFlagWL is set, the conditional distributions of
    ''' weighting-factor classes, and the intWF1KN counts.
    ''' </summary>
    Private Function outputWF(ByVal JZ As Short, ByRef dblBorders(,,,) As Double, ByRef Calibration As structCalib, ByVal bFlagWL As Boolean) As String
        Dim lngWD, iz, lngIV, lngIZ, lngK As Integer
        Dim s As New Text.StringBuilder(200)
        Dim lngIZR As Short
        Dim strVK() As String = {"Below Mean", "Above Mean"}
        Dim strWDK() As String = {"Starting Box", "Enclosed Box", "Ending Box", "Isolated Box"}

        If bFlagWL Then
            lngIZR = intConstWF
        Else
            lngIZR = 0
        End If

        ' Durchschnittliche Niederschläge der Ereignisse nach Wetterlage
        s.Append("[Mittlerer Niederschlag")
        If bFlagWL Then
            s.Append(" der Wetterlagen]")
        Else
            s.Append("]")
        End If
        s.Append(ControlChars.CrLf & "KE1;KE2;KE3;KE4" & ControlChars.CrLf)
        ' Despite the loop names, lngWD indexes the position class (first index of dblBorders) and
        ' lngIV the level. Each line therefore gives the KE1 to KE4 means of one weather-pattern
        ' class; 99 marks a cell without samples.
        For lngWD = 0 To 3
            s.Append("   [" & strWDK(lngWD) & "]" & ControlChars.CrLf)
            For iz = 0 To lngIZR
                For lngIV = 0 To 3
                    s.Append(dblBorders(lngWD, iz, lngIV, JZ) & ";")
                Next lngIV
                s.Remove(s.Length - 1, 1)
                s.Append(ControlChars.CrLf)
            Next iz
        Next lngWD

        ' Besetzung der Wetterklassen
        If bFlagWL Then
            s.Append(ControlChars.CrLf & "[Besetzung Wetterlagenklassen]")
            s.Append(ControlChars.CrLf)
            For iz = 0 To lngIZR
                s.Append(Calibration.lngNWL(iz, JZ) & ";")
            Next iz
            s.Remove(s.Length - 1, 1)
            s.Append(ControlChars.CrLf)
        End If
        ' Besetzung der Wichtungsfaktorklassen
        s.Append(ControlChars.CrLf & "[Besetzung der Wichtungsfaktorklassen]" & ControlChars.CrLf)
        For lngWD = 0 To 1
            s.Append(" [" & strVK(lngWD) & "]" & ControlChars.CrLf)
            For iz = 0 To lngIZR
                If bFlagWL Then s.Append("  [Zirkulationsmuster " & iz + 1 & "]" & ControlChars.CrLf)
                For lngIV = 0 To 3
                    s.Append("   [" & strWDK(lngIV) & "]" & ControlChars.CrLf)
                    ' bedingte Verteilung der Wichtungsfaktoren der Zeitebenen
                    For lngIZ = 0 To 2
                        For lngK = 0 To 6
                            If Calibration.lngNWF(lngWD, iz, lngIV, lngIZ, JZ) = 0 Then
                                s.Append("0;")
                            Else
                                s.Append(Math.Round(CDbl(Calibration.lngNWFK(lngK, lngWD, iz, lngIV, lngIZ + 1, JZ) / Calibration.lngNWF(lngWD, iz, lngIV, lngIZ, JZ)), 3) & ";")
                            End If
                        Next lngK
                        ' Each row drops its last semicolon before the line break.
                        s.Remove(s.Length - 1, 1)
                        s.Append(ControlChars.CrLf)
                    Next lngIZ

                    ' bedingte Verteilung der Divisionswichtungsfaktoren
                    For lngIZ = 0 To 2
                        For lngK = 0 To 6
                            If Calibration.lngNWF(lngWD, iz, lngIV, lngIZ + 3, JZ) = 0 Then
                                s.Append("0;")
                            Else
                                s.Append(Math.Round(CDbl(Calibration.lngNWFKBF3(lngK, lngWD, iz, lngIV, lngIZ, JZ) / Calibration.lngNWF(lngWD, iz, lngIV, lngIZ + 3, JZ)), 3) & ";")
                            End If
                        Next lngK
                        s.Remove(s.Length - 1, 1)
                        s.Append(ControlChars.CrLf)
                    Next lngIZ

                    ' bedingte Verteilung der sonstigen Wichtungsfaktoren
                    For lngIZ = 0 To 7
                        For lngK = 0 To 6
                            If Calibration.lngNWF(lngWD, iz, lngIV, lngIZ + 6, JZ) = 0 Then
                                s.Append("0;")
                            Else
                                s.Append(Math.Round(CDbl(Calibration.lngNWFKXXX(lngK, lngWD, iz, lngIV, lngIZ, JZ) / Calibration.lngNWF(lngWD, iz, lngIV, lngIZ + 6, JZ)), 3) & ";")
                            End If
                        Next lngK
                        s.Remove(s.Length - 1, 1)
                        s.Append(ControlChars.CrLf)
                    Next lngIZ
                    s.Append(ControlChars.CrLf)
                Next lngIV
                s.Append(ControlChars.CrLf)
            Next iz
        Next lngWD

        ' Haeufigkeitsverteilung der WF1-Klassen
        s.Append("[Anzahl WF1-Klassen]" & ControlChars.CrLf)
        ' Counts of intWF1KN per position class, in the order of the header SB, ENB, EB, IB.
        For lngWD = 0 To 1
            s.Append(" [" & strVK(lngWD) & "]" & ControlChars.CrLf)
            For iz = 0 To lngIZR
                If bFlagWL Then s.Append("  [Zirkulationsmuster " & iz + 1 & "]" & ControlChars.CrLf)
                s.Append("SB;ENB;EB;IB" & ControlChars.CrLf)
                For lngIV = 0 To 3
                    s.Append(Calibration.intWF1KN(lngWD, iz, lngIV, JZ) & ";")
                Next lngIV
                s.Remove(s.Length - 1, 1)
                s.Append(ControlChars.CrLf)
            Next iz
        Next lngWD


        outputWF = s.ToString : s = Nothing
    End Function

#End Region

#Region "Dateioperation"
    ''' <summary>Anzeige eines Öffnen-Dialogs in strFolder (eine Ebene unter Programmverzeichnis), Laden einer vom User auszuwählenden Datei.</summary>
    ''' <param name="strFolder">Pfad, der an das Programmverzeichnis angehängt wird, an dem die Datei zu laden ist.</param>
    ''' <param name="intFilter">Art der zur Verfügung gestellten anzuzeigenden Dateitypen</param>
    Public Function getFile(ByVal strFolder As String, Optional ByVal intFilter As Integer = 1) As String
        ' Initialisieren des Öffnen-Dialogs
        Dim dlgOpen As New OpenFileDialog
        Dim strFilter As String
        Dim strFilePath As String = Nothing
        ' The dialog opens in the given subfolder of the program folder, or in the program folder
        ' itself if that subfolder does not exist.
        Dim strInitialDir As String = Application.StartupPath & "\" & strFolder

        If Not Directory.Exists(strInitialDir) Then
            strInitialDir = Application.StartupPath
        End If


        ' Filter 2 offers .mdb files; 1 and any other value offer .txt files.
        Select Case intFilter
            Case 1
                strFilter = "txt files (*.txt)|*.txt"
            Case 2
                strFilter = "mdb files (*.mdb)|*.mdb"
            Case Else
                strFilter = "txt files (*.txt)|*.txt"
        End Select

        With dlgOpen
            .InitialDirectory = strInitialDir
            .Filter = strFilter
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = True
        End With

        ' Faengt die Ausnahme ab, die ausgeloest wird, wenn die Datei nicht geladen werden kann
        If dlgOpen.ShowDialog() = DialogResult.OK Then
            Try
                strFilePath = dlgOpen.FileName
            Catch excp As Exception
                MessageBox.Show("Cannot read file from disk. Original error: " & _
                 excp.Message)
                ' Initialisieren des Dateipfads 
                strFilePath = ""
            End Try
        End If
        ' Returns Nothing when the dialog is cancelled, because strFilePath keeps its initial
        ' value.
        Return strFilePath

    End Function
    ''' <summary>Ermittelt die Lage eines Volumens relativ zu seinen Nachbarn.</summary>
    Private Function getPositionClass(ByRef dblVol0 As Double, ByRef dblVol1 As Double) As Short
        ' Returns 0 when only the following neighbour is wet, 1 when both are wet, 2 when only the
        ' preceding one is wet, and 3 when neither is. This matches the order of the labels
        ' Starting, Enclosed, Ending and Isolated Box in the output. For example, neighbours 0.5
        ' and 0 give 1 and then 2, and neighbours 0 and 0 end at 3.
        Dim sClass As Short = 0

        If dblVol0 > 0 Then sClass = 1
        If dblVol1 <= 0 Then sClass = 2
        If sClass = 2 And dblVol0 <= 0 Then sClass = 3
        Return sClass
    End Function
    ''' <summary>Allgemeines Prozedere zur Überprüfung, ob ein Verzeichnis existiert, falls nicht: Anlegen eines Verzeichnisses mit dem Namen strDirName in Programmvezeichnis.</summary>
    Friend Function getDirectory(ByVal strDirName As String) As String
        ' The folder name is appended as given, so it must start with a backslash, as the module's
        ' path constants do. An existing folder is left untouched.
        Dim strDirectory As String = Application.StartupPath & strDirName

        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        Return strDirectory
    End Function
    ''' <summary>Speichert Daten im Block mittels eines FileStreams und StreamWriter in Datei strPath, je nach bNewFile wird eine neue Datei erstellt oder der Inhalt angehängt.</summary>
    Friend Function writeData(ByVal strPath As String, ByRef strData As String, Optional ByVal bNewFile As Boolean = True) As Boolean
        Dim FMod As FileMode

        ' bNewFile True replaces any existing file, False appends to it. FileShare.None blocks
        ' other access while writing.
        If bNewFile Then FMod = FileMode.Create Else FMod = FileMode.Append
        Dim Filestream As New FileStream(strPath, FMod, FileAccess.Write, FileShare.None)
        Dim Writer As New StreamWriter(Filestream)

        Writer.Write(strData)
        Writer.Flush()
        Writer.Close()
        Filestream.Close()
        Writer = Nothing : Filestream = Nothing
        ' Returns True whenever it gets here; errors when opening or writing are not caught and
        ' reach the caller.
        Return True

    End Function
    ''' <summary>Einlesen der Datei mit Angabe des Pfades und ggf. einem Filterkriterium (strCheck) in Form eines Filestreams.</summary>
    ''' <param name="strPath">Absoluter Datei- bzw. Ordnerpfad</param>
    ''' <param name="strCheck">Filterkriterium, unter Angabe der erwarteten Dateiendung</param>
    Friend Function streamInput(ByRef strPath As String, Optional ByRef strCheck As String = "") As FileStream
        Dim Filestream As FileStream

        ' The path must end with strCheck. On success the file is opened read-only, and others may
        ' still read it. Any exception while opening, not only a missing file, gives the "nicht
        ' vorhanden" message and Nothing.
        If StrComp(Right(strPath, Len(strCheck)), strCheck) = 0 Then
            Try
                Filestream = New FileStream(strPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return Filestream
            Catch ex As Exception
                MessageBox.Show("Die Datei " & strPath & " ist nicht vorhanden!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End Try
        Else
            MessageBox.Show("Die Datei besitzt nicht die angeforderte Endung '" & strCheck & "'!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

    End Function
#End Region

#Region "Durchgeführte Funktionen"
    ''' <summary>
    ''' Computes the mean volume of each cell (position class, weather-pattern class, level,
    ''' half-year) from the same "_Tage.txt" stream that calcCascade reuses afterwards: 2-hour
    ''' values, 4-hour and 8-hour sums of the core, and the day total. Returns Nothing after any
    ''' error message, otherwise the array of means; srInput is left at its end.
    ''' </summary>
    Private Function calcVolumeClassBorder(ByRef srInput As StreamReader, ByRef strStation As String, Optional ByVal bWLSpec As Boolean = False) As Double(,,,)
        Dim dtMax, dtMin, nDate As Date
        Dim lngDate, lngNYear, lngNMonth, NDay, lngWL, lngWLMax As Integer
        Dim lngJB As Short
        Dim VD, dblNext, dblPrev, dblKE1 As Double
        Dim storeRainSD() As Double
        Dim VL(39) As Double
        Dim storeSD(1) As Double
        ' All four arrays are indexed by position class, weather-pattern class 0 to 7, level 0 to
        ' 3 and half-year; these bounds are fixed here rather than taken from the constants.
        Dim dblBorders(3, 7, 3, 1) As Double
        Dim dblSums(3, 7, 3, 1) As Double
        Dim lngCounts(3, 7, 3, 1) As Long
        Dim bCondition As Boolean
        Dim intJZ, lngHourFormat, lngStart, h As Integer
        Dim conWet As OleDbConnection
        Dim con As OleDbConnection
        Dim bFirst As Boolean = True
        Dim strExt As String
        Dim strExclude As String = Nothing
        Dim inp() As String
        ReDim storeRainSD(19)
        Dim strHours(,) As String = {{"0", "00"}, {"1", "01"}, {"2", "02"}, {"3", "03"}, {"4", "04"}, {"5", "05"}, {"6", "06"}, {"7", "07"}, {"8", "08"}, {"9", "09"}, {"10", "10"}, {"11", "11"}, {"12", "12"}, {"13", "13"}, {"14", "14"}, {"15", "15"}, _
                {"16", "16"}, {"17", "17"}, {"18", "18"}, {"19", "19"}, {"20", "20"}, {"21", "21"}, {"22", "22"}, {"23", "23"}, _
                {"0", "00"}, {"1", "01"}, {"2", "02"}, {"3", "03"}, {"4", "04"}, {"5", "05"}, {"6", "06"}, {"7", "07"}, {"8", "08"}, {"9", "09"}, {"10", "10"}, {"11", "11"}, {"12", "12"}, {"13", "13"}, {"14", "14"}, {"15", "15"}}

        'Initialisierung
        If bWLSpec Then
            conWet = connectDB(strConstDBWL)
            dtMax = getWLMaxDate(conWet, "max")
            dtMin = getWLMaxDate(conWet, "min")
            ' Without weather patterns lngWLMax stays 0, so only class 0 is averaged and the other
            ' classes remain 0.
            lngWLMax = 7
            ' A failed date lookup jumps to the cleanup at the end before the daily-value database
            ' is opened.
            If dtMax = #12:00:00 AM# Or dtMin = #12:00:00 AM# Then GoTo ran
        End If
        con = connectDB(strConstDBTGW)

        ' Einlesen des Kopfes
        srInput.ReadLine()
        ' Einlesen der Titel der Spalten
        srInput.ReadLine()

        While srInput.Peek <> -1
            dblKE1 = 0
            inp = Split(srInput.ReadLine, ";")
            lngDate = Integer.Parse(inp(0))
            lngNYear = lngDate \ 10000
            lngNMonth = (lngDate - lngNYear * 10000) \ 100
            NDay = lngDate - (lngNYear * 10000) - (lngNMonth * 100)
            nDate = DateSerial(lngNYear, lngNMonth, NDay)

            If lngNMonth < 10 And lngNMonth > 3 Then
                intJZ = 0
                strExt = "_SoHJ"
            Else
                intJZ = 1
                strExt = "_WiHJ"
            End If

            ' The first line with an hour below 10 fixes the hour format, as in calcCascade:
            ' zero-padded hours select column 1 of strHours.
            If bFirst Then
                If Integer.Parse(inp(1)) < 10 Then
                    If inp(1).ToString.Length > 1 Then
                        strExclude = "0"
                        lngHourFormat = 1
                    End If
                    bFirst = False
                End If
            End If


            ' Same day-start handling as in calcCascade: a day starting at 16 takes positions 24
            ' to 39 of the previous day as its positions 0 to 15 and already sums their core part.
            If StrComp(inp(1), strExclude & "0") = 0 Then
                lngStart = 0
            ElseIf StrComp(inp(1), "16") = 0 Then
                lngStart = 16
                For h = 0 To 15
                    VL(h) = VL(h + 24)
                    If h > 7 Then dblKE1 = dblKE1 + VL(h)
                Next h
            Else
                MessageBox.Show("Der Beginn des Tages " & nDate.ToString & " der reduzierten Zeitreihe entsprechen nicht der erwarteten Uhrzeit!" & ControlChars.CrLf & _
                    "Ein Tag der reduzierten Zeitreihe beginnt um 0 Uhr und endet 15 Uhr des Folgetages (8 Stunden Vor- und Nachlauf).", _
                    "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                GoTo ran
            End If

            ' Values are rounded but -9.9 is kept. The 2-hour sums below use only positive values,
            ' and dblKE1 covers positions 8 to 31, where importSeries admits no -9.9.
            For h = lngStart To 39
                If StrComp(inp(1), strHours(h, lngHourFormat)) = 0 Then
                    VD = Math.Round(CDbl(inp(2)), 1)
                    VL(h) = VD
                    If h > 7 And h < 32 Then dblKE1 = dblKE1 + VD
                    If h < 39 Then inp = Split(srInput.ReadLine, ";")
                Else
                    MessageBox.Show("Die Stunden entsprechen nicht der erwarteten Abfolge!" & ControlChars.CrLf & _
                         "Ordnen Sie die Zeitreihe.", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    GoTo ran
                End If
            Next h

            If dblKE1 > 0 Then
                If bWLSpec Then
                    ' A day outside the pattern table's range ends the averaging without a
                    ' message; calcCascade shows the message when it reaches the same day.
                    If nDate <= dtMax And nDate >= dtMin Then
                        lngWL = getWL(conWet, nDate, strConstTabWLRe)
                    Else
                        Exit While
                    End If
                Else
                    lngWL = 0
                End If

                If lngWL <> 999 Then
                    'Zusammengehörende Stundenwerte zu 2-Stunden-Werten zusammensetzen
                    For h = 0 To 19
                        storeRainSD(h) = 0
                        If VL(h * 2) > 0 Then storeRainSD(h) = storeRainSD(h) + VL(h * 2)
                        If VL(h * 2 + 1) > 0 Then storeRainSD(h) = storeRainSD(h) + VL(h * 2 + 1)
                    Next h


                    ' Pass h covers core 8-hour block h. Its 2-hour values are storeRainSD(4h + 4)
                    ' to (4h + 7), and its 4-hour halves are the pairs (4h + 4, 4h + 5) and (4h +
                    ' 6, 4h + 7). For h = 0 these are hours 8 to 15, with neighbours 3 and 8 on
                    ' the 2-hour level.
                    For h = 0 To 2
                        bCondition = False
                        ' Each wet 2-hour value is counted separately with its own neighbours, and
                        ' the 4-hour half is counted once if any of its 2-hour values is wet.
                        If storeRainSD(h * 4 + 4) > 0 Or storeRainSD(h * 4 + 5) > 0 Then
                            If storeRainSD(h * 4 + 4) > 0 Then
                                lngJB = getPositionClass(storeRainSD(h * 4 + 3), storeRainSD(h * 4 + 5))
                                dblSums(lngJB, lngWL, 3, intJZ) += storeRainSD(h * 4 + 4)
                                lngCounts(lngJB, lngWL, 3, intJZ) += 1
                            End If
                            If storeRainSD(h * 4 + 5) > 0 Then
                                lngJB = getPositionClass(storeRainSD(h * 4 + 4), storeRainSD(h * 4 + 6))
                                dblSums(lngJB, lngWL, 3, intJZ) += storeRainSD(h * 4 + 5)
                                lngCounts(lngJB, lngWL, 3, intJZ) += 1
                            End If

                            ' The neighbours of a 4-hour half are the 4-hour sums just before and
                            ' after it.
                            dblPrev = storeRainSD(h * 4 + 2) + storeRainSD(h * 4 + 3)
                            dblNext = storeRainSD(h * 4 + 6) + storeRainSD(h * 4 + 7)
                            lngJB = getPositionClass(dblPrev, dblNext)
                            dblSums(lngJB, lngWL, 2, intJZ) += storeRainSD(h * 4 + 4) + storeRainSD(h * 4 + 5)
                            lngCounts(lngJB, lngWL, 2, intJZ) += 1
                            bCondition = True
                        End If


                        If storeRainSD(h * 4 + 6) > 0 Or storeRainSD(h * 4 + 7) > 0 Then
                            If storeRainSD(h * 4 + 6) > 0 Then
                                lngJB = getPositionClass(storeRainSD(h * 4 + 5), storeRainSD(h * 4 + 7))
                                dblSums(lngJB, lngWL, 3, intJZ) += storeRainSD(h * 4 + 6)
                                lngCounts(lngJB, lngWL, 3, intJZ) += 1
                            End If

                            If storeRainSD(h * 4 + 7) > 0 Then
                                lngJB = getPositionClass(storeRainSD(h * 4 + 6), storeRainSD(h * 4 + 8))
                                dblSums(lngJB, lngWL, 3, intJZ) += storeRainSD(h * 4 + 7)
                                lngCounts(lngJB, lngWL, 3, intJZ) += 1
                            End If

                            dblPrev = storeRainSD(h * 4 + 4) + storeRainSD(h * 4 + 5)
                            dblNext = storeRainSD(h * 4 + 8) + storeRainSD(h * 4 + 9)
                            lngJB = getPositionClass(dblPrev, dblNext)
                            dblSums(lngJB, lngWL, 2, intJZ) += storeRainSD(h * 4 + 6) + storeRainSD(h * 4 + 7)
                            lngCounts(lngJB, lngWL, 2, intJZ) += 1
                            bCondition = True
                        End If

                        ' The 8-hour block is counted only if one of its halves was wet, with the
                        ' 8-hour sums before and after it as neighbours.
                        If bCondition Then
                            dblPrev = storeRainSD(h * 4 + 0) + storeRainSD(h * 4 + 1) + storeRainSD(h * 4 + 2) + storeRainSD(h * 4 + 3)
                            dblNext = storeRainSD(h * 4 + 8) + storeRainSD(h * 4 + 9) + storeRainSD(h * 4 + 10) + storeRainSD(h * 4 + 11)
                            lngJB = getPositionClass(dblPrev, dblNext)
                            dblSums(lngJB, lngWL, 1, intJZ) += storeRainSD(h * 4 + 4) + storeRainSD(h * 4 + 5) + storeRainSD(h * 4 + 6) + storeRainSD(h * 4 + 7)
                            lngCounts(lngJB, lngWL, 1, intJZ) += 1
                        End If
                    Next h
                    ' Laden der Tageswerte des Vor- und Folgetages
                    storeSD = getTGW(con, nDate, strStation, "KDB_TGW" & strExt)
                    ' A missing previous day is replaced by the positive pre-run 2-hour values 0
                    ' to 3, and a missing next day by the post-run values 16 to 19, the same 8
                    ' hours calcCascade uses.
                    If storeSD(0) = -9.9 Then
                        storeSD(0) = 0
                        For h = 0 To 3
                            If storeRainSD(h) > 0 Then storeSD(0) = storeSD(0) + storeRainSD(h)
                        Next h
                    End If
                    ' Fehlender Folgetag: Nachlauf ab 16 Uhr einbeziehen
                    If storeSD(1) = -9.9 Then
                        storeSD(1) = 0
                        For h = 16 To 19
                            If storeRainSD(h) > 0 Then storeSD(1) = storeSD(1) + storeRainSD(h)
                        Next h
                    End If

                    ' The day total is added rounded to one decimal, matching the rounded dblKE1
                    ' that calcCascade later classifies.
                    lngJB = getPositionClass(storeSD(0), storeSD(1))
                    lngCounts(lngJB, lngWL, 0, intJZ) += 1
                    dblSums(lngJB, lngWL, 0, intJZ) += Math.Round(dblKE1, 1)

                End If

            End If
        End While

        If bWLSpec Then
            conWet.Close()
        End If
        con.Close()
        ' Each mean is the sum over the count, rounded to one decimal; for example, 6.0 over 4
        ' values gives 1.5. An empty cell gets 99, so getVolumeClass puts every value there into
        ' class 0 unless it exceeds 99.
        For lngJB = 0 To 3
            For lngWL = 0 To lngWLMax
                For h = 0 To 3
                    If lngCounts(lngJB, lngWL, h, 0) > 0 Then
                        dblBorders(lngJB, lngWL, h, 0) = Math.Round(dblSums(lngJB, lngWL, h, 0) / lngCounts(lngJB, lngWL, h, 0), 1)
                    Else
                        dblBorders(lngJB, lngWL, h, 0) = 99
                    End If
                    If lngCounts(lngJB, lngWL, h, 1) > 0 Then
                        dblBorders(lngJB, lngWL, h, 1) = Math.Round(dblSums(lngJB, lngWL, h, 1) / lngCounts(lngJB, lngWL, h, 1), 1)
                    Else
                        dblBorders(lngJB, lngWL, h, 1) = 99
                    End If
                Next h
            Next lngWL
        Next lngJB

        calcVolumeClassBorder = dblBorders
        Exit Function
' Error exit that closes what was opened. con is checked because the jump after a failed date
' lookup happens before con is opened.
ran:
        If bWLSpec Then conWet.Close()
        If Not con Is Nothing Then con.Close()
        calcVolumeClassBorder = Nothing

    End Function
    ''' <summary>
    ''' Opens an .mdb file in the program's Data folder through the Jet 4.0 OLE DB provider. On any
    ''' failure it shows a message and returns Nothing, so callers receive either an open connection
    ''' or Nothing.
    ''' </summary>
    Friend Function connectDB(Optional ByVal strDB As String = "WL_WEREXIV.mdb") As OleDbConnection
        Dim strConnect As String
        Dim conWetterlage As OleDbConnection

        Try
            Dim strPath As String = getDirectory(strConstPathData) & strDB
            strConnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath
            conWetterlage = New OleDbConnection(strConnect)
            conWetterlage.Open()
            Return conWetterlage
        Catch ex As OleDbException
            MessageBox.Show("Fehler beim Öffnen der Datenbank " & strDB & ":" & ControlChars.CrLf & ex.Message, "Datenbankfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        Catch ex As Exception
            MessageBox.Show("Es ist ein Fehler aufgetreten:" & ControlChars.CrLf & ex.Message, "Programmfeler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the class stored for the date from column ZC with a parameterized query and subtracts
    ''' one, turning a stored 1 into index 0 of the weather-pattern dimension. Any exception gives a
    ''' message and 999, which the callers check to skip the day.
    ''' </summary>
    Friend Function getWL(ByRef con As OleDbConnection, ByVal dtDate As Date, Optional ByVal strTable As String = "objWL_ERA40_Re_feuchte") As Short
        Dim DataCom As OleDbCommand
        Try 'Abrufen des Datums
            Dim SqlString As String = "SELECT ZC FROM " & strTable & " WHERE Datum=?;"
            DataCom = New OleDbCommand(SqlString, con)
            DataCom.Parameters.Add("?", OleDbType.Date).Value = dtDate
            Return Convert.ToInt16(DataCom.ExecuteScalar) - 1
        Catch excp As Exception
            MessageBox.Show("Fehler bei WL-Ermittlung!", "Fehler")
            Return 999
        Finally
            DataCom = Nothing
        End Try
    End Function
    ''' <summary>
    ''' strMaxMin is inserted as the SQL aggregate, so "max" and "min" give the last and first date
    ''' of the table. On any error the default Date value is returned, which the callers compare
    ''' with #12:00:00 AM#.
    ''' </summary>
    Friend Function getWLMaxDate(ByRef con As OleDbConnection, ByRef strMaxMin As String, Optional ByVal strTable As String = "objWL_ERA40_Re_feuchte") As Date
        Dim strSQL As String
        Dim dataRead As OleDbDataReader
        Dim dtRead, dtResult As Date
        Dim cmdDB As OleDbCommand
        Try
            strSQL = "SELECT " & strMaxMin & "(Datum) FROM " & strTable & ";"
            cmdDB = New OleDbCommand(strSQL, con)
            dataRead = cmdDB.ExecuteReader
            dataRead.Read()
            dtRead = dataRead.GetDateTime(0)
            dataRead.Close()
            dtResult = dtRead
        Catch excp As Exception
            MessageBox.Show("Fehler bei Beschaffung des Zeitpunkts '" & strMaxMin & "(Datum)' aus der Wetterlagendatenbank '" & con.DataSource & "':" & ControlChars.CrLf & excp.Message, "Programmfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            dtResult = #12:00:00 AM#
        End Try
        Return dtResult
    End Function
    ''' <summary>
    ''' Returns the rounded daily values for the day before (index 0) and the day after (index 1)
    ''' from the station's column of strTable; DBNull gives -9.9. Closing brackets are removed from
    ''' the station name so it stays inside the bracketed column name. The same command runs twice,
    ''' with only the parameter value changed.
    ''' </summary>
    Friend Function getTGW(ByRef con As OleDbConnection, ByVal dtDatum As Date, ByRef strStation As String, ByRef strTable As String) As Double()

        Dim dtBevor1, dtNach1 As Date
        Dim dblWert(1) As Double
        Dim binWert1, binWert2 As Object
        Dim cmdDayValue As OleDbCommand

        dtBevor1 = dtDatum.AddDays(-1)
        Dim strSQL As String = "SELECT [" & Replace(strStation, "]", "") & "] FROM " & strTable & " WHERE Datum=?;"

        cmdDayValue = New OleDbCommand(strSQL, con)
        cmdDayValue.Parameters.Add("?", OleDbType.Date).Value = dtBevor1
        binWert1 = cmdDayValue.ExecuteScalar

        If IsDBNull(binWert1) Then
            dblWert(0) = -9.9
        Else
            dblWert(0) = Math.Round(Convert.ToDouble(binWert1), 1)
        End If

        dtNach1 = dtDatum.AddDays(1)
        strSQL = "SELECT [" & Replace(strStation, "]", "") & "] FROM " & strTable & " WHERE Datum=?;"
        cmdDayValue.CommandText = strSQL
        cmdDayValue.Parameters(0).Value = dtNach1

        binWert2 = cmdDayValue.ExecuteScalar
        If IsDBNull(binWert2) Then
            dblWert(1) = -9.9
        Else
            dblWert(1) = Math.Round(Convert.ToDouble(binWert2), 1)
        End If
        cmdDayValue.Dispose()
        Return dblWert

    End Function
    ''' <summary>
    ''' A value equal to the border counts as below: with border 2.5, a value of 2.5 gives 0 and 2.6
    ''' gives 1.
    ''' </summary>
    Friend Function getVolumeClass(ByVal dblClassBorders As Double, ByVal dblVol As Double) As Short

        If dblVol <= dblClassBorders Then
            Return 0
        Else
            Return 1
        End If

    End Function
    ''' <summary>
    ''' Share of the part in the whole, rounded to three decimals. Callers pass only wholes greater
    ''' than zero.
    ''' </summary>
    Private Function getWF(ByRef dblUpperV As Double, ByRef dblLowerV As Double) As Double
        ' Algorithmus zur Berechnung des Wichtungsfaktors
        Dim dblWF1 As Double
        ' cascade factor = Anteil des Teilvolumens am übergeordneten Volumen
        dblWF1 = Math.Round(dblLowerV / dblUpperV, 3)
        Return dblWF1
    End Function


    ''' <summary>
    ''' Classes are steps of width 1/7: the first k with dblWF &lt;= (k + 1)/7 is returned, so 0.1
    ''' gives 0 and 0.375 gives 2. Values above 8/7 give -1.
    ''' </summary>
    Friend Function getWFK(ByVal dblWF As Double) As Short

        Dim dblWFV As Double = 0.14285714285714285
        Dim sI As Short = 0 ' Zählindex

        'Einordnung der Divisionswichtungsfaktoren
        Do
            If dblWF <= dblWFV * (sI + 1) Then
                Return sI
            End If
            sI += 1
        Loop Until sI > 7
        Return -1
    End Function
#End Region

#Region "Unbenutzte Proceduren"
    ''' <summary>
    ''' Reads days of 24 hourly values, sums them into eight 3-hour blocks and counts wet blocks per
    ''' weather-pattern class, level and half-year. Each wet 3-hour block counts on level 3, each
    ''' wet 6-hour pair on level 2, each wet 12-hour half on level 1, and the day on level 0. The
    ''' value returned per level is the summed day totals divided by that level's count, rounded to
    ''' one decimal.
    ''' </summary>
    Public Function calcVolumeClassBorder1(ByRef srInput As StreamReader, Optional ByVal bFlagWLSpec As Boolean = False) As Double(,,)
        'beinhaltet einen Test, der eine II, III und IV ausschließt. Und kein WL-Argument! - unter Vorbehalt veraltet !!!
        Dim dtMax, nDate As Date
        Dim Counter1, lngNYear, lngNMonth, NDay, Timei, lngWL, Exclude1, h As Integer
        Dim WerteC() As String
        Dim MainC2, dblHighCon As Double
        Dim batInputArray(23) As Double
        Dim storeRainSD() As Double
        Dim traklaz(7, 3, 1) As Double
        Dim bFlagGap, bCondition As Boolean
        Dim conWet As OleDbConnection
        Dim strBorders(7, 1) As Double
        Dim CountVerhalten(7, 3, 1) As Long
        ReDim storeRainSD(11)

        ' Einlesen des Titels
        Dim Input As String = srInput.ReadLine
        ' Einlesen der Titel der Spalten
        Input = srInput.ReadLine

        If bFlagWLSpec Then
            conWet = connectDB(strConstDBWL)
            dtMax = getWLMaxDate(conWet, "max")
        End If

        While srInput.Peek <> -1
            bFlagGap = False
            dblHighCon = 0
            WerteC = Split(srInput.ReadLine, ";")
            Counter1 = CInt(WerteC(0))
            lngNYear = CInt(Counter1 \ 10000)
            lngNMonth = CInt((Counter1 - lngNYear * 10000) \ 100)
            NDay = CInt(Counter1 - (lngNYear * 10000) - (lngNMonth * 100))
            nDate = DateSerial(lngNYear, lngNMonth, NDay)

            If lngNMonth < 10 And lngNMonth > 3 Then
                Exclude1 = 0
            Else
                Exclude1 = 1
            End If

            For Timei = 0 To 23
                MainC2 = CDbl(WerteC(2))
                If MainC2 >= 0 And srInput.Peek <> -1 Then
                    batInputArray(Timei) = Math.Round(MainC2, 1)
                    dblHighCon = dblHighCon + Math.Round(MainC2, 1)
                    WerteC = Split(srInput.ReadLine, ";")
                Else
                    bFlagGap = True
                    dblHighCon = 0
                    ' After a negative value, the remaining lines of that day are read past so
                    ' that the next pass starts at the following day, and the zeroed total keeps
                    ' the day out of every count.
                    For h = Timei To 23 : srInput.ReadLine() : Next h
                    Exit For
                End If
            Next Timei


            If dblHighCon > 0 Then
                If bFlagWLSpec Then
                    If nDate <= dtMax Then
                        lngWL = getWL(conWet, nDate, strConstTabWLRe)
                    Else
                        Exit While
                    End If
                Else
                    lngWL = 0
                End If

                If lngWL <> 999 Then
                    storeRainSD(0) = Math.Round(batInputArray(0) + batInputArray(1) + batInputArray(2), 1)
                    storeRainSD(1) = Math.Round(batInputArray(3) + batInputArray(4) + batInputArray(5), 1)
                    storeRainSD(2) = Math.Round(batInputArray(6) + batInputArray(7) + batInputArray(8), 1)
                    storeRainSD(3) = Math.Round(batInputArray(9) + batInputArray(10) + batInputArray(11), 1)
                    storeRainSD(4) = Math.Round(batInputArray(12) + batInputArray(13) + batInputArray(14), 1)
                    storeRainSD(5) = Math.Round(batInputArray(15) + batInputArray(16) + batInputArray(17), 1)
                    storeRainSD(6) = Math.Round(batInputArray(18) + batInputArray(19) + batInputArray(20), 1)
                    storeRainSD(7) = Math.Round(batInputArray(21) + batInputArray(22) + batInputArray(23), 1)

                    For h = 0 To 1
                        bCondition = False
                        If storeRainSD(h * 4) > 0 Or storeRainSD(h * 4 + 1) > 0 Then
                            If storeRainSD(h * 4) > 0 Then
                                CountVerhalten(lngWL, 3, Exclude1) += 1
                            End If
                            If storeRainSD(h * 4 + 1) > 0 Then
                                CountVerhalten(lngWL, 3, Exclude1) += 1
                            End If
                            CountVerhalten(lngWL, 2, Exclude1) += 1
                            bCondition = True
                        End If
                        If storeRainSD(h * 4 + 2) > 0 Or storeRainSD(h * 4 + 3) > 0 Then
                            If storeRainSD(h * 4 + 2) > 0 Then
                                CountVerhalten(lngWL, 3, Exclude1) += 1
                            End If
                            If storeRainSD(h * 4 + 3) > 0 Then
                                CountVerhalten(lngWL, 3, Exclude1) += 1
                            End If
                            CountVerhalten(lngWL, 2, Exclude1) += 1
                            bCondition = True
                        End If
                        If bCondition Then
                            CountVerhalten(lngWL, 1, Exclude1) += 1
                        End If
                    Next h

                    ' Laden des Tageswertes in strBorders
                    CountVerhalten(lngWL, 0, Exclude1) += 1
                    strBorders(lngWL, Exclude1) += Math.Round(dblHighCon, 1)

                End If
            End If
        End While

        If bFlagWLSpec Then
            conWet.Close()
        End If

        For lngWL = 0 To 7
            For h = 0 To 3
                traklaz(lngWL, h, 0) = Math.Round(strBorders(lngWL, 0) / CountVerhalten(lngWL, h, 0), 1)
                traklaz(lngWL, h, 1) = Math.Round(strBorders(lngWL, 1) / CountVerhalten(lngWL, h, 1), 1)
            Next h
        Next lngWL

        calcVolumeClassBorder1 = traklaz

    End Function
#End Region

End Module

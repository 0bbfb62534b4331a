Module Weibullator
    Public dblTestVar() As Double = {0.1}   'Testwerte für Weibull

    ''' <summary>
    ''' Rows 0 to 4 of each two-dimensional array hold the value, VK, WL, PK and JZ as set in
    ''' storeWF. The index fields hold the last used column, -1 while empty.
    ''' </summary>
    Public Structure structSample
        'Messdaten aller Blitze, die mit einer Mindeststrominstensität kontaktiert und mindestens
        'die EASY-Filterung durchlaufen haben
        Dim varWF1KE1 As Double(,)    'Blitze mit CG-Erstschlag aus Wolke-Erde-Entladung
        Dim varWF2KE1 As Double()     'Start-Erstschläge aller in varWFKE1 aufgenommenen Blitzen
        Dim varWFKE1DIV4 As Double(,) 'CG-Erstschlagsmessdaten dividiert durch 4
        Dim varWFKE1DIV5 As Double(,) 'CG-Erstschlagsmessdaten dividiert durch 5
        Dim varWFKE1DIV6 As Double(,) 'CG-Erstschlagsmessdaten dividiert durch 6
        Dim varWFKE2 As Double(,)     'Einzelerstschläge einer Wolke-Erde-Entladung
        Dim varWFKE3 As Double(,)     'Einzelerstschläge einer Erd-Wolke-Entladung
        Dim varWFKE4 As Double(,)     'Folgerückschläge einer Wolke-Erde-Entladung
        Dim WF1 As Integer            'Index für varWF1KE1 und varWF2KE1
        Dim WF1DIV4 As Integer        'Index für ClassSubsStack1DIV4
        Dim WF1DIV5 As Integer        'Index für ClassSubsStack1DIV5
        Dim WF1DIV6 As Integer        'Index für ClassSubsStack1DIV6
        Dim WF2 As Integer            'Index für varWFKE2
        Dim WF3 As Integer            'Index für varWFKE3
        Dim WF4 As Integer            'Index für varWFKE4
    End Structure


    ''' <summary>
    ''' Each array starts with one zero column and each counter at -1. The first storeWF call raises
    ''' the counter to 0 and overwrites that column. An array that never receives a value keeps the
    ''' zero column, which the append routines skip because its value is 0.
    ''' </summary>
    Friend Sub initSampleStruct(ByRef Sample As structSample)
        ReDim Sample.varWF1KE1(4, 0)
        ReDim Sample.varWF2KE1(0)
        ReDim Sample.varWFKE1DIV4(4, 0)
        ReDim Sample.varWFKE1DIV5(4, 0)
        ReDim Sample.varWFKE1DIV6(4, 0)
        ReDim Sample.varWFKE2(4, 0)
        ReDim Sample.varWFKE3(4, 0)
        ReDim Sample.varWFKE4(4, 0)
        Sample.WF1 = -1
        Sample.WF1DIV4 = -1
        Sample.WF1DIV5 = -1
        Sample.WF1DIV6 = -1
        Sample.WF2 = -1
        Sample.WF3 = -1
        Sample.WF4 = -1
    End Sub


    ''' <summary>
    ''' dblShape and dblScale are ByVal here but ByRef in WeibullML, so the values written after the
    ''' samples are the estimates, not the inputs.
    ''' </summary>
    Public Sub WeibullTest(ByVal dblShape As Double, ByVal dblScale As Double, _
            ByVal bRnd As Boolean, Optional ByVal intAnzahl As Integer = 1000)
        'Stellt zu vorgegebenen Weibullparametern eine Zeitreihe zusammen, die
        'den vorgegebenen Verteilungsparametern bekommt
        Dim FS As IO.FileStream = New IO.FileStream(Application.StartupPath & "\Weibull.txt", IO.FileMode.Create)
        Dim intI As Integer
        Dim objStreamWriter As New IO.StreamWriter(FS)
        Dim dblProb() As Double, dblCrit As Double
        Dim WFTest() As Double
        Dim arrTestVar() As String
        Dim FSTest As IO.FileStream, objStreamReader As IO.StreamReader
        Dim exError As IO.FileNotFoundException

        intI = 0
        If bRnd Then
            ReDim WFTest(intAnzahl - 1)
            Randomize()
            ' dblCrit is the Weibull distribution function at 0.999, and probabilities are drawn
            ' from [0, dblCrit), so the inverse function below keeps every sample under 0.999.
            ' Example: shape 1 and scale 1 give dblCrit = 1 - e^-0.999, about 0.632.
            dblCrit = 1 - Math.Exp(-Math.Pow((0.999 / dblScale), dblShape))
            ReDim dblProb(intAnzahl - 1)
            For intI = 0 To intAnzahl - 1
                dblProb(intI) = dblCrit * Rnd()
                WFTest(intI) = Math.Round((dblScale * Math.Pow(-Math.Log(1 - dblProb(intI)), (1 / dblShape))), 3)
                objStreamWriter.WriteLine(WFTest(intI) & ";" & Math.Round(dblProb(intI), 3))
            Next
        Else
            Try
                FSTest = New IO.FileStream(Application.StartupPath & "\Weibull_Testwerte.txt", IO.FileMode.Open)
                objStreamReader = New IO.StreamReader(FSTest)
                arrTestVar = Split(objStreamReader.ReadLine, ";")
                ' intAnzahl becomes the field count minus one, so the text after the last ';' is
                ' not read; a line ending in ';' yields all its values.
                intAnzahl = arrTestVar.GetUpperBound(0)
                ReDim WFTest(intAnzahl - 1)
                For intI = 0 To intAnzahl - 1
                    WFTest(intI) = Double.Parse(arrTestVar(intI))
                    objStreamWriter.WriteLine(WFTest(intI))
                Next
                objStreamReader.Close()
                FSTest.Close()
            Catch exError
                MessageBox.Show("Die Inputdatei 'Weibull_Testwerte.txt' ist nicht im Mutterverzeichnis der Anwendung aufzufinden!", _
                    "Datei nicht gefunden", MessageBoxButtons.OK, MessageBoxIcon.Error)
                objStreamWriter.Close()
                FS.Close()
                Exit Sub
            Catch
                ' Lese- oder Formatfehler: beide Dateien freigeben und den Fehler weiterreichen
                If Not FSTest Is Nothing Then FSTest.Close()
                objStreamWriter.Close()
                FS.Close()
                Throw
            End Try
        End If


        ' A blank line separates the samples from the estimates in Weibull.txt.
        objStreamWriter.WriteLine()
        If WeibullML(WFTest, dblShape, dblScale) Then
            objStreamWriter.WriteLine(dblShape)
            objStreamWriter.WriteLine(dblScale)
        Else
            objStreamWriter.WriteLine("nicht konvergiert")
        End If

        objStreamWriter.Close()
        FS.Close()

        Call Shell("notepad.exe " & Application.StartupPath & "\weibull.txt", AppWinStyle.NormalFocus, False)

    End Sub


    ''' <summary>
    ''' Each entry takes one column: row 0 holds the value, rows 1 to 4 hold VK, WL, PK and JZ. KE
    ''' selects the array and is not stored, and KE outside 0 to 3 stores nothing. For KE = 0, DIV
    ''' 4, 5 or 6 selects a DIV array, while any other DIV, including the default 3, goes to
    ''' varWF1KE1.
    ''' </summary>
    Public Sub storeWF(ByRef Sample As structSample, _
                       ByRef dblWF As Double, ByRef VK As Short, ByRef WL As Short, _
                       ByRef PK As Short, ByRef KE As Short, ByRef JZ As Short, _
                       Optional ByRef dblWF2 As Double = 0, _
                       Optional ByVal DIV As Short = 3)
        '-------------------------------------------------------------------------------
        'Speichert einen Messwert (dblWF) in die Stichproben
        '-------------------------------------------------------------------------------

        Select Case KE
            Case 0 'Fuer die Wolke-Erde Erstentladung
                Select Case DIV
                    Case 4
                        Sample.WF1DIV4 = Sample.WF1DIV4 + 1
                        ' ReDim Preserve can only grow the last dimension, which is why the entry
                        ' index is the second one.
                        ReDim Preserve Sample.varWFKE1DIV4(4, Sample.WF1DIV4)
                        Sample.varWFKE1DIV4(0, Sample.WF1DIV4) = dblWF
                        Sample.varWFKE1DIV4(1, Sample.WF1DIV4) = VK
                        Sample.varWFKE1DIV4(2, Sample.WF1DIV4) = WL
                        Sample.varWFKE1DIV4(3, Sample.WF1DIV4) = PK
                        Sample.varWFKE1DIV4(4, Sample.WF1DIV4) = JZ
                    Case 5
                        Sample.WF1DIV5 = Sample.WF1DIV5 + 1
                        ReDim Preserve Sample.varWFKE1DIV5(4, Sample.WF1DIV5)
                        Sample.varWFKE1DIV5(0, Sample.WF1DIV5) = dblWF
                        Sample.varWFKE1DIV5(1, Sample.WF1DIV5) = VK
                        Sample.varWFKE1DIV5(2, Sample.WF1DIV5) = WL
                        Sample.varWFKE1DIV5(3, Sample.WF1DIV5) = PK
                        Sample.varWFKE1DIV5(4, Sample.WF1DIV5) = JZ
                    Case 6
                        Sample.WF1DIV6 = Sample.WF1DIV6 + 1
                        ReDim Preserve Sample.varWFKE1DIV6(4, Sample.WF1DIV6)
                        Sample.varWFKE1DIV6(0, Sample.WF1DIV6) = dblWF
                        Sample.varWFKE1DIV6(1, Sample.WF1DIV6) = VK
                        Sample.varWFKE1DIV6(2, Sample.WF1DIV6) = WL
                        Sample.varWFKE1DIV6(3, Sample.WF1DIV6) = PK
                        Sample.varWFKE1DIV6(4, Sample.WF1DIV6) = JZ
                    Case Else
                        Sample.WF1 = Sample.WF1 + 1
                        ReDim Preserve Sample.varWF1KE1(4, Sample.WF1)
                        ' varWF2KE1 grows with the same counter, so dblWF2 stays at the same index
                        ' as its entry in varWF1KE1; appendWFBF3 relies on this pairing.
                        ReDim Preserve Sample.varWF2KE1(Sample.WF1)
                        Sample.varWF1KE1(0, Sample.WF1) = dblWF
                        Sample.varWF1KE1(1, Sample.WF1) = VK
                        Sample.varWF1KE1(2, Sample.WF1) = WL
                        Sample.varWF1KE1(3, Sample.WF1) = PK
                        Sample.varWF1KE1(4, Sample.WF1) = JZ
                        Sample.varWF2KE1(Sample.WF1) = dblWF2
                End Select
            Case 1 '1=Folge-Entladung der Wolke-Erde-Entladung
                Sample.WF2 = Sample.WF2 + 1
                ReDim Preserve Sample.varWFKE2(4, Sample.WF2)
                Sample.varWFKE2(0, Sample.WF2) = dblWF
                Sample.varWFKE2(1, Sample.WF2) = VK
                Sample.varWFKE2(2, Sample.WF2) = WL
                Sample.varWFKE2(3, Sample.WF2) = PK
                Sample.varWFKE2(4, Sample.WF2) = JZ
            Case 2 '2=Erde-Wolke-Entladung
                Sample.WF3 = Sample.WF3 + 1
                ReDim Preserve Sample.varWFKE3(4, Sample.WF3)
                Sample.varWFKE3(0, Sample.WF3) = dblWF
                Sample.varWFKE3(1, Sample.WF3) = VK
                Sample.varWFKE3(2, Sample.WF3) = WL
                Sample.varWFKE3(3, Sample.WF3) = PK
                Sample.varWFKE3(4, Sample.WF3) = JZ
            Case 3 '3=Wolke-Erde-Entlandung: Folgerückschlag
                Sample.WF4 = Sample.WF4 + 1
                ReDim Preserve Sample.varWFKE4(4, Sample.WF4)
                Sample.varWFKE4(0, Sample.WF4) = dblWF
                Sample.varWFKE4(1, Sample.WF4) = VK
                Sample.varWFKE4(2, Sample.WF4) = WL
                Sample.varWFKE4(3, Sample.WF4) = PK
                Sample.varWFKE4(4, Sample.WF4) = JZ
        End Select
    End Sub

    ''' <summary>
    ''' Erstellt eine Zeitreihe aller Stichproben mit Weibullberechnung
    ''' </summary>
    ''' <param name="Sample">Die zu analysierende Stichprobe</param>
    ''' <returns>Schätzwerte für die Stichproben</returns>
    Public Function analyseWFSample(ByRef Calibration As Kalibrator.structCalib, _
                                    ByRef Sample As structSample, _
                                    ByVal bWLSpec As Boolean) As Double(,)
        Dim dblResult(1) As Double  'wird in calcWeibull zurückgegeben
        Dim dblWF1() As Double = Nothing
        Dim dblWF2() As Double = Nothing
        Dim FS As IO.FileStream
        Dim intNWF As Integer = 0, msWFBF2 As IO.MemoryStream, msWFBF3 As IO.MemoryStream
        Dim sbWFBF2 As New System.Text.StringBuilder, sbWFBF3 As New System.Text.StringBuilder
        Dim objStreamReaderWFBF2 As IO.StreamReader, objStreamReaderWFBF3 As IO.StreamReader
        Dim arrData() As String, strTemp As String
        Dim objStreamWriter As IO.StreamWriter
        Dim intWLMax As Integer
        Dim intVK As Integer, intPK As Integer, intJZ As Integer, intWL As Integer
        Dim dblWeib(,) As Double
        Dim objWF2Result(,) As Double
        Dim intI As Integer
        Dim i As Integer, j As Integer, k As Integer

        'Aufbereitung der Bestimmungsstichproben------------------------------------------
        'Aus der strukturierten Stichprobe werden Bestimmungs- und Anpassungsstichprobe extrahiert.
        'und in Dateien geschrieben

        'schreibt die Werte der Bestimmungsstichprobe in ein MemoryStream und in Dateien
        If bWLSpec Then
            intWLMax = 7
        Else
            intWLMax = 0
        End If
        appendWFBF3(sbWFBF3, Sample, intWLMax)  'Bestimmungsstichprobe 1 aufbereiten
        appendWFBF2(sbWFBF2, Sample.varWFKE2, intWLMax) 'Bestimmungsstichprobe 2 aufbereiten
        appendWFBF2(sbWFBF2, Sample.varWFKE3, intWLMax) '  "
        appendWFBF2(sbWFBF2, Sample.varWFKE4, intWLMax) '  "

        'Schreibt die Werte der Bestimmungsstichprobe 1 in ein MemoryStream
        msWFBF2 = New IO.MemoryStream
        msWFBF3 = New IO.MemoryStream
        'ins Memory:
        objStreamWriter = New IO.StreamWriter(msWFBF2)
        ' The same string goes once into memory for the analysis and once into the log file.
        objStreamWriter.Write(sbWFBF2.ToString)
        objStreamWriter.Flush()

        'in die Datei
        FS = New IO.FileStream(getDirectory(strConstPathLogs) & "WF_Stichprobe_BF2.txt", IO.FileMode.Create)
        objStreamWriter = New IO.StreamWriter(FS)
        objStreamWriter.Write(sbWFBF2.ToString)
        objStreamWriter.Flush()
        objStreamWriter.Close()

        objStreamWriter = New IO.StreamWriter(msWFBF3)
        objStreamWriter.Write(sbWFBF3.ToString)
        objStreamWriter.Flush()

        'in die Datei
        FS = New IO.FileStream(getDirectory(strConstPathLogs) & "WF_Stichprobe_BF3.txt", IO.FileMode.Create)
        objStreamWriter = New IO.StreamWriter(FS)
        objStreamWriter.Write(sbWFBF3.ToString)
        objStreamWriter.Flush()

        objStreamWriter.Close()
        FS.Close()

        'Analyse-------------------------------------------------------------------------

        msWFBF2.Position = 0
        ' Writing left both streams at their end, so they are rewound before reading.
        msWFBF3.Position = 0

        ' Sample is passed ByRef, so the caller's structure is cleared here; from this point on
        ' only the two memory streams carry the data.
        Sample = Nothing

        objStreamReaderWFBF2 = New IO.StreamReader(msWFBF2)
        objStreamReaderWFBF3 = New IO.StreamReader(msWFBF3)

        'Die 3er-Erstwe werden als erstes in WF1 behandelt. Es kann also nicht anders passieren,
        'dass die Ergebnisse dieser Behandlung eingefroren werden, wenn die IC festgesetzt sind.
        'Die 3er-Folgewartezeiten sind dann die ersten Werte, die gesplittet werden.
        'Zunächst WF3 einlesen und stichprobe erstellen, dann WF2 spliten und analysieren, anschließend
        'Erste/Folgewartezeiten einlesen, spliten, analysieren

        ReDim dblWeib(224 * (intWLMax + 1) - 1, 1)

        ' dblWeib above gets 14 rows per loop combination: the pooled first strokes, seven charge
        ' classes, the DIV4, DIV5 and DIV6 lines, and three rows for the BF2 samples. 2 * 2 * 4 =
        ' 16 combinations per intWL value give 224 rows, so intWLMax = 7 gives 1792 rows and
        ' intWLMax = 0 gives 224.
        For intJZ = 0 To 1
            For intVK = 0 To 1
                For intWL = 0 To intWLMax
                    For intPK = 0 To 3
                        ' The reads in this loop must follow the line layout written by
                        ' appendWFBF3: value line, partner line, then the DIV4, DIV5 and DIV6
                        ' lines. After those come one blank line per intPK and one more per intWL.
                        ' One read too many or too few shifts every later group into the wrong
                        ' rows.
                        dblResult = calcWeibull(objStreamReaderWFBF3, dblWF1)
                        dblWeib(intNWF, 0) = dblResult(0)
                        dblWeib(intNWF, 1) = dblResult(1)
                        intNWF = intNWF + 1
                        strTemp = objStreamReaderWFBF3.ReadLine  'die Zeitwerte
                        ' calcWeibull leaves a single 0 in dblWF1 for an empty line, so a group
                        ' without first-stroke values gets -9.9 in all seven class rows.
                        If dblWF1(0) > 0 Then
                            ' calcWF1ClassNumber must run before calcWeibullWF2. It stores the
                            ' class count in Calibration and rewrites dblWF1 in place into class
                            ' numbers, which calcWeibullWF2 then matches against.
                            Calibration.intWF1KN(intVK, intWL, intPK, intJZ) = calcWF1ClassNumber(dblWF1)
                            'die Zeitwerte einlesen
                            ReDim dblWF2(dblWF1.GetUpperBound(0))
                            ' The partner line is filled under the same condition as the value
                            ' line, so it has as many fields as dblWF1, and dblWF2 holds each
                            ' partner at the same index.
                            arrData = Split(strTemp, ";")
                            For k = 0 To arrData.GetUpperBound(0)
                                dblWF2(k) = Double.Parse(arrData(k))
                            Next
                            objWF2Result = calcWeibullWF2(Calibration, dblWF1, dblWF2, intVK, intWL, intPK, intJZ)
                            For i = 0 To 6
                                dblWeib(intNWF, 0) = objWF2Result(i, 0)
                                dblWeib(intNWF, 1) = objWF2Result(i, 1)
                                intNWF = intNWF + 1
                            Next i
                            objWF2Result = Nothing
                        Else
                            For j = 0 To 6
                                dblWeib(intNWF, 0) = -9.9
                                dblWeib(intNWF, 1) = -9.9
                                intNWF = intNWF + 1
                            Next j
                        End If

                        '''Für Einzelerstschläge
                        dblResult = calcWeibull(objStreamReaderWFBF3)
                        dblWeib(intNWF, 0) = dblResult(0)
                        dblWeib(intNWF, 1) = dblResult(1)
                        intNWF = intNWF + 1

                        '''für Folgerückschläge
                        dblResult = calcWeibull(objStreamReaderWFBF3)
                        dblWeib(intNWF, 0) = dblResult(0)
                        dblWeib(intNWF, 1) = dblResult(1)
                        intNWF = intNWF + 1

                        'Für Folgewartezeiten
                        dblResult = calcWeibull(objStreamReaderWFBF3)
                        dblWeib(intNWF, 0) = dblResult(0)
                        dblWeib(intNWF, 1) = dblResult(1)
                        ' Skips the three rows that the BF2 loop below fills.
                        intNWF = intNWF + 4

                        strTemp = objStreamReaderWFBF3.ReadLine()  'die leere Zeile überspringen
                    Next
                    strTemp = objStreamReaderWFBF3.ReadLine()  'die leere Zeile überspringen
                Next
            Next
        Next

        objStreamReaderWFBF3.Close()
        msWFBF3.Close()

        ' intI 1 to 3 follows the three appendWFBF2 calls for varWFKE2, varWFKE3 and varWFKE4.
        For intI = 1 To 3
            For intJZ = 0 To 1
                For intVK = 0 To 1
                    For intWL = 0 To intWLMax
                        For intPK = 0 To 3
                            ' Rows 11 to 13 of each 14-row block are the three slots skipped by
                            ' intNWF + 4 above. The block number follows the order of the first
                            ' loop. Example with intWLMax = 0: intJZ = 0, intVK = 1, intWL = 0,
                            ' intPK = 2 and intI = 1 give (2 + 4) * 14 + 11 = 95.
                            intNWF = ((intPK + (intWL * 4)) + (intVK * (intWLMax * 4 + 4)) + (intJZ * 2 * (intWLMax * 4 + 4))) * 14 + intI + 10 'wegen der DUMP-Werte 10
                            dblResult = calcWeibull(objStreamReaderWFBF2)
                            dblWeib(intNWF, 0) = dblResult(0)
                            dblWeib(intNWF, 1) = dblResult(1)
                        Next
                        strTemp = objStreamReaderWFBF2.ReadLine()  'die leere Zeile überspringen
                    Next
                Next
            Next
            ' Skips the extra blank line that ends each appendWFBF2 call.
            strTemp = objStreamReaderWFBF2.ReadLine()  'die leere Zeile überspringen
        Next

        objStreamReaderWFBF2.Close()
        msWFBF2.Close()

        Return dblWeib
    End Function


    ''' <summary>
    ''' Bereitet eine Bestimmungsstichprobe 1 auf.
    ''' </summary>
    ''' <param name="objStringBuilderWF1">Der StringBuilder, der die Werte enthalten soll</param>
    ''' <param name="Sample">Die Stichprobe</param>
    ''' <param name="WLMax">Festzusetzender Wert für die Wellenlänge</param>
    Sub appendWFBF3(ByRef objStringBuilderWF1 As Text.StringBuilder, _
                    ByRef Sample As structSample, _
                    ByRef WLMax As Integer)
        'Die wv3er nicht getrennt von den Einzelerstschlagswartezeiten betrachten, da sie sich nicht unterscheiden.
        'Ansonsten vgl. appendWFBF2

        Dim WL As Integer, PK As Integer, VK As Integer, JZ As Integer
        Dim strTemp As System.Text.StringBuilder
        Dim intI As Integer, intJ As Integer, intK As Integer

        ' Writes five lines per combination: the varWF1KE1 values, the varWF2KE1 values of the
        ' same entries in the same order, then the DIV4, DIV5 and DIV6 values, followed by a blank
        ' line. Each value of WL ends with one more blank line.
        For JZ = 0 To 1
            For VK = 0 To 1
                For WL = 0 To WLMax
                    For PK = 0 To 3
                        strTemp = New Text.StringBuilder
                        For intI = 0 To Sample.varWF1KE1.GetUpperBound(1)
                            ' The test on row 0 also skips the zero placeholder column left by
                            ' initSampleStruct.
                            If Sample.varWF1KE1(4, intI) = JZ _
                            AndAlso Sample.varWF1KE1(1, intI) = VK _
                            AndAlso Sample.varWF1KE1(2, intI) = WL _
                            AndAlso Sample.varWF1KE1(3, intI) = PK _
                            AndAlso Sample.varWF1KE1(0, intI) <> 0 Then
                                objStringBuilderWF1.Append(CStr(Sample.varWF1KE1(0, intI)) & ";")
                                strTemp.Append(CStr(Sample.varWF2KE1(intI)) & ";")
                            End If
                        Next
                        If objStringBuilderWF1.Length > 0 Then objStringBuilderWF1.Remove(objStringBuilderWF1.Length - 1, 1)
                        objStringBuilderWF1.Append(vbNewLine)
                        If strTemp.Length > 0 Then strTemp.Remove(strTemp.Length - 1, 1)
                        strTemp.Append(vbNewLine)
                        objStringBuilderWF1.Append(strTemp.ToString)
                        strTemp = Nothing

                        strTemp = New Text.StringBuilder
                        For intI = 0 To Sample.varWFKE1DIV4.GetUpperBound(1)
                            If Sample.varWFKE1DIV4(4, intI) = JZ _
                            AndAlso Sample.varWFKE1DIV4(1, intI) = VK _
                            AndAlso Sample.varWFKE1DIV4(2, intI) = WL _
                            AndAlso Sample.varWFKE1DIV4(3, intI) = PK _
                            AndAlso Sample.varWFKE1DIV4(0, intI) <> 0 Then
                                strTemp.Append(CStr(Sample.varWFKE1DIV4(0, intI)) & ";")
                            End If
                        Next
                        If strTemp.Length > 0 Then strTemp.Remove(strTemp.Length - 1, 1)
                        strTemp.Append(vbNewLine)
                        objStringBuilderWF1.Append(strTemp.ToString)
                        strTemp = Nothing

                        strTemp = New Text.StringBuilder
                        For intJ = 0 To Sample.varWFKE1DIV5.GetUpperBound(1)
                            If Sample.varWFKE1DIV5(4, intJ) = JZ _
                            AndAlso Sample.varWFKE1DIV5(1, intJ) = VK _
                            AndAlso Sample.varWFKE1DIV5(2, intJ) = WL _
                            AndAlso Sample.varWFKE1DIV5(3, intJ) = PK _
                            AndAlso Sample.varWFKE1DIV5(0, intJ) <> 0 Then
                                strTemp.Append(CStr(Sample.varWFKE1DIV5(0, intJ)) & ";")
                            End If
                        Next
                        If strTemp.Length > 0 Then strTemp.Remove(strTemp.Length - 1, 1)
                        strTemp.Append(vbNewLine)
                        objStringBuilderWF1.Append(strTemp.ToString)
                        strTemp = Nothing

                        strTemp = New Text.StringBuilder
                        For intK = 0 To Sample.varWFKE1DIV6.GetUpperBound(1)
                            If Sample.varWFKE1DIV6(4, intK) = JZ _
                            AndAlso Sample.varWFKE1DIV6(1, intK) = VK _
                            AndAlso Sample.varWFKE1DIV6(2, intK) = WL _
                            AndAlso Sample.varWFKE1DIV6(3, intK) = PK _
                            AndAlso Sample.varWFKE1DIV6(0, intK) <> 0 Then
                                strTemp.Append(CStr(Sample.varWFKE1DIV6(0, intK)) & ";")
                            End If
                        Next
                        If strTemp.Length > 0 Then strTemp.Remove(strTemp.Length - 1, 1)
                        strTemp.Append(vbNewLine)
                        objStringBuilderWF1.Append(strTemp.ToString)
                        strTemp = Nothing

                        objStringBuilderWF1.Append(vbNewLine)
                    Next
                    objStringBuilderWF1.Append(vbNewLine)
                Next
            Next
        Next
    End Sub


    ''' <summary>
    ''' Bereitet eine Bestimmungsstichprobe 2 auf.
    ''' </summary>
    ''' <param name="objStringBuilder">Der StringBuilder, der die Werte enthalten soll</param>
    ''' <param name="varWF">Die Stichprobe</param>
    ''' <param name="WLMax">Festzusetzender Wert für die Wellenlänge</param>
    Sub appendWFBF2(ByRef objStringBuilder As Text.StringBuilder, _
                    ByRef varWF(,) As Double, _
                    ByRef WLMax As Integer)
        'Die Daten der immer festgesetzten Kategorien werden aggregiert. Die Werte, die von den Kategorien
        'abhängen, werden stets dargestellt. Insgesamt sind also 112 Werte in einer linearen Reihe zusammengefasst
        'Für jeden dieser Werte können die Parameter geschätzt werden.

        'Legende der Kategorien: (siehe auch Zeitreihenbeschreibung)
        'VK: "Vorentladung "des Blitzes: 1. Wolke->Erde, 2.Erde->Wolke (Einzelentladung)
        'JZ: Art der Entladung: 1. Erstschlag, 2.Einzelrückschlag der MWE, 3. Einzelrückschlag der WEE, 4. Folgerückschläge

        'Hier werden die Zeitreihen nur für 1. Wolke->Erde und 2. Erde->Wolke zusammengestellt.
        'Abgespeichert werden: 5 ([JZ]) Reihen à 32 ([VK]+[WL]+[PK]) Werte

        Dim WL As Integer, PK As Integer, VK As Integer, JZ As Integer
        Dim intI As Integer

        ' For each combination of row 4, row 1 and row 2 values this writes four lines, one per
        ' row 3 value 0 to 3, then a blank line. The whole call ends with one more blank line, and
        ' analyseWFSample reads three such blocks in call order.
        For JZ = 0 To 1
            For VK = 0 To 1
                For WL = 0 To WLMax
                    For PK = 0 To 3
                        For intI = 0 To varWF.GetUpperBound(1)
                            If varWF(4, intI) = JZ _
                            AndAlso varWF(1, intI) = VK _
                            AndAlso varWF(2, intI) = WL _
                            AndAlso varWF(3, intI) = PK _
                            AndAlso varWF(0, intI) <> 0 Then
                                objStringBuilder.Append(CStr(varWF(0, intI)) & ";")
                            End If
                        Next
                        If objStringBuilder.Length > 0 Then objStringBuilder.Remove(objStringBuilder.Length - 1, 1)
                        objStringBuilder.Append(vbNewLine)
                    Next
                    objStringBuilder.Append(vbNewLine)
                Next
            Next
        Next
        objStringBuilder.Append(vbNewLine)
    End Sub

    ''' <summary>
    ''' Reads exactly one line from srInput and fits it, returning shape in element 0 and scale in
    ''' element 1. dblWF is replaced with the parsed values rounded to three decimals, or with a
    ''' single 0 for an empty line, which callers test as the empty marker.
    ''' </summary>
    Private Function calcWeibull(ByRef srInput As IO.StreamReader, _
                                 Optional ByRef dblWF() As Double = Nothing) As Double()
        'Berechnet die Parameter und gibt bei Konvergenz dblShape und dblScale zurück, falls nicht konvergiert wurde, 
        'gibt die Funktion zwei -9.9 zurück

        Dim dblShape As Double = 0, dblScale As Double = 0, dblResult(1) As Double, strTemp As String
        Dim arrTemp() As String, i As Integer

        strTemp = srInput.ReadLine()
        If strTemp.Length > 0 Then
            arrTemp = Split(strTemp, ";")
            ReDim dblWF(arrTemp.GetUpperBound(0))
            For i = 0 To arrTemp.GetUpperBound(0)
                dblWF(i) = Math.Round(Double.Parse(arrTemp(i)), 3)
            Next

            If WeibullML(dblWF, dblShape, dblScale) Then
                dblResult(0) = dblShape
                dblResult(1) = dblScale
            Else
                dblResult(0) = -9.9
                dblResult(1) = -9.9
            End If
        Else
            dblResult(0) = -9.9
            dblResult(1) = -9.9
            ReDim dblWF(0)
            dblWF(0) = 0
        End If
        Return dblResult
    End Function

    Private Function calcWeibullWF2(ByRef Calibration As Kalibrator.structCalib, _
                                    ByRef dblWF1() As Double, ByRef dblWF2() As Double, _
                                    ByRef VK As Integer, ByRef WL As Integer, _
                                    ByRef PK As Integer, ByRef JZ As Integer) As Double(,)
        'Teilt eine Wartezeitreihe von Erstschlägen, die unterschieden sind nach der
        'Klasse der dazugehörigen Ladungsmenge von varWF2KE1 in Klassen, so dass
        'eine Zeitreihe von Erstschlagswartezeiten für Erstschläge einer Ladungsmengenklasse
        'entsteht. Die Anzahl der Klassen ist lngKmax.
        'Berechnet als für jede der Klassen die Weibullparameter

        Dim lngI As Integer, intKMax As Integer, objResult(,) As Double, dblShape As Double, dblScale As Double
        Dim intKPos As Integer 'KPos gibt die Klassennummer an, in die der Wert für das neue Wolke-Erde-Signal eingeordnet wird.
        Dim intK As Short
        Dim i As Integer, j As Integer, w As Integer
        Dim dblSeries() As Double = Nothing 'Zeitreihe einer Ladungsmengenklasse

        ' intKMax is the highest index, not a count.
        intKMax = dblWF1.GetUpperBound(0)

        ' Always seven rows. Rows for classes beyond the class count stay 0, 0, while an empty
        ' class within the count gets -9.9.
        ReDim objResult(6, 1)

        ' With one class, dblWF1 still holds the raw value. It goes into the first sevenths bin w
        ' with value <= (w + 1) / 7, and the value is then set to 1 so the class loop below picks
        ' it up. Example: 0.3 lies above 2/7 and at most 3/7, so intKPos = 2.
        If Calibration.intWF1KN(VK, WL, PK, JZ) = 1 Then
            For lngI = 0 To intKMax
                For w = 0 To 6
                    If dblWF1(lngI) <= (w + 1) / 7 Then
                        dblWF1(lngI) = 1
                        intKPos = w
                        Exit For
                    End If
                Next
            Next
        End If

        For i = 0 To Calibration.intWF1KN(VK, WL, PK, JZ) - 1
            j = 0
            For lngI = 0 To intKMax
                If dblWF1(lngI) = i + 1 Then
                    'die Zeitreihe aufbauen
                    ReDim Preserve dblSeries(j)
                    dblSeries(j) = dblWF2(lngI)
                    j = j + 1
                    ''''aktualisieren der Routine für die Kombination zwischen einzelnen Gittern'''
                    'statt nur die Daten an den Wolke-Erde-Gitterstellen erhält nun die Gesamtgitterfläche
                    'den 4kA aus der Wolke-Wolke-Wahrscheinlichkeitsverteilung aus Risø  (Wolke-Erde: JZ=6)
                    'Die Einzelstichprobe bleibt davon unberührt.
                    If Calibration.intWF1KN(VK, WL, PK, JZ) > 1 Then intKPos = i
                    ' Level 6 counts every value of the group, and lngNWFKXXX at level 0 counts it
                    ' under intKPos: the sevenths bin for a single class, the class index
                    ' otherwise. Counters are only added to here, so repeated calls accumulate
                    ' into Calibration.
                    Calibration.lngNWF(VK, WL, PK, 6, JZ) = Calibration.lngNWF(VK, WL, PK, 6, JZ) + 1
                    Calibration.lngNWFKXXX(intKPos, VK, WL, PK, 0, JZ) = Calibration.lngNWFKXXX(intKPos, VK, WL, PK, 0, JZ) + 1
                    ''''aktualisieren der Routine für die Kombination zwischen einzelnen Gittern'''
                    intK = getWFK(dblWF2(lngI))
                    ' Level i + 7 counts the values per class, and level i + 1 of lngNWFKXXX
                    ' counts them under the bin getWFK returns for the partner value.
                    Calibration.lngNWF(VK, WL, PK, i + 7, JZ) = Calibration.lngNWF(VK, WL, PK, i + 7, JZ) + 1
                    Calibration.lngNWFKXXX(intK, VK, WL, PK, i + 1, JZ) = Calibration.lngNWFKXXX(intK, VK, WL, PK, i + 1, JZ) + 1
                End If
            Next lngI
            ' dblSeries is Nothing when no value fell into class i; it is reset after each class
            ' so that series do not mix.
            If Not dblSeries Is Nothing Then
                'Die ML-Schätzung der Parameter der Weibullverteilung
                If WeibullML(dblSeries, dblShape, dblScale) Then
                    objResult(i, 0) = dblShape
                    objResult(i, 1) = dblScale
                Else
                    objResult(i, 0) = -9.9
                    objResult(i, 1) = -9.9
                End If
            Else
                objResult(i, 0) = -9.9
                objResult(i, 1) = -9.9
            End If
            dblSeries = Nothing
        Next i

        Return objResult

    End Function

    ''' <summary>
    ''' Versucht für eine gegebene Zufallsstichprobe die Wahrscheinlichkeitsverteilungen abzuleiten.
    ''' </summary>
    ''' <param name="dblValues">Die Zufallsstichprobe. Werte müssen > 0 sein.</param>
    ''' <returns>Die Klassenanzahl</returns>
    Private Function calcWF1ClassNumber(ByRef dblValues() As Double) As Integer
        'Bestimmung der Zählerstände der Klassen der Scheitelstromstärkenzeitreihe
        '(hier wird die Erstschlagscharakteristik betrachtet)

        'berechnet zunächst die Klassengrenzen so, dass in jeder Klasse gleich viele Messwerte fallen
        'Zunächst werden akzeptable Klassengrenzen gesucht: Es beginnt bei der Klassennummer 7.
        'Die Zählerstände werden ermittelt.
        'Falls mindestens ein absoluter Zählerstand Null ist, nimmt die Klassennummer um eines ab.
        'Dies wird solange fortgesetzt, bis alle Zählerstände größer als Null sind oder die Klassennummer 2 ist.
        'Mit der zuletzt akzeptierten Klassennummer müssen die Messwerte, die sich auf einer Klassengrenze befinden,
        'nochmals ausgewertet werden, da sie noch nicht klassifiziert wurden; die verbliebenen Messwerte sind
        'bereits klassifiziert.

        Dim lngI As Integer 'Index für Schleifen
        Dim lngN As Integer  'Index für die Werte im Strom-Array
        Dim lngKN As Integer, lngKPos As Integer 'Anzahl der Klassen des Zeitreihe aus der Stromstärkezeitreihe
        Dim blnContinue As Boolean
        Dim lngZ() As Integer
        Dim lngK As Integer
        Dim dblWert() As Double

        ' Overwrites dblValues with class numbers from 1 up to the returned count; callers use the
        ' array afterwards as class labels, not as values. Only values below 1 find a class.
        lngN = dblValues.GetUpperBound(0)
        lngKN = 8
        ReDim dblWert(dblValues.GetUpperBound(0))

        ' A single value returns 1 and leaves dblValues untouched; calcWeibullWF2 then places it
        ' into one of seven bins itself.
        If lngN < 1 Then
            'es gab nur einen Wert: diesen einzigen Wert gleich ins Bin 1 schieben
            Return 1
        End If

        ' dblWert keeps the input because dblValues is overwritten on every pass, and each retry
        ' with fewer classes must start from the original values.
        For lngI = 0 To lngN
            dblWert(lngI) = dblValues(lngI)
        Next

        ' The loop ends when all counters are above zero or at two classes; two classes are
        ' returned even if one of them stays empty.
        Do
            blnContinue = True
            ' Starting at 8 makes the first pass use 7 classes of width 1/7.
            lngKN = lngKN - 1
            ReDim lngZ(lngKN - 1)
            'Klassenanzahl klassieren und Zählerstände ermitteln
            For lngI = 0 To lngN
                For lngK = 1 To lngKN
                    ' A value goes into the first class k with value < k / lngKN. Example with 7
                    ' classes: 0.5 < 4/7 = 0.571, so it lands in class 4.
                    If dblWert(lngI) < (lngK / lngKN) Then
                        lngKPos = lngK
                        Exit For
                    End If
                Next lngK
                dblValues(lngI) = lngKPos
                lngZ(lngKPos - 1) = lngZ(lngKPos - 1) + 1
            Next lngI

            'alle Klassenzählerstände sind größer Null
            For lngI = 0 To lngKN - 1
                If lngZ(lngI) = 0 Then
                    blnContinue = False
                    Exit For
                End If
            Next lngI
        Loop Until blnContinue Or lngKN = 2

        Return lngKN

    End Function

    ''' <summary>
    ''' Fits shape and scale by maximum likelihood. The shape is found by bisection on (0, 100) as
    ''' the root of sum(x^k ln x) / sum(x^k) - mean(ln x) - 1/k, and the scale then follows as (mean
    ''' of x^k)^(1/k). dblShape and dblScale are overwritten in both outcomes. Every value must be
    ''' greater than zero, since its logarithm is summed.
    ''' </summary>
    Friend Function WeibullML(ByRef dblX() As Double, ByRef dblShape As Double, _
                              ByRef dblScale As Double) As Boolean

        'Function zur Schätzung der Weibullparameter für die Stichprobe dblX nach der
        'ML-Methode. Rechnet mit dblLogTerm0 und BisLog, um zu vermeiden, dass dauernd bei
        'der Berechnung der Log-Funktion die 0 auftritt, was zu Fehlern bei der Berechnung führt.

        Dim intIter As Integer, intIterMax As Integer, dblLower As Double, dblUpper As Double
        Dim i As Integer, dblSumLog As Double, dblQ1 As Double, dblQ2 As Double, dblQ3 As Double
        Dim dblLogTerm As Double, dblTolerance As Double

        intIter = 0
        ' The interval halves on each pass, so after 20 passes it is 100 / 2^20, about 0.0001,
        ' wide. Success, however, is decided only by the 0.01 bound on the equation.
        intIterMax = 20   'Anzahl der Iterationen
        i = 0
        dblLower = 0
        dblUpper = 100
        dblTolerance = 0.01
        dblSumLog = 0
        ' The sum of logarithms does not depend on the shape, so it is computed once before the
        ' loop.
        For i = 0 To dblX.GetUpperBound(0)
            dblSumLog = dblSumLog + Math.Log(dblX(i))
        Next i

        'Bisektionsverfahren
        Do While intIter < intIterMax
            dblQ1 = 0
            dblQ2 = 0
            dblShape = (dblLower + dblUpper) / 2
            For i = 0 To dblX.GetUpperBound(0)
                dblQ3 = (dblX(i) ^ dblShape)
                dblQ1 = dblQ1 + dblQ3
                dblQ2 = dblQ2 + dblQ3 * Math.Log(dblX(i))
            Next i
            dblLogTerm = dblQ2 / dblQ1 - dblSumLog / (dblX.GetUpperBound(0) + 1) - 1 / dblShape
            ' The left side grows with the shape, so a positive value means the trial shape is too
            ' large and the upper bound moves down. The first pass tests 50, the second 25 or 75.
            If dblLogTerm > dblTolerance Then
                dblUpper = dblShape
            ElseIf dblLogTerm < -(dblTolerance) Then
                dblLower = dblShape
            ElseIf Double.IsNaN(dblLogTerm) Then
                ' the logarithm of a zero value makes the term NaN, which counts as no convergence
                Exit Do
            Else
                ' Example: values 1 and 2 with shape 1 give scale (3 / 2)^1 = 1.5.
                dblScale = (dblQ1 / (dblX.GetUpperBound(0) + 1)) ^ (1 / dblShape)
                Return True
            End If
            intIter = intIter + 1
        Loop

        'Bei Nichtkonvergenz
        dblScale = -9.9 'statt Scale:=0, damit WinSoFT beim Einlesen der Weibullparameter flag>= feststellt
        dblShape = -9.9
        Return False
    End Function


End Module

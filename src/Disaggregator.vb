Imports System.IO

Module Disaggregator
    ''' <summary>
    ''' Holds the inputs, the nearest station and all parameter tables of one run. In the tables the
    ''' VK index is 0 at or below the rainfall border and 1 above it. The last index is the half
    ''' year JZ: 0 for summer, 1 for winter.
    ''' </summary>
    Friend Structure structParam
        Public strName As String
        Public dblRW As Double
        Public dblHW As Double
        Public intHSID As Integer
        Public strHSName As String
        Public strSzenario As String
        Public strLauf As String
        Public dtStart As Date
        Public dtEnd As Date
        Public intZellen As Integer
        Public dblBorders(,,,) As Double 'structure: PK, WL, KE, JZ
        Public dblDivBF2(,,,,,) As Double 'structure: DIV, VK, WL, PK, KE, JZ
        Public dblDivBF3(,,,,,) As Double 'structure: DIV, VK, WL, PK, 0, JZ
        Public dblWeibull(,,,,,) As Double 'structure: Shape/Scale, VK, WL, PK, WFK, JZ
        Public dblWF(,,,,,) As Double 'structure: WFK, VK, WL, PK, Range, JZ
        Public intWF1KN(,,,) As Integer 'structure: VK, WL, PK, JZ
    End Structure

    ''' <summary>
    ''' Each constant is an upper bound, not a count, because ReDim takes the highest index. The
    ''' trailing comments give the counts.
    ''' </summary>
    Private Sub initParamStruct(ByRef Parameter As structParam)
        'function to initialise the parameter matrices

        'define the dimensions of the parameter matrices
        Const shtDIV As Short = 2              'number of division values for BeFo 2 =3
        Const shtDIV3 As Short = 6             'number of division values for BeFo 3 =7
        Const shtJZ As Short = 1               'number of half years = 2
        Const shtKE As Short = 3               'number of cascade stages = 4
        Const shtWB As Short = 1               'number of weibull parameters = 2
        Const shtPK As Short = 3               'number of position classes = 4
        Const shtVK As Short = 1               'number of levels of average rainfall amount =2
        Const shtRange As Short = 6            'number of different weighting classes =7
        Const shtWL As Short = 7               'number of weather patterns =8

        ReDim Parameter.dblBorders(shtPK, shtWL, shtKE, shtJZ)
        ReDim Parameter.dblDivBF2(shtDIV, shtVK, shtWL, shtPK, shtKE, shtJZ)
        ' BF3 is only used at cascade level 0, so its level index has the single entry 0.
        ReDim Parameter.dblDivBF3(shtDIV3, shtVK, shtWL, shtPK, 0, shtJZ)
        ' Fifth index of dblWeibull: slot 0 is the BF3 first share and slots 1..7 the second share
        ' per weighting class. Slots 8..10 are BF3 divisions 4..6, and slots 11..13 are BF2 levels
        ' 1..3 (KE + 10). printParameterMatrix labels the 14 columns in this order.
        ReDim Parameter.dblWeibull(shtWB, shtVK, shtWL, shtPK, shtKE + 10, shtJZ)
        ' Fifth index of dblWF is a range row. Rows 0..2 serve BF2 levels 1..3 (KE - 1) and rows
        ' 3..5 serve BF3 divisions 4..6. Row 6 serves the first share of division 3, and rows
        ' 7..13 its second share (class + 7).
        ReDim Parameter.dblWF(shtRange, shtVK, shtWL, shtPK, 13, shtJZ)
        ReDim Parameter.intWF1KN(shtVK, shtWL, shtPK, shtJZ)
    End Sub

    ''' <summary>
    ''' Disaggregates the daily file at strPath for the coordinates dblRW and dblHW. On success it
    ''' writes the result to the Output folder and opens it in Notepad.
    ''' </summary>
    Sub Start(ByVal strStatName As String, ByVal dblRW As Double, ByVal dblHW As Double, ByVal strPath As String, ByVal strSzenario As String, ByVal bVerteilung As Boolean, ByVal bKEOutput As Boolean, Optional ByVal strLauf As String = "1")
        Dim Parameter As structParam
        Dim dblOutput() As Double
        Dim dtStart As Date
        Dim strStart As String, strEnd As String
        Dim fsInput As FileStream
        Dim srInput As StreamReader
        Dim arrLine() As String

        initParamStruct(Parameter)

        'Make sure that Szenario is "Nothing", if it is not defined
        If (String.Compare(strSzenario, "kein Szenario") = 0) Then strSzenario = Nothing

        'loading input file and extracting start date
        fsInput = streamInput(strPath)
        If fsInput Is Nothing Then Exit Sub
        srInput = New StreamReader(fsInput)
        arrLine = Split(srInput.ReadLine, ";")
        srInput.Close()
        fsInput.Close()
        ' The first field of the first line must hold a two-digit day at the start, a two-digit
        ' month at positions 4-5 and a four-digit year at the end.
        Parameter.dtStart = DateSerial(Integer.Parse(Right(arrLine(0), 4)), Integer.Parse(Mid(arrLine(0), 4, 2)), Integer.Parse(Left(arrLine(0), 2)))

        'Starting disaggregation
        Parameter.strName = strStatName
        Parameter.dblRW = dblRW
        Parameter.dblHW = dblHW
        Parameter.strSzenario = strSzenario
        Parameter.strLauf = strLauf

        If startDisagg(Parameter, dblOutput, strPath, bVerteilung, bKEOutput) Then
            frmControl.lblHSName.Text = Parameter.strHSName
            'outputfilename
            dtStart = Parameter.dtStart.Date.AddHours(7)
            ' The series starts at 07:00 on the first day. The file name uses that date and dtEnd,
            ' the last input day.
            strStart = dtStart.Year & IIf(dtStart.Month < 10, "0" & dtStart.Month, dtStart.Month).ToString & IIf(dtStart.Day < 10, "0" & dtStart.Day, dtStart.Day).ToString
            strEnd = Parameter.dtEnd.Year & IIf(Parameter.dtEnd.Month < 10, "0" & Parameter.dtEnd.Month, Parameter.dtEnd.Month).ToString & IIf(Parameter.dtEnd.Day < 10, "0" & Parameter.dtEnd.Day, Parameter.dtEnd.Day).ToString
            ' The file name has the form <name>_<start yyyymmdd>_<end yyyymmdd>_<scenario>.txt.
            ' Without a scenario the last part is keinWL.
            strPath = Kalibrator.getDirectory(strConstPathOutput) & Parameter.strName & "_" & strStart & "_" & strEnd & "_" & Parameter.strSzenario & ".txt"

            'Write the disaggregated series to ASCII file
            seriesToFile(strPath, Parameter.intZellen, dtStart, dblOutput)
            MessageBox.Show("Downscaling abgeschlossen!", "Fertig", MessageBoxButtons.OK, MessageBoxIcon.Information)

            'open the downscaled series
            Shell("notepad.exe """ & strPath & """", AppWinStyle.NormalFocus)
        Else
            MessageBox.Show("Downscaling fehlgeschlagen!", "Fertig", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' bScenario selects the WL_ parameter files, makes the readers
    ''' expect eight weather-pattern blocks and makes Kaskade look up patterns. Returns False when
    ''' readStation or Kaskade reports failure. On success dblOutputSeries has upper index
    ''' Parameter.intZellen, and KEMax 4 gives 24 values per day.
    ''' </summary>
    Public Function startDisagg(ByRef Parameter As structParam, ByRef dblOutputSeries() As Double, ByRef strPath As String, ByVal bVerteilung As Boolean, ByVal bKEOutput As Boolean, Optional ByVal KEMax As Short = 4, Optional ByVal intColumn As Integer = 1) As Boolean
        Dim bScenario As Boolean
        Dim fsParam As FileStream, fsInput As FileStream
        Dim srParam As StreamReader
        Dim msOutput As MemoryStream
        Dim I As Integer

        ' Because Parameter is ByRef, "keinWL" travels back to Start and ends up in the output
        ' file name.
        If String.IsNullOrEmpty(Parameter.strSzenario) Then
            Parameter.strSzenario = "keinWL"
            bScenario = False
        Else
            bScenario = True
        End If

        'search for the correct hydrostation, returns the name and id of the hydrostation and sets the number of cells needed (= length(Series)-1)
        If Not readStation(Parameter) Then Return False

        'loading the correct parameterfiles
        For I = 0 To 1  'SHY and WHY
            'Open file and create StreamReader
            fsParam = streamParam(bScenario, Parameter.strHSName, CShort(I))
            If fsParam Is Nothing Then Return False
            srParam = New StreamReader(fsParam)

            'reading the parameters
            If Not (readDivParam(srParam, Parameter, CShort(I), bScenario) And readRRAvg(srParam, Parameter, CShort(I), bScenario) And readWFParam(srParam, Parameter, CShort(I), bScenario) And readWFClasses(srParam, Parameter, CShort(I), bScenario)) Then Return False

            srParam.Close()
            fsParam.Close()
        Next I

        'print parameter matrix
        printParameterMatrix(Parameter, bScenario)

        'convert input stream to memory stream
        fsInput = New FileStream(strPath, FileMode.Open)
        msOutput = convertStream(fsInput, intColumn)
        msOutput.Position = 0 'return to the beginning of the stream
        fsInput.Close()
        fsInput.Dispose()

        'calling Kaskade
        If Not Kaskade(msOutput, Parameter, bScenario, KEMax, bVerteilung, bKEOutput) Then Return False

        'convert output stream to array
        dblOutputSeries = streamToArray(Parameter.intZellen, msOutput)

        msOutput.Dispose()

        Return True

    End Function

    ''' <summary>
    ''' Every line must have a field at index intColumn; the default 1 is the second field. The
    ''' StreamWriter is flushed but not closed, because closing it would close the MemoryStream as
    ''' well.
    ''' </summary>
    Public Function convertStream(ByVal inputStream As Stream, ByVal intColumn As Integer) As MemoryStream
        ' function to convert the seriesInput to seriesOutput
        ' keeps only the values of the given column and stores them in a memory Stream
        Dim msSeries As New MemoryStream
        Dim srInput As New StreamReader(inputStream)
        Dim swSeries As New StreamWriter(msSeries)
        Dim arrLine() As String

        Do
            arrLine = Split(srInput.ReadLine, ";")
            swSeries.WriteLine(arrLine(intColumn))
        Loop Until srInput.Peek() = -1

        swSeries.Flush()

        Return msSeries
    End Function

    ''' <summary>
    ''' The array has intZellen + 1 entries, and the stream must hold no more lines than that.
    ''' </summary>
    Public Function streamToArray(ByRef intZellen As Integer, ByRef outputStream As MemoryStream) As Double()
        ' funtion to convert outputSeries to array
        Dim srOutput As New StreamReader(outputStream)
        Dim i As Integer
        Dim outputSeries() As Double
        ReDim outputSeries(intZellen)

        'Reset pointer to the beginning
        outputStream.Position = 0

        Do
            outputSeries(i) = Double.Parse(srOutput.ReadLine)
            i = i + 1
        Loop Until srOutput.Peek() = -1

        Return outputSeries
    End Function


    ''' <summary>
    ''' Writes lines of the form yyyymmdd;hh;value. The time is advanced before each line, so each
    ''' stamp marks the end of its step: with dblRes 1 and a start at 07:00, the first line carries
    ''' hour 08.
    ''' </summary>
    Public Sub seriesToFile(ByRef strFilename As String, ByRef intZellen As Integer, ByVal dtDatum As Date, ByRef dblOutputSeries() As Double, Optional ByVal dblRes As Double = 1)
        Dim fsOutput As New FileStream(strFilename, FileMode.Create, FileAccess.Write, FileShare.Read)
        Dim swOutput As New StreamWriter(fsOutput)
        Dim i As Integer

        For i = 0 To intZellen
            ' Write the Output series
            dtDatum = dtDatum.AddHours(dblRes)
            swOutput.WriteLine(dtDatum.Year & IIf(dtDatum.Month < 10, "0" & dtDatum.Month, dtDatum.Month).ToString & IIf(dtDatum.Day < 10, "0" & dtDatum.Day, dtDatum.Day).ToString & ";" & IIf(dtDatum.Hour < 10, "0" & dtDatum.Hour, dtDatum.Hour).ToString & ";" & dblOutputSeries(i))

        Next i

        ' Close the filestream & StreamWriter
        swOutput.Flush()
        swOutput.Close()
        fsOutput.Close()
        swOutput.Dispose()
        fsOutput.Dispose()
    End Sub

    ''' <summary>
    ''' Runs KEMax cascade levels over the series. Level 0 splits each day into three values with
    ''' BF3, and each later level halves every value with BF2, so one day yields 3, 6, 12 and then
    ''' 24 values. Returns False when a day lies outside the weather-pattern series.
    ''' </summary>
    Public Function Kaskade(ByRef inputStream As MemoryStream, ByRef Parameter As structParam, ByRef bScenario As Boolean, ByVal KEMax As Short, ByVal bVerteilung As Boolean, ByVal bKEOutput As Boolean) As Boolean
        'at first make shure that the water level structure to map WL to datetime is available, or no scenario is used
        Dim connDB As OleDb.OleDbConnection
        Dim strTable As String
        Dim dtWLEnd As Date, dtWLStart As Date

        If bScenario Then
            If (String.Compare(Parameter.strSzenario, "Historisch") = 0) Then
                strTable = strConstTabWLRe
            Else
                strTable = strConstTabWL & "L" & Parameter.strLauf & "_" & Parameter.strSzenario & "_feuchte"
            End If

            connDB = connectDB(strConstDBWL)
            dtWLEnd = getWLMaxDate(connDB, "max", strTable)
            dtWLStart = getWLMaxDate(connDB, "min", strTable)
            ' A bound equal to the default Date value aborts the run.
            If dtWLEnd = #12:00:00 AM# Or dtWLStart = #12:00:00 AM# Then connDB.Close() : Return False
        End If

        Dim KE As Integer
        Dim bBedingung As Boolean
        Dim strText As String

        ' One generator serves all levels. A new Random() is seeded from the clock, so repeated
        ' runs differ.
        Dim rndGen As New Random()          'creating new randomnumber genererator


        'loop over each station and cascadelevel (BF2)
        For KE = 0 To KEMax - 1
            'Create a new memoryStreams and their StreamWriter and StreamReader
            Dim msRR As New MemoryStream
            Dim srRR As New StreamReader(inputStream)
            Dim swRR As New StreamWriter(msRR)

            Dim dblRR As Double, dblRRNext As Double, dblRRPrev As Double
            Dim dblSeries() As Double
            Dim dtDate As Date
            Dim intRow As Integer, intZeile As Integer
            Dim shtJZ As Short, shtWL As Short

            'initializing variables for first step
            dblRR = 0
            ' The series needs at least two values: one is read here and one on the first loop
            ' pass. Values are parsed with the current culture, the same culture the StreamWriter
            ' uses to write them.
            dblRRNext = Double.Parse(srRR.ReadLine)
            ' intRow is the 1-based position of the current value within its day.
            intRow = 1
            ' Starting at -1 leaves intZellen as the upper index of this level's output, the form
            ' streamToArray and seriesToFile expect.
            Parameter.intZellen = -1

            'getting current halfyear
            'getting date of first day and wls for the first day
            dtDate = Parameter.dtStart
            shtJZ = getJZ(dtDate)

            If bScenario Then
                If dtDate <= dtWLEnd And dtDate >= dtWLStart Then
                    shtWL = getWL(connDB, dtDate, strTable)
                Else
                    If dtDate < dtWLStart Then
                        strText = "vor dem Beginn der Wetterlagenzeitreihe am " & dtWLStart.ToShortDateString
                    Else
                        strText = "hinter dem Ende der Wetterlagenzeitreihe am " & dtWLEnd.ToShortDateString
                    End If

                    MessageBox.Show("Das Datum " & dtDate.ToShortDateString & " liegt " & strText & "!" & vbNewLine & "Passen sie die Zeitreihe der Tageswerte entsprechend an.", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    connDB.Close()
                    connDB = Nothing
                    Return False
                End If
            Else
                shtWL = 0
            End If


            Do

                'initializing next step
                dblRRPrev = dblRR
                ' dblRR starts at 0, so the first value of the series sees a dry predecessor.
                dblRR = dblRRNext
                dblRRNext = Double.Parse(srRR.ReadLine)

                'Getting PK, VK, JZ and WL for rowRR
                'VK is getting during cascade (Disagg)

                ' Calling Cascade step until it returns true
                bBedingung = StepDisagg(swRR, Parameter, rndGen, dblRRPrev, dblRR, dblRRNext, CShort(KE), shtWL, shtJZ, intRow, bVerteilung)

                '---CAUTION!!!---the following loop will only be left if bBedingung is finally true--------
                '---Otherwise the loop will run infinitely
                If bBedingung Then
                    'Go to the next input row
                    dtDate = dtDate.AddDays(1)
                    shtJZ = getJZ(dtDate)
                    ' Reset to 0 so that the increment below puts the next day's first value at
                    ' position 1.
                    intRow = 0

                    bBedingung = False

                    If bScenario Then
                        If dtDate <= dtWLEnd And dtDate >= dtWLStart Then
                            shtWL = getWL(connDB, dtDate, strTable)
                        Else
                            If dtDate < dtWLStart Then
                                strText = "vor dem Beginn der Wetterlagenzeitreihe am " & dtWLStart.ToShortDateString
                            Else
                                strText = "hinter dem Ende der Wetterlagenzeitreihe am " & dtWLEnd.ToShortDateString
                            End If

                            MessageBox.Show("Das Datum " & dtDate.ToShortDateString & " liegt " & strText & "!" & vbNewLine & "Passen sie die Zeitreihe der Tageswerte entsprechend an.", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            connDB.Close()
                            connDB = Nothing
                            Return False
                        End If
                    Else
                        shtWL = 0
                    End If

                End If

                intRow = intRow + 1
            Loop Until srRR.Peek() = -1

            ' Only level 0 has one value per day, so only there does dtDate end on the date of the
            ' last input day.
            If KE = 0 Then Parameter.dtEnd = dtDate

            ' The last value is handled after the loop with a dry successor. Its return value is
            ' not used, so dtDate is not advanced.
            dblRRPrev = dblRR
            dblRR = dblRRNext
            dblRRNext = 0

            bBedingung = StepDisagg(swRR, Parameter, rndGen, dblRRPrev, dblRR, dblRRNext, CShort(KE), shtWL, shtJZ, intRow, bVerteilung)
            swRR.Flush()

            'writes the output of the cascadelevel to file
            If bKEOutput Then
                ' Hours per value at each level are 24 / (3 * 2^KE), which gives 8, 4, 2 and 1.
                Select Case KE
                    Case 0
                        intZeile = 8
                    Case 1
                        intZeile = 4
                    Case 2
                        intZeile = 2
                    Case 3
                        intZeile = 1
                End Select

                dblSeries = streamToArray(Parameter.intZellen, msRR)
                strText = getDirectory(strConstPathLogs & Parameter.strName & "_KE_Reihen\") & Parameter.strName & "_" & Parameter.strSzenario

                seriesToFile(strText & "_KE" & CStr(KE + 2) & ".txt", Parameter.intZellen, Parameter.dtStart.AddHours(7), dblSeries, intZeile)
            End If

            'set pointer to the beginning of inputstream and overwrites the previous rows with the resultstream
            inputStream.Close()
            ' Reassigning the ByRef parameter hands this level's output back to the caller, so
            ' after the last level the caller's stream holds the final series.
            ' MemoryStream.WriteTo copies the whole buffer whatever its Position, so the earlier
            ' streamToArray read does not shorten it.
            inputStream = New MemoryStream
            msRR.WriteTo(inputStream)
            inputStream.Position = 0

            'destroy Filestreams
            swRR.Close()
            srRR.Close()
            msRR.Close()
            swRR = Nothing
            srRR = Nothing
            msRR = Nothing
        Next KE

        If bScenario Then connDB.Close()
        Return True
    End Function

    ''' <summary>
    ''' Splits one value and appends the parts to swRR. PK comes from the neighbours, and VK from
    ''' comparing the value with the border for its PK, pattern, level and half year.
    ''' Parameter.intZellen grows by 3 at level 0 and by 2 at later levels.
    ''' </summary>
    Private Function StepDisagg(ByRef swRR As StreamWriter, ByRef Parameter As structParam, ByRef rndGen As Random, ByRef dblRRPrev As Double, ByRef dblRR As Double, ByRef dblRRNext As Double, ByRef KE As Short, ByRef WL As Short, ByRef JZ As Short, ByRef intRow As Integer, ByVal bVerteilung As Boolean) As Boolean
        ' This function does one (1) the steps of the cascade
        Dim PK As Short, VK As Short
        Dim dblRR8() As Double

        '----------IMPORTANT------------
        'If the WL = 0, it is assumed, that there is no WL scenario used. WL=0 means that all days have zero wls
        '-------------------------------

        'Getting PK and VK for rowRR and get VK
        PK = getPK(dblRRPrev, dblRR, dblRRNext)
        VK = getVK(dblRR, Parameter.dblBorders(PK, WL, KE, JZ))

        'For BeFo2
        'Disaggregation
        If KE = 0 Then ' entering general relationship BF3
            dblRR8 = stepDisaggBF3(Parameter, rndGen, dblRR, VK, WL, PK, KE, JZ, bVerteilung)
            StepDisagg = True
        Else
            dblRR8 = stepDisaggBF2(Parameter, rndGen, dblRR, VK, WL, PK, KE, JZ, bVerteilung)
            ' A day at level KE has 3 * 2^(KE-1) values: 3 at level 1, 6 at level 2 and 12 at
            ' level 3. intRow is the 1-based position of dblRR within its day, so True marks the
            ' last value of a day and lets Kaskade move to the next date.
            StepDisagg = (intRow = 2 ^ KE + 2 ^ (KE - 1)) 'the last cascadestep will have 3 input values
        End If

        ' writes dblRR8 to stream and add it to intZellen
        Parameter.intZellen = Parameter.intZellen + arrayToStream(swRR, dblRR8)
        swRR.Flush()

        Return StepDisagg
    End Function

    ''' <summary>
    ''' Writes elements intStart..intEnd inclusive, where intEnd -1 means up to the last element.
    ''' Returns the number of elements written.
    ''' </summary>
    Friend Function arrayToStream(ByRef swRR As StreamWriter, ByRef dblRRDisagg() As Double, Optional ByVal intStart As Integer = 0, Optional ByVal intEnd As Integer = -1) As Integer
        Dim i, intCounter As Integer

        If intEnd = -1 Then intEnd = dblRRDisagg.GetUpperBound(0)

        For i = intStart To intEnd
            swRR.WriteLine(dblRRDisagg(i))
            intCounter = intCounter + 1
        Next i

        Return intCounter
    End Function

    ''' <summary>
    ''' Splits one value into two halves rounded to 0.1. Division 0 puts everything in the second
    ''' half, 1 puts everything in the first, and 2 splits by a weighting factor.
    ''' </summary>
    Public Function stepDisaggBF2(ByRef Parameter As structParam, ByRef rndGen As Random, ByVal dblRR As Double, ByVal VK As Short, ByVal WL As Short, ByVal PK As Short, ByVal KE As Short, ByVal JZ As Short, ByVal bVerteilung As Boolean) As Double()
        'This function disaggregates one RR-value to irgendwas via BeFo2
        Dim dblRRAggr(1) As Double
        Dim shtWFK As Short, shtDIV As Short
        Dim dblWF As Double, dblSum As Double

        If dblRR <= 0 Then ' Checking if RR-value is 0
            dblRRAggr(0) = 0 'first row in output series
            dblRRAggr(1) = 0 'second row in output series
            Return dblRRAggr
        End If

        'Choosing Divisionvorschrift and lookup for appropriate WF1 and WFK and
        dblSum = rndGen.NextDouble
        ' rndDiv takes VK ByRef. If the probabilities for this VK sum to zero it switches VK, and
        ' the Weibull and WF lookups below then use the switched class.
        shtDIV = rndDiv(dblSum, Parameter.dblDivBF2, VK, WL, PK, KE, JZ)

        Select Case shtDIV
            Case 0
                dblRRAggr(0) = 0
                dblRRAggr(1) = Math.Round(dblRR, 1)
            Case 1
                dblRRAggr(0) = Math.Round(dblRR, 1)
                dblRRAggr(1) = 0
            Case 2
                ' The scale in slot KE + 10 acts as the switch for Weibull sampling, and the shape
                ' and scale used come from the same slot.
                If Parameter.dblWeibull(1, VK, WL, PK, KE + 10, JZ) <= 0 Or Not bVerteilung Then
                    'searching appropriate WF1-Class for weibullfunction an getting the shape and shale parameters
                    shtWFK = rndWFK_Alt(rndGen.NextDouble, Parameter.dblWF, VK, WL, PK, KE - 1, JZ)
                    dblWF = rndWF_Alt(rndGen.NextDouble, shtWFK)
                Else
                    dblWF = rndWF(rndGen.NextDouble, Parameter.dblWeibull(0, VK, WL, PK, KE + 10, JZ), Parameter.dblWeibull(1, VK, WL, PK, KE + 10, JZ))
                End If

                ' A value of 0.1 cannot give both halves 0.1, so only here may the first half
                ' round to 0.
                If dblRR = 0.1 Then
                    dblRRAggr(0) = Math.Round(dblWF * dblRR, 1) 'Get Value and round to 1 milimetre
                Else
                    'Disaggregating into dblRR and Rest
                    Dim dblDisagg As Double
                    ' Math.Round rounds halves to even by default, so 0.25 becomes 0.2.
                    dblDisagg = Math.Round(dblWF * dblRR, 1)
                    If dblDisagg = 0 Then dblDisagg = 0.1
                    ' Above 0.1 both halves get at least 0.1, because the first half is kept
                    ' between 0.1 and dblRR - 0.1. Example: dblRR 1.0 with factor 0.97 rounds to
                    ' 1.0, which is cut to 0.9 and leaves 0.1.
                    If dblRR - dblDisagg < 0.1 Then dblDisagg = dblRR - 0.1
                    dblRRAggr(0) = dblDisagg
                End If
                dblRRAggr(1) = Math.Round(dblRR - dblRRAggr(0), 1)
            Case Else
                ' For any other division the message is shown and both halves are returned as 0.
                MessageBox.Show("Ungültige Divisionsvorschrift: DIV = " & CType(shtDIV, String), "Disaggreagationsfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select

        Return dblRRAggr
    End Function

    ''' <summary>
    ''' Splits one daily value into three parts rounded to 0.1. Divisions 0..2 put everything in one
    ''' part, and division 3 splits the value over all three parts. Divisions 4..6 split it over two
    ''' parts and leave the third at 0.
    ''' </summary>
    Public Function stepDisaggBF3(ByRef Parameter As structParam, ByRef rndGen As Random, ByVal dblRR As Double, ByVal VK As Short, ByVal WL As Short, ByVal PK As Short, ByVal KE As Short, ByVal JZ As Short, ByVal bVerteilung As Boolean) As Double()
        'This function disaggregates one RR-value to irgendwas via BeFo2 and BeFo3
        Dim dblRRAggr(2) As Double
        Dim shtWFK As Short = 0, shtDIV As Short
        Dim dblWF As Double, dblSum As Double, dblDisagg As Double, dblWF1 As Double
        Dim i As Integer

        If dblRR <= 0 Then ' Checking if RR-value is 0
            dblRRAggr(0) = 0 'first row in output series
            dblRRAggr(1) = 0 'second row in output series
            dblRRAggr(2) = 0 'third row in output series
            Return dblRRAggr
        End If

        'Choosing Divisionvorschrift and lookup for appropriate WF1 and WFK and
        dblSum = rndGen.NextDouble
        shtDIV = rndDiv(dblSum, Parameter.dblDivBF3, VK, WL, PK, 0, JZ)

        Select Case shtDIV
            Case 0 'differing day: (0 R1 R2)!
                dblRRAggr(0) = 0
                dblRRAggr(1) = 0
                dblRRAggr(2) = Math.Round(dblRR, 1)
                Return dblRRAggr
            Case 1 '(0 R2 R1)
                dblRRAggr(0) = 0
                dblRRAggr(1) = Math.Round(dblRR, 1)
                dblRRAggr(2) = 0
                Return dblRRAggr
            Case 2 '(R1 0 R2)
                dblRRAggr(0) = Math.Round(dblRR, 1)
                dblRRAggr(1) = 0
                dblRRAggr(2) = 0
                Return dblRRAggr
            Case 3 '(R1 R2 R3)
                'Step 1: Getting Weibull Percentage
                If Parameter.dblWeibull(1, VK, WL, PK, 0, JZ) <= 0 Or Not bVerteilung Then
                    'Step 1.1: Get WFK above Mean for Shape and Scale of Weibullfunction
                    shtWFK = rndWFK_Alt(rndGen.NextDouble, Parameter.dblWF, VK, WL, PK, 6, JZ)
                    dblWF = rndWF_Alt(rndGen.NextDouble, shtWFK, , Parameter.intWF1KN(VK, WL, PK, JZ))
                Else
                    dblWF = rndWF(rndGen.NextDouble, Parameter.dblWeibull(0, VK, WL, PK, 0, JZ), Parameter.dblWeibull(1, VK, WL, PK, 0, JZ))
                End If

                'Disaggregating into dblRR and Rest
                If dblRR <= 0.2 Then
                    dblRRAggr(0) = Math.Round(dblWF * dblRR, 1)
                    ' The share is recomputed from the rounded part so that the class chosen below
                    ' matches what was written. Example: dblRR 0.2 with factor 0.3 gives 0.06,
                    ' which rounds to 0.1, so the share becomes 0.5.
                    dblWF = dblRRAggr(0) / dblRR
                Else
                    dblDisagg = Math.Round(dblWF * dblRR, 1)
                    If dblDisagg = 0 Then
                        dblDisagg = 0.1
                        dblWF = dblDisagg / dblRR
                    End If
                    If dblRR - dblDisagg < 0.1 Then
                        dblDisagg = dblRR - 0.1
                        dblWF = dblDisagg / dblRR
                    End If
                    dblRRAggr(0) = dblDisagg
                End If

                'Step 2: Getting WFK for the Weibullfunctions of R2 of beofor 3
                If Parameter.dblWeibull(1, VK, WL, PK, 0, JZ) > 0 And bVerteilung Then
                    ' Finds the class of the first share. Boundaries step by 1/intWF1KN, each
                    ' rounded to 3 decimals. Example: with 7 classes, a share of 0.45 passes
                    ' 0.143, 0.286 and 0.429 and stops at 0.572, giving class 3. Slot 4 of
                    ' dblWeibull is then used below.
                    For i = 0 To Parameter.intWF1KN(VK, WL, PK, JZ) 'for each weighting factor class
                        dblWF1 = Math.Round(dblWF1 + 1 / Parameter.intWF1KN(VK, WL, PK, JZ), 3)
                        If dblWF <= dblWF1 Then
                            shtWFK = i
                            Exit For
                        End If
                    Next
                End If

                'Disaggregating into R2 and R3
                'If MonatsbereichsZerlegung unterschritten wird:
                If Parameter.dblWeibull(1, VK, WL, PK, shtWFK + 1, JZ) <= 0 Or Not bVerteilung Then
                    'Step 2.1: Get WFK under Mean for Shape and Scale of Weibullfunction
                    shtWFK = rndWFK_Alt(rndGen.NextDouble, Parameter.dblWF, VK, WL, PK, shtWFK + 7, JZ, dblWF)
                    ' shtWFK must stay at most 6. That keeps row shtWFK + 7 within dblWF and slot
                    ' shtWFK + 1 within the second-share slots 1..7.
                    dblWF = rndWF_Alt(rndGen.NextDouble, shtWFK, dblWF, 7)
                Else
                    ' The second share is drawn below 1 - first share and then applied to dblRR,
                    ' since calibration stores it as a share of the whole day.
                    dblWF = rndWF(rndGen.NextDouble, Parameter.dblWeibull(0, VK, WL, PK, shtWFK + 1, JZ), Parameter.dblWeibull(1, VK, WL, PK, shtWFK + 1, JZ), dblWF)
                End If

                'Disaggregating into dblRR and Rest
                If dblRR <= 0.2 Then
                    dblRRAggr(1) = Math.Round(dblRR * dblWF, 1)
                    dblWF = dblRRAggr(1) / dblRR
                Else
                    dblDisagg = Math.Round(dblRR * dblWF, 1)
                    If dblDisagg = 0 Then dblDisagg = 0.1
                    ' Above 0.2 this keeps at least 0.1 for the third part.
                    If dblRR - dblRRAggr(0) - dblDisagg < 0.1 Then dblDisagg = Math.Round(dblRR - dblRRAggr(0) - 0.1, 1)
                    dblRRAggr(1) = dblDisagg
                End If

                ' The third part takes what is left, so the three parts sum to dblRR within
                ' rounding.
                dblRRAggr(2) = Math.Round(dblRR - dblRRAggr(0) - dblRRAggr(1), 1)
                Return dblRRAggr
            ' Division 4 fills the first two parts, 5 the first and last, and 6 the last two. Each
            ' division uses its own Weibull slot (8, 9, 10) or range row (3, 4, 5).
            Case 4
                'Step 1: Getting Weibull Percentage from StartStop-WFK
                If Parameter.dblWeibull(1, VK, WL, PK, 8, JZ) <= 0 Or Not bVerteilung Then
                    'Step 1.1: Get WFK for StartStep WF1 for Shape and Scale of Weibullfunction
                    shtWFK = rndWFK_Alt(rndGen.NextDouble, Parameter.dblWF, VK, WL, PK, 3, JZ)
                    dblWF = rndWF_Alt(rndGen.NextDouble, shtWFK, , 7)
                Else
                    dblWF = rndWF(rndGen.NextDouble, Parameter.dblWeibull(0, VK, WL, PK, 8, JZ), Parameter.dblWeibull(1, VK, WL, PK, 8, JZ))
                End If

                'Disaggegating into dblRR and Rest
                If dblRR = 0.1 Then
                    dblRRAggr(0) = Math.Round(dblWF * dblRR, 1)
                Else
                    dblDisagg = Math.Round(dblWF * dblRR, 1)
                    If dblDisagg = 0 Then dblDisagg = 0.1
                    If dblRR - dblDisagg < 0.1 Then dblDisagg = Math.Round(dblRR - 0.1, 1)
                    dblRRAggr(0) = dblDisagg
                End If

                dblRRAggr(1) = Math.Round(dblRR - dblRRAggr(0), 1)
                dblRRAggr(2) = 0
                Return dblRRAggr
            Case 5
                'Step 1: Getting Weibull Percentage from StartStop-WFK
                If Parameter.dblWeibull(1, VK, WL, PK, 9, JZ) <= 0 Or Not bVerteilung Then
                    'Step 1.1: Get WFK for StartStep WF1 for Shape and Scale of Weibullfunction
                    shtWFK = rndWFK_Alt(rndGen.NextDouble, Parameter.dblWF, VK, WL, PK, 4, JZ)
                    dblWF = rndWF_Alt(rndGen.NextDouble, shtWFK, , 7)
                Else
                    dblWF = rndWF(rndGen.NextDouble, Parameter.dblWeibull(0, VK, WL, PK, 9, JZ), Parameter.dblWeibull(1, VK, WL, PK, 9, JZ))
                End If

                'Disaggegating into dblRR and Rest
                If dblRR = 0.1 Then
                    dblRRAggr(0) = Math.Round(dblWF * dblRR, 1)
                Else
                    dblDisagg = Math.Round(dblWF * dblRR, 1)
                    If dblDisagg = 0 Then dblDisagg = 0.1
                    If dblRR - dblDisagg < 0.1 Then dblDisagg = Math.Round(dblRR - 0.1, 1)
                    dblRRAggr(0) = dblDisagg
                End If

                dblRRAggr(1) = 0
                dblRRAggr(2) = Math.Round(dblRR - dblRRAggr(0), 1)
                Return dblRRAggr
            Case 6
                'Step 1: Getting Weibull Percentage from StartStop-WFK
                If Parameter.dblWeibull(1, VK, WL, PK, 10, JZ) <= 0 Or Not bVerteilung Then
                    'Step 1.1: Get WFK for StartStep WF1 for Shape and Scale of Weibullfunction
                    shtWFK = rndWFK_Alt(rndGen.NextDouble, Parameter.dblWF, VK, WL, PK, 5, JZ)
                    dblWF = rndWF_Alt(rndGen.NextDouble, shtWFK, , 7)
                Else
                    dblWF = rndWF(rndGen.NextDouble, Parameter.dblWeibull(0, VK, WL, PK, 10, JZ), Parameter.dblWeibull(1, VK, WL, PK, 10, JZ))
                End If

                'Disaggegating into dblRR and Rest
                If dblRR = 0.1 Then
                    dblRRAggr(1) = Math.Round(dblWF * dblRR, 1)
                Else
                    dblDisagg = Math.Round(dblWF * dblRR, 1)
                    If dblDisagg = 0 Then dblDisagg = 0.1
                    If dblRR - dblDisagg < 0.1 Then dblDisagg = Math.Round(dblRR - 0.1, 1)
                    dblRRAggr(1) = dblDisagg
                End If

                dblRRAggr(0) = 0
                dblRRAggr(2) = Math.Round(dblRR - dblRRAggr(1), 1)
                Return dblRRAggr
            Case Else
                MessageBox.Show("Ungültige Divisionsvorschrift: DIV = " & CType(shtDIV, String), "Disaggreagationsfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select

        Return dblRRAggr
    End Function

    ''' <summary>
    ''' Summer is April to September.
    ''' </summary>
    Private Function getJZ(ByRef dtTag As Date) As Short
        'return 0 if the day is in the summer halfyear
        'return 1 if the day is in the winter halfyear

        If dtTag.Month > 3 And dtTag.Month < 10 Then Return 0 Else Return 1
    End Function

    ''' <summary>
    ''' A value equal to the border counts as class 0.
    ''' </summary>
    Private Function getVK(ByVal dblRR As Double, ByRef dblBorder As Double) As Short
        'return 0 if rr is below the mean
        'return 1 if rr is above the mean
        If dblRR > dblBorder Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Only exact zeros count as dry. Kaskade passes 0 before the first value and after the last
    ''' value of the series, so those values come out as starting, ending or isolated.
    ''' </summary>
    Private Function getPK(ByVal dblRRPrev As Double, ByVal dblRR As Double, ByVal dblRRNext As Double) As Short
        'Returns the type of the day and thereby is an indicator what type
        'of devision is permitted
        'Returns
        '0 starting day
        '1 day with rain prior and after
        '2 ending day
        '3 separate day

        If dblRRPrev = 0 Then
            If dblRRNext = 0 Then
                Return 3 ' separate day
            Else
                Return 0 ' starting day
            End If
        Else
            If dblRRNext = 0 Then
                Return 2 'ending day
            Else
                Return 1 'enclosed day
            End If
        End If
    End Function

    Private Function getWF1Class(ByRef intWF1KN As Integer, ByRef dblWF1 As Double) As Integer
        'returns percantage class number of weibullfunction (q**(100/qe)), starting with index 0
        Dim i As Integer
        For i = 0 To (intWF1KN - 1)
            If dblWF1 < i / intWF1KN Then
                Return i - 1
            End If
        Next i
    End Function

    ''' <summary>
    ''' Walks the cumulative division probabilities, rounded to 3 decimals, and returns the first
    ''' division whose running sum reaches dblRnd, but only once a division with positive
    ''' probability has been seen. Example: probabilities 0.2, 0.5 and 0.3 with dblRnd 0.6 give
    ''' running sums 0.2 and 0.7, so division 1 is returned.
    ''' </summary>
    Public Function rndDiv(ByRef dblRnd As Double, ByRef dblDiv(,,,,,) As Double, ByRef VK As Short, ByRef WL As Short, ByRef PK As Short, ByRef KE As Short, ByRef JZ As Short) As Short
        'Get the appropriate divisionvorschrift
        Dim dimDiv As Integer, dimDivMinVal As Integer = -1
        Dim dblDiv1 As Double
        Dim i As Integer
        Dim bRetry As Boolean = True 'checks if the function was run for the secont time
        Dim bSuccess As Boolean


        ' There are at most two passes. bRetry starts True and is flipped before each pass, so the
        ' loop ends after the second pass. It ends after the first pass when checkRetry finds a
        ' positive sum and leaves VK unchanged.
        Do
            bRetry = Not bRetry
            dimDiv = dblDiv.GetUpperBound(0)

            For i = 0 To dimDiv
                dblDiv1 = Math.Round(dblDiv1 + dblDiv(i, VK, WL, PK, KE, JZ), 3)
                If dblDiv(i, VK, WL, PK, KE, JZ) > 0 Then dimDivMinVal = i
                If dblRnd <= dblDiv1 And dimDivMinVal > -1 Then Return i
            Next i

            bSuccess = checkRetry(dblDiv1, VK)
        Loop Until bRetry Or Not bSuccess

        'this part only will be accessed if the function has to be run again
        'because of a zero sum inside the array
        If dimDivMinVal = -1 Then
            ' Besides the all-zero case, this point is also reached when dblRnd exceeds the
            ' rounded total, for example 0.999 against 0.998. Then the last division with positive
            ' probability is returned. With no positive entry at all, CType rounds to the nearest
            ' integer: dblRnd 0.6 with dimDiv 6 gives 3.6 and division 4.
            dimDivMinVal = CType(dblRnd * dimDiv, Int32)
        End If

        Return CType(dimDivMinVal, Short)

    End Function

    Public Function rndWF(ByVal dblRnd As Double, ByRef dblShape As Double, ByRef dblScale As Double, Optional ByRef dblWF1 As Double = 0) As Double
        'returns the WF2 or WFk -value of the weibullfunction
        'uses inverse function of weibullfunction
        Dim dblY As Double, dblTmp As Double

        ' A first share of 1 leaves nothing for this part.
        If dblWF1 = 1 Then Return 0

        ' This is the inverse of a Weibull distribution truncated to [0, 1 - dblWF1]. dblTmp is
        ' the CDF at the upper bound, so the result never exceeds 1 - dblWF1. Example: shape 2,
        ' scale 0.5 and dblWF1 0 give dblTmp = 1 - e^-4 = 0.982, and dblRnd 0.5 then yields 0.5 *
        ' sqrt(-ln 0.509) = 0.411.
        dblTmp = 1 - Math.Exp(-((1 - dblWF1) / dblScale) ^ dblShape)
        dblY = dblScale * ((-Math.Log(1 - dblTmp * dblRnd)) ^ (1 / dblShape))

        Return dblY

    End Function

    ''' <summary>
    ''' Draws uniformly inside weighting class shtWFK. Each class is 1/intWF1KN wide, or 1/7 when
    ''' intWF1KN is 1 or less. The upper edge of the class is delta * (shtWFK + 1), and the result
    ''' lies between edge - delta and edge. Example: with 7 classes, class 2 and dblRnd 0.5 give an
    ''' edge of 0.429 and a result of 0.357.
    ''' </summary>
    Public Function rndWF_Alt(ByVal dblRnd As Double, ByRef shtWFK As Short, Optional ByRef dblWF As Double = 0, Optional ByRef intWF1KN As Integer = 7) As Double
        'returns the WF2 or WFk -value of the given weighting factor class
        'uses linear intervals (old algorithm)

        Dim dblDelta As Double, dblWFK As Double

        'calculates the delta wf
        If intWF1KN > 1 Then
            dblDelta = 1 / intWF1KN
        Else
            dblDelta = 1 / 7
        End If

        'calculates the raw wfk
        dblWFK = dblDelta * (shtWFK + 1)

        'check if 1-wfk < wf1
        If 1 - dblWF < dblWFK Then
            ' The class is cut at 1 - dblWF so the shares never exceed the total, while the lower
            ' edge stays at delta * shtWFK. Example: dblWF 0.7 with class 2 of 7 gives edge 0.3
            ' and delta 0.014, and dblRnd 0.5 then gives 0.293.
            dblWFK = 1 - dblWF
            dblDelta = dblWFK - dblDelta * shtWFK
        End If

        'calculates the returnvalue
        rndWF_Alt = dblWFK - (dblDelta - dblRnd * dblDelta)

    End Function

    ''' <summary>
    ''' Picks a weighting class from the frequencies in row KE of dblWF. KE here is a range row
    ''' 0..13, not a cascade level. Returns the first class whose cumulative frequency, rounded to 3
    ''' decimals, reaches dblRnd. Failing that it returns the last class with positive frequency,
    ''' and failing that 0.
    ''' </summary>
    Public Function rndWFK_Alt(ByVal dblRnd As Double, ByRef dblWF(,,,,,) As Double, ByRef VK As Short, ByRef WL As Short, ByRef PK As Short, ByRef KE As Short, ByRef JZ As Short, Optional ByRef dblWF1 As Double = 0) As Short
        'returns the appropriate weibull-percentage class for the weibullfunction q**(100/qe)
        Dim dimWF As Integer, dimWFMinVal As Integer
        Dim dblWF2 As Double
        Dim i As Integer

        dimWF = dblWF.GetUpperBound(0)

        'Check if WF1 is set
        If dblWF1 > 0 Then
            ' When a first share is set, the scan stops at class getWFK(1 - dblWF1).
            dimWF = getWFK(1 - dblWF1)
        End If

        For i = 0 To dimWF
            dblWF2 = Math.Round(dblWF2 + dblWF(i, VK, WL, PK, KE, JZ), 3)
            If dblWF(i, VK, WL, PK, KE, JZ) > 0 Then dimWFMinVal = i
            If dblRnd <= dblWF2 Then Return i
        Next i

        Return dimWFMinVal

    End Function

    ''' <summary>
    ''' Reads the division probabilities and Weibull parameters of one half-year file, starting at
    ''' the current stream position. Layout: one heading, then per VK class one line, then per
    ''' weather pattern four PK blocks. There is one pattern, or eight with bWL, each with its own
    ''' heading line. Each PK block is a label, four data rows and a blank line, and each pattern
    ''' ends with a blank line. That is 53 lines without bWL and 419 with it.
    ''' </summary>
    Public Function readDivParam(ByRef srInput As StreamReader, ByRef Parameter As structParam, ByVal JZ As Short, Optional ByVal bWL As Boolean = False) As Boolean
        Dim dimRRY As Integer 'dimension of RRY (=1, RR1,RR2, =0 it's the BF3 relationship via RR)
        Dim dblLine As String
        Dim i, k, l, j, intRow, m As Integer
        Dim shtWFK As Short
        Dim arrRow() As String
        Dim intMaxWL As Integer = 0

        'first line is a heading
        dblLine = srInput.ReadLine

        'Read the headings for SHY/WHY
        If bWL Then
            intMaxWL = 7
        End If

        For k = 0 To 1 'Read SHY and WHY
            dblLine = srInput.ReadLine 'Skip the first line of each year-row
            For j = 0 To intMaxWL 'The following lines repeat for every station
                If bWL Then srInput.ReadLine() 'skip the line with WL-Heading
                For i = 0 To 3 ' loop for the next four lines
                    dblLine = srInput.ReadLine() ' Reading the next row from the file
                    For intRow = 0 To 3
                        ' reading DivParams for BeFo2
                        arrRow = Split(srInput.ReadLine, ";") ' reading the row and splitting it into an array
                        dimRRY = arrRow.GetUpperBound(0) 'determines the last index of the array
                        ' Row 0 is BF3: seven division probabilities followed by shape/scale pairs
                        ' from column 7 on. The pairs go into Weibull slots 0, 1, 2 and so on, so
                        ' the columns after column 6 must come in complete pairs. Rows 1..3 hold
                        ' BF2 for levels 1..3: three probabilities and one pair for slot intRow +
                        ' 10.
                        If intRow = 0 Then
                            For l = 0 To 6
                                Parameter.dblDivBF3(l, k, j, i, 0, JZ) = Double.Parse(arrRow(l))
                            Next l
                        Else
                            For l = 0 To 2
                                Parameter.dblDivBF2(l, k, j, i, intRow, JZ) = Double.Parse(arrRow(l))
                            Next l
                        End If


                        ' Read Weibullparams for WF1
                        shtWFK = 0
                        If intRow = 0 Then
                            For m = 7 To dimRRY Step 2
                                Parameter.dblWeibull(0, k, j, i, shtWFK, JZ) = Double.Parse(arrRow(m))
                                Parameter.dblWeibull(1, k, j, i, shtWFK, JZ) = Double.Parse(arrRow(m + 1))
                                shtWFK = shtWFK + 1
                            Next m
                        Else
                            Parameter.dblWeibull(0, k, j, i, intRow + 10, JZ) = Double.Parse(arrRow(3))
                            Parameter.dblWeibull(1, k, j, i, intRow + 10, JZ) = Double.Parse(arrRow(4))
                        End If
                    Next intRow
                    dblLine = srInput.ReadLine() ' Skipping empty line in WHY/SHY table
                Next i
                dblLine = srInput.ReadLine() ' Skipping empty line between stations
            Next j
        Next k

        readDivParam = True

    End Function

    ''' <summary>
    ''' Reads the rainfall borders that split VK. Layout: two heading lines, then four blocks, each
    ''' a label line followed by one row per weather pattern. The block number fills the first
    ''' index, which StepDisagg reads as PK. The four columns fill the third index, which it reads
    ''' as cascade level. That is 10 lines without bWL and 38 with it.
    ''' </summary>
    Public Function readRRAvg(ByRef srInput As StreamReader, ByRef Parameter As structParam, ByVal JZ As Short, Optional ByVal bWL As Boolean = False) As Boolean
        Dim intMaxWL As Integer = 0
        Dim PK, WL, KE As Integer
        Dim dblLine As String, arrRow() As String

        srInput.ReadLine()
        srInput.ReadLine() 'lines two and three are just headings

        If bWL Then intMaxWL = 7

        For PK = 0 To 3 'the table has 4 main rows
            dblLine = srInput.ReadLine() 'reading the row id (November1, February1, ...)
            For WL = 0 To intMaxWL 'repeat for wls
                arrRow = Split(srInput.ReadLine, ";") 'reading the row and splitting it into an array
                For KE = 0 To 3 'Reading the RRAvg for every class
                    Parameter.dblBorders(PK, WL, KE, JZ) = Double.Parse(arrRow(KE))
                Next KE
            Next WL
        Next PK

        readRRAvg = True
    End Function

    ''' <summary>
    ''' Finds the station in Stationsliste.txt nearest to dblRW and dblHW by straight-line distance.
    ''' Each line is id;name;RW;HW. On equal distances the later line wins because of the &lt;=
    ''' test. The first distance replaces the start value of 1000, so no distance limit applies.
    ''' </summary>
    Public Function readStation(ByRef Parameter As structParam) As Boolean
        Dim trdAktuell As Double, trdMin As Double = 1000
        Dim HSRW() As Double, HSHW() As Double, HSNr() As Integer, strHSName() As String
        Dim intCounter As Integer, intMinRow As Integer
        Dim bFirst As Boolean = True, fs As FileStream, sr As StreamReader, line() As String
        Dim strPath As String

        'loading different RW and HW into table
        strPath = getDirectory(strConstPathData) & "Stationsliste.txt"
        fs = streamInput(strPath)

        If fs Is Nothing Then Return False
        sr = New StreamReader(fs)

        Do
            line = Split(sr.ReadLine, ";")
            'Increases the dimension of the arrays
            ReDim Preserve HSRW(intCounter), HSHW(intCounter), HSNr(intCounter), strHSName(intCounter)

            HSNr(intCounter) = Integer.Parse(line(0))
            strHSName(intCounter) = line(1)
            HSRW(intCounter) = Double.Parse(line(2))    'rechtswert
            HSHW(intCounter) = Double.Parse(line(3))    'hochwert

            ' Calculates the Minimum Absolut Value between the HSRW, HSHW and the Input Coordinates dblRW, dblHW
            trdAktuell = Math.Sqrt((HSRW(intCounter) - Parameter.dblRW) ^ 2 + (HSHW(intCounter) - Parameter.dblHW) ^ 2)

            'initializing Minimum
            If bFirst Then
                trdMin = trdAktuell
                bFirst = False
            End If

            'Write the settings for the new minimum
            If trdAktuell <= trdMin Then
                trdMin = trdAktuell
                intMinRow = intCounter
            End If

            intCounter = intCounter + 1
        Loop Until sr.Peek() = -1

        Parameter.intHSID = HSNr(intMinRow)
        Parameter.strHSName = strHSName(intMinRow)
        sr.Close()

        readStation = True
    End Function

    ''' <summary>
    ''' Reads the weighting-class frequencies. For each VK class and weather pattern there are four
    ''' PK blocks, each a label, 14 range rows of seven class values and a blank line. That is 134
    ''' lines without bWL and 1063 with it.
    ''' </summary>
    Public Function readWFParam(ByRef srInput As StreamReader, ByRef Parameter As structParam, ByVal JZ As Short, Optional ByVal bWL As Boolean = False) As Boolean
        Dim VK As Integer, PK As Integer, Ende As Integer, WFK As Integer, j As Integer
        Dim intMaxWL As Integer = 0
        Dim dblLine As String
        Dim arrRow() As String

        ' Reading the file
        srInput.ReadLine() ' Skip the first line
        srInput.ReadLine() 'Skip the second line of the File

        If bWL Then
            intMaxWL = 7
            srInput.ReadLine() 'skipping lines with windcover headings
            srInput.ReadLine()
            srInput.ReadLine()
        End If

        For VK = 0 To 1 'reading two volume classes
            dblLine = srInput.ReadLine 'Skipping Monate-line
            For j = 0 To intMaxWL
                If bWL Then
                    dblLine = srInput.ReadLine() 'Skipping Windrichtungs-line
                End If
                For PK = 0 To 3 ' Reading all four PKs
                    dblLine = srInput.ReadLine() 'Skip PK-line
                    For Ende = 0 To 13 ' Reading the Daten in Wahrscheinlichkeitsunterbereichs-Spalten
                        arrRow = Split(srInput.ReadLine, ";") 'Reading the next row in the file
                        For WFK = 0 To 6
                            Parameter.dblWF(WFK, VK, j, PK, Ende, JZ) = Double.Parse(arrRow(WFK))
                        Next WFK
                    Next Ende
                    dblLine = srInput.ReadLine() 'reading blankrow
                Next PK
                dblLine = srInput.ReadLine() 'reading blank row
            Next j
        Next VK

        readWFParam = True
    End Function

    ''' <summary>
    ''' Reads the number of weighting classes per VK, pattern and PK: one row of four values, then a
    ''' skipped line. That is 8 lines without bWL and 53 with it.
    ''' </summary>
    Public Function readWFClasses(ByRef srInput As StreamReader, ByRef Parameter As structParam, ByVal JZ As Short, Optional ByVal bWL As Boolean = False) As Boolean
        Dim VK As Integer, PK As Integer, j As Integer
        Dim intMaxWL As Integer = 0
        Dim arrRow() As String

        'Setting the number of windcovers
        If bWL Then
            intMaxWL = 7
        End If

        srInput.ReadLine() 'reading two lines without information
        srInput.ReadLine()
        If bWL Then
            srInput.ReadLine() 'reading headings for windcover
        End If

        For VK = 0 To 1 'reading two volume classes
            srInput.ReadLine() 'skipping Monate-line
            For j = 0 To intMaxWL
                arrRow = Split(srInput.ReadLine(), ";") 'reading the wind number into an array
                For PK = 0 To 3 ' Reading all four PKs
                    Parameter.intWF1KN(VK, j, PK, JZ) = Integer.Parse(arrRow(PK)) ' Reading and checking the last line in WFx-scalings
                Next PK
                srInput.ReadLine() 'skip PKRow
                If bWL Then srInput.ReadLine() 'skipping blank line
            Next j
        Next VK

        readWFClasses = True
    End Function

    ''' <summary>
    ''' The path has the form \Stationen_Parameter\[WL_]&lt;station&gt;_Parameter_Sommer.txt, or
    ''' _Winter.txt when JZ is 1.
    ''' </summary>
    Public Function streamParam(ByVal bWLSpec As Boolean, ByVal strStatName As String, ByVal JZ As Short) As FileStream
        Dim strPath As String = getDirectory(strConstPathParam)

        If bWLSpec Then strPath = strPath & "WL_"
        strPath = strPath & strStatName & "_Parameter"
        If JZ = 0 Then strPath = strPath & "_Sommer" Else strPath = strPath & "_Winter"
        strPath = strPath & ".txt"

        streamParam = streamInput(strPath, "")

    End Function

    ''' <summary>
    ''' Writes all tables to Logs\Parameterlog.txt, grouped by half year, VK, weather pattern and
    ''' PK. All eight patterns appear only when bScenario is set.
    ''' </summary>
    Public Sub printParameterMatrix(ByRef Parameter As structParam, ByRef bScenario As Boolean)
        Dim strText As String, strPath As String
        Dim i, j, k, l, m, n, shtMAX, o, p As Integer
        Dim sbString As New System.Text.StringBuilder

        If bScenario Then
            shtMAX = 7
        Else
            shtMAX = 0
        End If

        For i = 0 To 1 'Halfyears
            If i = 0 Then sbString.Append("[Sommerhalbjahr]" & vbNewLine) Else sbString.Append("[Winterhalbjahr]" & vbNewLine)
            For j = 0 To 1 'RRAvg
                If j = 0 Then sbString.Append(";[BelowMean]" & vbNewLine) Else sbString.Append(";[AboveMean]" & vbNewLine)
                For k = 0 To shtMAX 'WL
                    If bScenario Then sbString.Append(";;[Zirkulationsmuster " & k & "]" & vbNewLine)
                    For l = 0 To 3 'PK
                        Select Case l
                            Case 0
                                sbString.Append(";;;[Starting]" & vbNewLine)
                            Case 1
                                sbString.Append(";;;[Enclosed]" & vbNewLine)
                            Case 2
                                sbString.Append(";;;[Ending]" & vbNewLine)
                            Case 3
                                sbString.Append(";;;[Isolated]" & vbNewLine)
                        End Select

                        'Div1PKX
                        sbString.Append(";;;")
                        For m = 0 To Parameter.dblDivBF3.GetUpperBound(0)
                            sbString.Append(";" & Parameter.dblDivBF3(m, j, k, l, 0, i))
                        Next m
                        sbString.Append(vbNewLine)

                        'Div2
                        For n = 0 To 3
                            ' Row n = 0 is never filled by readDivParam, so it prints as zeros.
                            sbString.Append(";;;")
                            For p = 0 To Parameter.dblDivBF2.GetUpperBound(0)
                                sbString.Append(";" & Parameter.dblDivBF2(p, j, k, l, n, i))
                            Next p
                            sbString.Append(vbNewLine)
                        Next n

                        ' Inserting Weibullparameters
                        sbString.Append(vbNewLine & ";;;;[Weibullparameter]" & vbNewLine)
                        sbString.Append(";;;;KE1WF1;KE1WF2.1;KE1WF2.2;KE1WF2.3;KE1WF2.4;KE1WF2.5;KE1WF2.6;KE1WF2.7;KE1xxo;KE1xox;KE1oxx;KE2;KE3;KE4" & vbNewLine)
                        For m = 0 To 1
                            sbString.Append(";;;")
                            For n = 0 To Parameter.dblWeibull.GetUpperBound(4)
                                sbString.Append(";" & Parameter.dblWeibull(m, j, k, l, n, i))
                            Next n
                            sbString.Append(vbNewLine)
                        Next m

                        'Inserting WF-Frequency-Matrix
                        sbString.Append(vbNewLine & ";;;;[WF-Häufigkeiten]" & vbNewLine)
                        For o = 0 To 13
                            sbString.Append(";;;")
                            For p = 0 To 6
                                sbString.Append(";" & Parameter.dblWF(p, j, k, l, o, i))
                            Next p
                            sbString.Append(vbNewLine)
                        Next o
                        sbString.Append(vbNewLine)
                    Next l
                Next k
            Next j
        Next i

        strText = sbString.ToString()

        strPath = getDirectory(strConstPathLogs) & "Parameterlog.txt"
        writeData(strPath, strText, True)

    End Sub

    ''' <summary>
    ''' VK is ByRef, so the switch reaches rndDiv and its caller.
    ''' </summary>
    Private Function checkRetry(ByRef dblSum As Double, ByRef VK As Short) As Boolean
        'checks if the algorithmus can retry the selection of DIV or WF1-Class
        'returns true if the algorithm can be restartzed
        'returns false else
        'changes the VK if it returns true
        If dblSum <= 0 Then
            Select Case VK
                Case 0
                    VK = 1
                Case 1
                    VK = 0
            End Select

            Return True

        Else
            Return False
        End If

    End Function
End Module

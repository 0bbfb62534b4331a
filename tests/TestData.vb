Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes the files that the jobs read into the program's folders, and reads the parameter files
''' back as startDisagg does. All tests share the program's folder, so they run one at a time.
''' </summary>
Friend Module TestData

    Friend Function programPath(ByVal strFolder As String) As String
        Return Kalibrator.getDirectory("\" & strFolder & "\")
    End Function

    Friend Sub writeDB(ByVal strDB As String, ByVal strSql As String)
        File.WriteAllText(programPath("Data") & strDB, strSql)
    End Sub

    ''' <summary>One day of a _Tage file, hour 0 of the day to hour 15 of the next; arrRain holds index, value pairs.</summary>
    Friend Function tageDay(ByVal dtDay As Date, ByVal ParamArray arrRain() As Double) As String
        Dim dblHours(39) As Double
        Dim sb As New Text.StringBuilder
        For i As Integer = 0 To arrRain.Length - 1 Step 2
            dblHours(CInt(arrRain(i))) = arrRain(i + 1)
        Next
        For i As Integer = 0 To 39
            sb.Append(dtDay.AddDays(i \ 24).ToString("yyyyMMdd") & ";" & (i Mod 24) & ";" & CStr(dblHours(i)) & vbCrLf)
        Next
        Return sb.ToString
    End Function

    ''' <summary>Writes Stationen_Tage\strStation_Tage.txt with a header, a blank line and the days.</summary>
    Friend Function writeTage(ByVal strStation As String, ByVal ParamArray strDays() As String) As String
        Dim strPath As String = programPath("Stationen_Tage") & strStation & "_Tage.txt"
        File.WriteAllText(strPath, "Kopf" & vbCrLf & vbCrLf & String.Concat(strDays))
        Return strPath
    End Function

    Friend Function callPrivate(ByVal tModule As Type, ByVal strName As String, ByVal ParamArray args() As Object) As Object
        Return tModule.GetMethod(strName, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    Friend Function newParameter() As Disaggregator.structParam
        Dim args() As Object = {New Disaggregator.structParam}
        callPrivate(GetType(Disaggregator), "initParamStruct", args)
        Return CType(args(0), Disaggregator.structParam)
    End Function

    ''' <summary>Reads both parameter files of a station with the readers, in startDisagg's order.</summary>
    Friend Function readParameters(ByVal strStation As String, ByVal bWL As Boolean) As Disaggregator.structParam
        Dim Parameter As Disaggregator.structParam = newParameter()
        For I As Short = 0 To 1
            Using srParam As New StreamReader(Disaggregator.streamParam(bWL, strStation, I))
                Assert.True(Disaggregator.readDivParam(srParam, Parameter, I, bWL) And Disaggregator.readRRAvg(srParam, Parameter, I, bWL) And
                    Disaggregator.readWFParam(srParam, Parameter, I, bWL) And Disaggregator.readWFClasses(srParam, Parameter, I, bWL))
            End Using
        Next
        Return Parameter
    End Function

End Module

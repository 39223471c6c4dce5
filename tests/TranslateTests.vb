''' <summary>
''' Each test does the host's part: it writes a small Accutech CSV, sets the members the plug-in
''' inherits and calls Translate.
''' </summary>
Public Class TranslateTests
    Implements IDisposable

    Private Const Header As String = "Bal#,Desc.,GeoName,Nominal,PosTol,NegTol,"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary folder, and
    ''' Dispose deletes it. Because the file path is part of each stored key, tests cannot see each
    ''' other's entries in the shared store that StoredMeasurements reads, even though each test
    ''' reuses file names such as nominal.csv.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory("accutech").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Function WriteCsv(name As String, ParamArray lines() As String) As String
        Dim path = IO.Path.Combine(Folder, name)
        IO.File.WriteAllLines(path, lines)
        Return path
    End Function

    Private Function Translate(path As String, nominal As Integer, Optional reference() As Dcs_DataPullSessionInfo.MEASTYPE = Nothing,
                               Optional ruleId As Integer = 2) As (Result As Integer, Samples As Dcs_DataPullSession_ChildInfo())
        ' The log goes next to the input as path & ".log". The unreadable-file test reads
        ' empty.csv.log from this name.
        Dim plugin As New dgDATAPAGE_ACCUTECH_Plugin With {.FileName = path, ._strOrigFileName = path, .LogFile = path & ".log",
                                                        ._ValidationRule_ID = ruleId}
        plugin.defHeader.IsNominal = nominal
        plugin._HeaderRec.IsNominal = nominal
        ' When no reference is passed, the plug-in keeps its inherited default, a one-element
        ' array holding Nothing.
        If reference IsNot Nothing Then plugin._ValidMeasArray = reference
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        Dim result = plugin.Translate(samples)
        Return (result, samples)
    End Function

    ''' <summary>
    ''' Loads the reference nominals of features HOLE1 (X, Y, VECTOR) and PIN2 (Z) and reads them
    ''' back as the host hands them in.
    ''' </summary>
    Private Function LoadNominals() As Dcs_DataPullSessionInfo.MEASTYPE()
        ' After the six fixed columns, the header names one sample column, N1. That name becomes
        ' the sequence number StoredMeasurements is keyed by.
        Dim path = WriteCsv("nominal.csv", Header & "N1", "1,HOLE1X,X,10,0.5,0.3,10", "2,HOLE1Y,Y,20,0.5,0.5,20",
                            "3,HOLE1V,VECTOR,0,0.2,0.2,0", "4,PIN2Z,Z,5,0.1,0.1,5")
        Dim load = Translate(path, 1)
        Assert.Equal(1, load.Samples(0).Status)
        Return dgBASE_TRANS_Plugin.StoredMeasurements(path, "N1")
    End Function

    <Fact>
    Public Sub ActualLoadChecksEverySampleAgainstTheNominals()
        Dim nominals = LoadNominals()
        Dim lines = {Header & "S1,S2", "1,HOLE1X,X,10,0.5,0.3,10.1,11", "2,HOLE1Y,Y,20,0.5,0.5,19.8,20",
                     "3,HOLE1V,VECTOR,0,0.2,0.2,0.1,0", "9,NOTE1,TEXT,1,1,1,1,1", "4,PIN2Z,Z,5,0.1,0.1,5,5"}
        Dim path = WriteCsv("actual.csv", lines)

        ' S2's HOLE1X actual of 11 is outside 10.5 (10+0.5) and 9.7 (10-0.3). S2's other three
        ' features are within tolerance, so its in-spec figure is 3 of 4 = 75. All four of S1's
        ' actuals are within tolerance, giving 100.
        Dim load = Translate(path, 0, nominals)

        ' The TEXT row NOTE1 is not among the four features read or loaded, and the result matches
        ' that count of four.
        Assert.Equal(4, load.Result)
        Assert.Equal(2, load.Samples.Length)
        For Each sample In load.Samples
            Assert.Equal((1, 4, 4, "Actual", "Valid", 100.0, 100.0), (sample.Status, sample.FeaturesRead, sample.FeaturesLoaded,
                         sample.LoadType, sample.FileFormatValidity, sample.PercentFeatureMatch, sample.PercentProximityMatch))
        Next
        Assert.Equal(100.0, load.Samples(0).PercentInSpecMatch)
        Assert.Equal(75.0, load.Samples(1).PercentInSpecMatch)
        Dim stored = dgBASE_TRANS_Plugin.StoredMeasurements(path, "S2")
        Assert.Equal({"HOLE1 X", "HOLE1 Y", "HOLE1 V", "PIN2 Z"}, stored.Select(Function(m) m.MeasName & " " & m.MeasDir))
        ' The expected values come from HOLE1X's row: udl = 10 + PosTol 0.5, ldl = 10 - NegTol
        ' 0.3, and actl is S2's column value, 11.
        Assert.Equal({10, 10.5, 9.7, 11}, {stored(0).nom, stored(0).udl, stored(0).ldl, stored(0).actl})
        For Each hole In stored.Take(3)
            ' All three HOLE1 measurements are expected to carry the feature's X and Y nominals
            ' (10, 20) as coordinates, while PIN2 only has Z = 5.
            Assert.Equal({10.0, 20, 0}, {hole.xnom, hole.ynom, hole.znom})
        Next
        Assert.Equal({0.0, 0, 5}, {stored(3).xnom, stored(3).ynom, stored(3).znom})
        ' Eight lines are expected: four measurements for each of two samples, appended to the
        ' same .ACTL file.
        Assert.Equal(8, IO.File.ReadAllLines(path & ".ACTL").Length)

        Dim ruleOne = WriteCsv("rule1.csv", lines)
        ' With validation rule 1, the sample still loads, but no .ACTL file is expected.
        Assert.Equal(1, Translate(ruleOne, 0, nominals, ruleId:=1).Samples(0).Status)
        Assert.False(IO.File.Exists(ruleOne & ".ACTL"))
    End Sub

    <Fact>
    Public Sub NominalLoadSkipsValidationAndWritesTheNomFile()
        Dim path = WriteCsv("nominal.csv", Header & "N1", "1,HOLE1X,X,10,0.5,0.3,99", "2,HOLE1Y,Y,20,0.5,0.5,20")

        Dim otherFeature = New Dcs_DataPullSessionInfo.MEASTYPE With {.MeasName = "OTHER", .MeasDir = "X"}

        ' The only reference feature matches nothing in the file, yet the sample loads with status
        ' 1. This shows that a nominal load does no validation against the reference.
        Dim load = Translate(path, 1, {otherFeature})

        Assert.Equal(2, load.Result)
        Assert.Equal((1, 2, "Nominal"), (load.Samples(0).Status, load.Samples(0).FeaturesLoaded, load.Samples(0).LoadType))
        Assert.Equal({"N1,HOLE1,X,10,10.5,9.7,99,10,20,0", "N1,HOLE1,Y,20,20.5,19.5,20,10,20,0"}, IO.File.ReadAllLines(path & ".NOM"))
        Assert.Contains("DCSTRANS_DATAPAGE_GA;v.1.0.0", IO.File.ReadAllLines(path & ".log"))
    End Sub

    <Fact>
    Public Sub FailedValidationIsNotExportedAndALaterGoodSampleStillLoads()
        Dim nominals = LoadNominals()
        ' S2's actuals lie about 100 units from their nominals, so only S2 is expected to fail the
        ' proximity check, with status -3. S3 still loads all four features.
        Dim farOff = WriteCsv("faroff.csv", Header & "S1,S2,S3", "1,HOLE1X,X,10,0.5,0.3,10,110,10", "2,HOLE1Y,Y,20,0.5,0.5,20,120,20",
                              "3,HOLE1V,VECTOR,0,0.2,0.2,0,100,0", "4,PIN2Z,Z,5,0.1,0.1,5,105,5")
        ' BOLT1 is absent from the reference nominals, so this file is expected to fail name
        ' validation with -2.
        Dim unknown = WriteCsv("unknown.csv", Header & "S1", "1,BOLT1X,X,10,0.5,0.3,10", "2,BOLT1Y,Y,20,0.5,0.5,20")

        Dim proximity = Translate(farOff, 0, nominals)
        Dim names = Translate(unknown, 0, nominals)

        Assert.Equal({1, -3, 1}, proximity.Samples.Select(Function(s) s.Status))
        Assert.EndsWith("Failed Proximity Validation.", proximity.Samples(1).ReportSentMessage)
        Assert.Equal((0, 4), (proximity.Samples(1).FeaturesLoaded, proximity.Samples(2).FeaturesLoaded))
        Assert.Null(dgBASE_TRANS_Plugin.StoredMeasurements(farOff, "S2"))
        Assert.NotNull(dgBASE_TRANS_Plugin.StoredMeasurements(farOff, "S3"))
        Assert.Equal(-2, names.Result)
        Assert.Equal(-2, names.Samples(0).Status)
        Assert.EndsWith("Failed MeasName Validation.", names.Samples(0).ReportSentMessage)
        Assert.Null(dgBASE_TRANS_Plugin.StoredMeasurements(unknown, "S1"))
    End Sub

    <Fact>
    Public Sub UnreadableFilesReturnMinus9AndUnreadableValuesGiveTheirSampleMinus9()
        Dim nominals = LoadNominals()
        ' This header lacks PosTol and NegTol, so the whole file is expected to be rejected with
        ' -9 and no sample array.
        Dim wrongHeader = Translate(WriteCsv("wrong.csv", "Bal#,Desc.,GeoName,Nominal,S1", "1,HOLE1X,X,10,10"), 0, nominals)
        Dim headerOnly = Translate(WriteCsv("empty.csv", Header & "S1"), 0, nominals)
        Dim missing = Translate(IO.Path.Combine(Folder, "missing.csv"), 0, nominals)
        ' Only S1 has an unreadable value, so only S1 should get -9 while S2 loads. The trailing
        ' empty line must not spoil the load.
        Dim notANumber = Translate(WriteCsv("nan.csv", Header & "S1,S2", "1,HOLE1X,X,10,0.5,0.3,abc,10", ""), 0, nominals)

        Assert.Equal((-9, -9, -9), (wrongHeader.Result, headerOnly.Result, missing.Result))
        Assert.Null(wrongHeader.Samples)
        Assert.Contains("NO DATA FOUND", IO.File.ReadAllLines(IO.Path.Combine(Folder, "empty.csv.log")))
        Assert.Equal({-9, 1}, notANumber.Samples.Select(Function(s) s.Status))
        Assert.StartsWith("File could not be read", notANumber.Samples(0).ReportSentMessage)
    End Sub

    <Fact>
    Public Sub TheSameFileLoadedTwiceIsAPossibleDuplicate()
        Dim nominals = LoadNominals()
        Dim path = WriteCsv("actual.csv", Header & "S1", "1,HOLE1X,X,10,0.5,0.3,10", "2,HOLE1Y,Y,20,0.5,0.5,20")
        Assert.Equal(1, Translate(path, 0, nominals).Samples(0).Status)

        ' The same path and sequence number are already stored, so ExportData's add fails and
        ' returns 0. The result and status are then expected to be 0.
        Dim again = Translate(path, 0, nominals)

        Assert.Equal((0, 0), (again.Result, again.Samples(0).Status))
        Assert.Contains("Possible duplicate file", again.Samples(0).ReportSentMessage)
    End Sub
End Class

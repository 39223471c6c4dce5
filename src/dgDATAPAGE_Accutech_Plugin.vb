' Turns a comma-separated measurement report into one child session record per sample column and
' exports each record's measurements. The file is read twice: the first pass checks the header and
' counts lines and sample columns, and the second pass loads every field into a grid. For each
' sample, the X, Y, Z and VECTOR rows become measurements. Each gets nominal coordinates shared
' across rows with the same feature name, then it is checked against the reference measurements in
' _ValidMeasArray. It is passed to ExportData and, depending on the load type and validation rule,
' also to ExportData_DB2CSV.
Imports dcsGrabEngNET.dcs_timer
Imports dgBASE_TRANS
Imports ErrorsAndEvents


Public Class dgDATAPAGE_ACCUTECH_Plugin : Inherits dgBASE_TRANS.dgBASE_TRANS_Plugin
    ''' <summary>
    ''' SampleArray is passed ByRef because the translator grows it with ReDim Preserve, one element
    ''' per sample, so the caller receives the resized array.
    ''' </summary>
    Public Overrides Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
        Return DCSTRANS_DATAPAGE_GA(SampleArray)
    End Function

    ''' <summary>
    ''' Pairs a measurement with its data row number so the list can be sorted by name for grouping
    ''' and then sorted back into file order.
    ''' </summary>
    Private Class meas_with_index
        Inherits Dcs_DataPullSessionInfo.MEASTYPE
        ''' <summary>
        ''' Row index in the data grid, starting at 1 for the first row after the header;
        ''' compareindex sorts on it.
        ''' </summary>
        Public Index As Integer
    End Class

    ''' <summary>
    ''' Returns the errorId of the last sample handled; per-sample results, messages and statuses
    ''' are written into SampleArray.
    ''' </summary>
    Private Function DCSTRANS_DATAPAGE_GA(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
        Dim strTRANS_VERSION As String = "1.0.0"
        Dim strAPPVERSION As String = "DCSTRANS_DATAPAGE_GA;v." & strTRANS_VERSION
        dcs_Stdio.AddStatusLog(strAPPVERSION, LogFile, 0)

        ' A measurement passes proximity when its actual value differs from the reference nominal
        ' by less than 30.
        Dim DBLPROXIMITY_LIMIT As Double = 30.0
        ' Minimum percentages a sample must reach; the checks run feature match first, then
        ' proximity, then in-spec.
        Dim DBLPROXIMITY_PERCENT As Double = 80.0
        Dim DBLFEATMATCH_PERCENT As Double = 80.0
        Dim DBLINSPEC_PERCENT As Double = 0.0
        Dim bln_IsNOMINAL As Boolean = False
        ' Validation is skipped for nominal loads and when there is no reference measurement to
        ' compare against.
        If defHeader.IsNominal = 1 Or _ValidMeasArray(0) Is Nothing Then
            bln_IsNOMINAL = True
        End If

        Dim intNumFeatureMatch As Integer = 0
        Dim intNumInSpecMatch As Integer = 0
        Dim intNumProximityMatch As Integer = 0
        Dim errorId As Long
        Dim strSampleID As String

        'if the combined file option is set our starting point is the same for every
        'sample file we process...
        Dim blnFIRSTTIMEFLAG As Boolean
        Dim strLINE As String
        ' Passed unchanged to every ExportData call for this file.
        blnFIRSTTIMEFLAG = defHeader.defSINGLEOUTFILE
        strLINE = ""

        Dim defmeasArray() As Dcs_DataPullSessionInfo.MEASTYPE
        Dim FEATValid As Integer

        Dim sermeasArray As New System.Collections.Generic.List(Of meas_with_index)
        Dim strCURFILENAME As String
        ' Slashes are turned into backslashes only to find the last separator. The replacement
        ' keeps the length, so the index also fits the original name, e.g. "a/b\c.csv" gives
        ' "c.csv".
        strCURFILENAME = _strOrigFileName.Substring(Replace(_strOrigFileName, "/", "\").LastIndexOf("\") + 1)

        Dim strSeqNosTemp() As String
        ' Placeholder holding one empty entry until the header line supplies the real sample IDs.
        strSeqNosTemp = {""}

        ' Starts at -1 so the first line read gets index 0, the header.
        Dim idxLINE As Integer = -1
        Dim intNumSamples As Integer = 0
        Dim intNumFields As Integer = 0

        'LAST WRITE VALUE IS WHAT WE WANT TO STORE TO THE DB AS THE
        'MEAS DATE/TIME
        Dim datMEASDateTIME As DateTime = System.IO.File.GetLastWriteTime(FileName)

        Try
            Using ReadHDRFile As New System.IO.StreamReader(FileName)
                ' First pass: counts lines through idxLINE and parses only the header line.
                Do While ReadHDRFile.EndOfStream = False
                    Try
                        strLINE = ReadHDRFile.ReadLine
                        idxLINE = idxLINE + 1
                        If idxLINE = 0 Then
                            ' This prefix must stay identical to the one cut off two lines below.
                            ' If the header does not match, the exception is caught by the inner
                            ' handler, intNumSamples stays 0, and the run stops at the "NO DATA
                            ' FOUND" check.
                            If strLINE.StartsWith("Bal#,Desc.,GeoName,Nominal,PosTol,NegTol,") = False Then _
                                Throw New ApplicationException("HEADERS DO NOT MATCH SPECIFICATION FOR TRANSLATOR.")
                            intNumFields = strLINE.Split(",").GetLength(0)
                            ' Every header field after the six fixed columns is a sample ID.
                            ' Example: "...,NegTol,S1,S2" gives {"S1","S2"} and intNumSamples 2. A
                            ' trailing comma adds an empty sample.
                            strSeqNosTemp = strLINE.Substring("Bal#,Desc.,GeoName,Nominal,PosTol,NegTol,".Length).Split(",")
                            intNumSamples = strSeqNosTemp.GetLength(0)
                        End If
                    Catch err As Exception
                    End Try
                Loop
            End Using

            ' After the first pass idxLINE is the index of the last line, so 0 means the
            ' file holds only the header.
            If intNumSamples = 0 Or idxLINE = 0 Then
                Throw New ApplicationException("NO DATA FOUND")
            End If

            ' VB array bounds are upper bounds, so the grid has rows 0 to idxLINE and one spare
            ' column beyond the header's field count.
            Dim ACCUTECH_CSV_DATARECORDS(idxLINE, intNumFields) As String

            Dim idxROW As Integer = -1


            Using ReadDATAFile As New System.IO.StreamReader(FileName)
                Do While ReadDATAFile.EndOfStream = False
                    Try
                        strLINE = ReadDATAFile.ReadLine
                        idxROW = idxROW + 1
                        ' Second pass: row 0 is the header again, and data rows follow at the same
                        ' indexes counted in the first pass.
                        Dim ACCUTECH_CSV_DATARECORD As String() = strLINE.Split(",")
                        Dim idxCOL As Integer = -1
                        For Each strFIELD In ACCUTECH_CSV_DATARECORD
                            idxCOL = idxCOL + 1
                            ' A row with more fields than the grid's width throws here. The inner
                            ' handler swallows it, leaving the fields already stored, and short
                            ' rows leave their remaining cells Nothing.
                            ACCUTECH_CSV_DATARECORDS(idxROW, idxCOL) = strFIELD
                        Next
                    Catch err As Exception
                    End Try
                Loop
            End Using

            ' One child record per sample column; sample k reads its actual values from grid
            ' column 6 + k.
            For idxSEQNUM = 0 To intNumSamples - 1

                Try

                    ' Grows the caller's array by one element while keeping the earlier samples.
                    ReDim Preserve SampleArray(idxSEQNUM)
                    SampleArray(idxSEQNUM) = New Dcs_DataPullSession_ChildInfo

                    SampleArray(idxSEQNUM).TranslationStartDateTime = Now
                    SampleArray(idxSEQNUM).TranslationEndDateTime = Now
                    ' Stays "Invalid" unless at least one X, Y, Z or VECTOR row is found for this
                    ' sample.
                    SampleArray(idxSEQNUM).FileFormatValidity = "Invalid"
                    SampleArray(idxSEQNUM).DPSessionParentID = _Sessionid
                    SampleArray(idxSEQNUM).InitChild(ConnString)
                    ' LoadType comes from _HeaderRec, while the nominal checks below use
                    ' defHeader.
                    If _HeaderRec.IsNominal = 1 Then
                        SampleArray(idxSEQNUM).LoadType = "Nominal"
                    Else
                        SampleArray(idxSEQNUM).LoadType = "Actual"
                    End If
                    SampleArray(idxSEQNUM).S_DateTime = datMEASDateTIME
                    SampleArray(idxSEQNUM).S_SequenceNumber = strSeqNosTemp(idxSEQNUM)
                    strSampleID = strSeqNosTemp(idxSEQNUM)

                    sermeasArray.Clear()

                    ' Skips row 0, the header, and scans every data row for this sample.
                    For idxSENSE = 1 To idxLINE
                        ' GeoName is compared trimmed and upper-cased, so rows of any other
                        ' geometry type are ignored.
                        Select Case Trim(ACCUTECH_CSV_DATARECORDS(idxSENSE, 2)).ToUpper
                            Case "X", "Y", "Z", "VECTOR"

                                Dim SEREM_MEASUREMENT_INDEXED As New meas_with_index
                                SEREM_MEASUREMENT_INDEXED.Index = idxSENSE
                                SEREM_MEASUREMENT_INDEXED.MeasName = ACCUTECH_CSV_DATARECORDS(idxSENSE, 1).Trim
                                SEREM_MEASUREMENT_INDEXED.MeasDir = ACCUTECH_CSV_DATARECORDS(idxSENSE, 2).Trim
                                ' Drops the last character of Desc. and trims, so rows named
                                ' "HOLE1 X" and "HOLE1 Y" both become "HOLE1". An empty Desc.
                                ' throws here and the sample is marked -9.
                                SEREM_MEASUREMENT_INDEXED.MeasName = SEREM_MEASUREMENT_INDEXED.MeasName.Substring(0, SEREM_MEASUREMENT_INDEXED.MeasName.Length - 1).Trim
                                ' Stores an upper-case VECTOR direction as "V"; X, Y and Z keep
                                ' their trimmed text.
                                If SEREM_MEASUREMENT_INDEXED.MeasDir = "VECTOR" Then SEREM_MEASUREMENT_INDEXED.MeasDir = "V"
                                SEREM_MEASUREMENT_INDEXED.nom = ACCUTECH_CSV_DATARECORDS(idxSENSE, 3).Trim
                                ' The upper limit adds PosTol to the nominal and the lower limit
                                ' subtracts NegTol, so both tolerance columns are read as
                                ' magnitudes.
                                SEREM_MEASUREMENT_INDEXED.udl = SEREM_MEASUREMENT_INDEXED.nom + ACCUTECH_CSV_DATARECORDS(idxSENSE, 4).Trim
                                SEREM_MEASUREMENT_INDEXED.ldl = SEREM_MEASUREMENT_INDEXED.nom - ACCUTECH_CSV_DATARECORDS(idxSENSE, 5).Trim
                                SEREM_MEASUREMENT_INDEXED.actl = ACCUTECH_CSV_DATARECORDS(idxSENSE, 6 + idxSEQNUM).Trim
                                sermeasArray.Add(SEREM_MEASUREMENT_INDEXED)

                        End Select
                    Next

                    Dim Xnom2 As Double = 0
                    Dim Ynom2 As Double = 0
                    Dim Znom2 As Double = 0
                    Dim thisMeasName As String = ""
                    Dim MeasName2 As String = ""

                    ' Sorting by name makes all rows of one feature adjacent, which the grouping
                    ' walk below depends on.
                    sermeasArray.Sort(AddressOf comparemeasname)

                    ' Walks the sorted rows, gathering the X, Y and Z nominals of the current name
                    ' group, and writes them back when the name changes.
                    For Each thisMeas As meas_with_index In sermeasArray

                        thisMeasName = thisMeas.MeasName

                        If MeasName2 = "" Then
                            MeasName2 = thisMeasName
                        End If

                        ' A new name closes the previous group. Every row of that group gets the
                        ' gathered coordinates, and the inner scan stops at the first row past the
                        ' group because the list is sorted.
                        If thisMeasName <> MeasName2 Then
                            Dim foundGroup As Integer = -1
                            For Each thismeas2 As meas_with_index In sermeasArray
                                If thismeas2.MeasName = MeasName2 Then
                                    foundGroup = 1
                                    thismeas2.xnom = Xnom2
                                    thismeas2.ynom = Ynom2
                                    thismeas2.znom = Znom2
                                End If
                                If thismeas2.MeasName <> MeasName2 And foundGroup = 1 Then
                                    Exit For
                                End If
                            Next

                            ' An axis with no row in the next group stays 0. For example, HOLE1
                            ' with only X 10 and Y 20 gets xnom 10, ynom 20 and znom 0 on every
                            ' HOLE1 row.
                            Xnom2 = 0
                            Ynom2 = 0
                            Znom2 = 0
                            MeasName2 = thisMeasName
                        End If

                        ' Only X, Y and Z rows contribute nominals; "V" rows only receive the
                        ' group's coordinates.
                        Select Case thisMeas.MeasDir.ToUpper
                            Case "X"
                                Xnom2 = thisMeas.nom
                            Case "Y"
                                Ynom2 = thisMeas.nom
                            Case "Z"
                                Znom2 = thisMeas.nom
                        End Select
                    Next

                    ' The walk above never closes the last group, so this loop writes the final
                    ' gathered coordinates to it.
                    For Each thismeas2 As meas_with_index In sermeasArray
                        If thismeas2.MeasName = thisMeasName Then
                            thismeas2.xnom = Xnom2
                            thismeas2.ynom = Ynom2
                            thismeas2.znom = Znom2
                        End If
                    Next

                    ' Restores file row order so the exported measurements follow the source file.
                    sermeasArray.Sort(AddressOf compareindex)

                    If sermeasArray.Count > 0 Then

                        ' Copies into plain MEASTYPE objects for ExportData; fields not set from
                        ' the file keep the values of a new MEASTYPE.
                        ReDim defmeasArray(sermeasArray.Count - 1)
                        For i = 0 To sermeasArray.Count - 1
                            defmeasArray(i) = New Dcs_DataPullSessionInfo.MEASTYPE

                            defmeasArray(i).actl = sermeasArray(i).actl
                            defmeasArray(i).area = sermeasArray(i).area
                            defmeasArray(i).description = sermeasArray(i).description
                            defmeasArray(i).ldl = sermeasArray(i).ldl
                            defmeasArray(i).udl = sermeasArray(i).udl
                            defmeasArray(i).nom = sermeasArray(i).nom
                            defmeasArray(i).MeasDir = sermeasArray(i).MeasDir
                            defmeasArray(i).MeasName = sermeasArray(i).MeasName
                            defmeasArray(i).xnom = sermeasArray(i).xnom
                            defmeasArray(i).ynom = sermeasArray(i).ynom
                            defmeasArray(i).znom = sermeasArray(i).znom
                            defmeasArray(i).veci = sermeasArray(i).veci
                            defmeasArray(i).vecj = sermeasArray(i).vecj
                            defmeasArray(i).veck = sermeasArray(i).veck

                        Next

                        SampleArray(idxSEQNUM).FileFormatValidity = "Valid"
                        SampleArray(idxSEQNUM).FeaturesRead = sermeasArray.Count


                        ' Counters and errorId are reset per sample only here, for actual loads
                        ' that have reference data.
                        If bln_IsNOMINAL = False Then
                            intNumFeatureMatch = 0
                            intNumInSpecMatch = 0
                            intNumProximityMatch = 0
                            errorId = 0

                            For i = 0 To UBound(defmeasArray)
                                defmeasArray(i).valid_featmatch = 0
                                defmeasArray(i).valid_proximity = 0
                                defmeasArray(i).valid_InSpec = 0
                                For idxV = 0 To UBound(_ValidMeasArray)
                                    ' Matches on name and direction together, e.g. "HOLE1_X", and
                                    ' stops at the first matching reference entry.
                                    If defmeasArray(i).MeasName & "_" & defmeasArray(i).MeasDir = _ValidMeasArray(idxV).MeasName & "_" & _ValidMeasArray(idxV).MeasDir Then
                                        defmeasArray(i).valid_featmatch = 1
                                        intNumFeatureMatch = intNumFeatureMatch + 1
                                        If Math.Abs(defmeasArray(i).actl - _ValidMeasArray(idxV).nom) < DBLPROXIMITY_LIMIT Then
                                            defmeasArray(i).valid_proximity = 1
                                            intNumProximityMatch = intNumProximityMatch + 1
                                        End If
                                        ' In-spec uses the reference entry's limits, not the
                                        ' limits read from this file.
                                        If (defmeasArray(i).actl <= _ValidMeasArray(idxV).udl And
                                            defmeasArray(i).actl >= _ValidMeasArray(idxV).ldl) Then
                                            defmeasArray(i).valid_InSpec = 1
                                            intNumInSpecMatch = intNumInSpecMatch + 1
                                        End If
                                        Exit For
                                    End If
                                Next
                            Next
                            ' Percentages are taken over all measurements read for this sample.
                            ' For example, with 10 read, 9 matched and 7 within proximity, the
                            ' result is 90% and 70%, so the sample gets -3.
                            FEATValid = sermeasArray.Count

                            SampleArray(idxSEQNUM).NumNominals = _ValidMeasArray.Length
                            SampleArray(idxSEQNUM).PercentFeatureMatch = intNumFeatureMatch / FEATValid * 100
                            SampleArray(idxSEQNUM).PercentInSpecMatch = intNumInSpecMatch / FEATValid * 100
                            SampleArray(idxSEQNUM).PercentProximityMatch = intNumProximityMatch / FEATValid * 100
                            SampleArray(idxSEQNUM).NumFeatureMatch = intNumFeatureMatch
                            SampleArray(idxSEQNUM).NumProximityMatch = intNumProximityMatch
                            SampleArray(idxSEQNUM).NumInSpecMatch = intNumInSpecMatch


                            ' Only the first failing check sets errorId and the message.
                            If SampleArray(idxSEQNUM).PercentFeatureMatch < DBLFEATMATCH_PERCENT Then
                                errorId = -2
                                SampleArray(idxSEQNUM).ReportSentMessage = " SampleID: [" & strSampleID & "] - Failed MeasName Validation."
                            ElseIf SampleArray(idxSEQNUM).PercentProximityMatch < DBLPROXIMITY_PERCENT Then
                                errorId = -3
                                SampleArray(idxSEQNUM).ReportSentMessage = " SampleID: [" & strSampleID & "] - Failed Proximity Validation."
                            ElseIf SampleArray(idxSEQNUM).PercentInSpecMatch < DBLINSPEC_PERCENT Then
                                errorId = -4
                                SampleArray(idxSEQNUM).ReportSentMessage = " SampleID: [" & strSampleID & "] - Failed SpecLimit Validation."
                            End If

                        End If

                        SampleArray(idxSEQNUM).TranslationEndDateTime = Now
                        ' Samples that failed validation with -2 or -3 are not exported.
                        If errorId > -2 Then
                            errorId = ExportData(SampleArray, defmeasArray, SampleArray(idxSEQNUM).S_SequenceNumber, SampleArray(idxSEQNUM).S_DateTime, defHeader, LogFile, OriginalFileName, ConnString, blnFIRSTTIMEFLAG)
                            ' For actual loads, a non-positive ExportData result is reported as a
                            ' possible duplicate; nominal loads get Status 1 whatever is returned.
                            If errorId <= 0 And defHeader.IsNominal = 0 Then
                                SampleArray(idxSEQNUM).ReportSentMessage = " SampleID: [" & strSampleID & "] -Data not inserted to database. Possible duplicate file."
                                SampleArray(idxSEQNUM).Status = errorId
                            Else
                                SampleArray(idxSEQNUM).Status = 1
                            End If
                            ' Nominal loads also write a ".NOM" CSV, and actual loads with
                            ' validation rule 2 or higher write a ".ACTL" CSV, both named after
                            ' the original file.
                            If defHeader.IsNominal = 1 Then
                                ExportData_DB2CSV(SampleArray, defmeasArray, SampleArray(idxSEQNUM).S_SequenceNumber, SampleArray(idxSEQNUM).S_DateTime, defHeader, LogFile, _strOrigFileName, _strOrigFileName & ".NOM")
                            End If
                            If defHeader.IsNominal = 0 And _ValidationRule_ID >= 2 Then
                                ExportData_DB2CSV(SampleArray, defmeasArray, SampleArray(idxSEQNUM).S_SequenceNumber, SampleArray(idxSEQNUM).S_DateTime, defHeader, LogFile, _strOrigFileName, _strOrigFileName & ".ACTL")
                            End If
                            SampleArray(idxSEQNUM).LoadEndDateTime = Now
                            ' Records the value ExportData returned as the loaded feature count.
                            SampleArray(idxSEQNUM).FeaturesLoaded = errorId
                        Else
                            ' Keeps the validation code, -2 or -3, as the sample status.
                            SampleArray(idxSEQNUM).Status = errorId
                        End If

                    End If
                Catch EX As Exception
                    ' A failure in one sample marks only that sample -9 with the file name and
                    ' error text, and the loop moves on to the next sample.
                    SampleArray(idxSEQNUM).TranslationEndDateTime = Now
                    SampleArray(idxSEQNUM).LoadEndDateTime = Now

                    SampleArray(idxSEQNUM).Status = -9
                    SampleArray(idxSEQNUM).ReportSentMessage = "File could not be read:" & FileName & "| error: " & EX.Message & "|" & If(EX.InnerException Is Nothing, "", EX.InnerException.ToString)
                End Try

            Next

        Catch EX As Exception
            ' Reached when the file cannot be opened or holds no data; samples already added to
            ' SampleArray keep their results.
            dcs_Stdio.AddStatusLog(EX.Message, LogFile, 0)
            errorId = -9

        End Try

        ' The return value is the errorId left by the last sample processed, 0 if no sample set it,
        ' or -9 if the file could not be opened or held no data.
        Return errorId
    End Function

    ''' <summary>
    ''' Writes the converted value to num, or 0 when the text is null, empty or cannot be converted
    ''' by CDbl under the current culture; for example "abc" gives 0.
    ''' </summary>
    Private Function text2DoubleOrNull(str As String, ByRef num As Double) As Boolean
        If String.IsNullOrEmpty(str) Then
            num = 0
        Else
            ' ---Convert to double.---
            Try
                Dim d As Double
                d = CDbl(str)
                num = d
            Catch ex As Exception
                num = 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sets xnom, ynom and znom on every list entry whose name, minus its direction suffix, equals
    ''' CURMEASNAME. Returns False for an empty name or an empty list and True otherwise.
    ''' </summary>
    Private Function updateXYZpos(ByVal measList As System.Collections.Generic.List(Of Dcs_DataPullSessionInfo.MEASTYPE), _
    ByVal CURMEASNAME As String, ByVal XNOM As Double, ByVal YNOM As Double, ByVal ZNOM As Double) As Boolean

        If CURMEASNAME = "" Then
            Return False
        End If

        Dim TempMeasName As String = ""


        If measList.Count > 0 Then
            For Each thisMeas As Dcs_DataPullSessionInfo.MEASTYPE In measList
                Select Case thisMeas.MeasDir.ToUpper
                    Case "X", "Y", "Z", "DIAMETER", "VECTOR"
                        ' Every direction except SLOT drops one trailing character, and SLOT drops
                        ' two, e.g. "SLOT1AB" becomes "SLOT1". A name shorter than its suffix
                        ' throws.
                        TempMeasName = thisMeas.MeasName.Substring(0, thisMeas.MeasName.Length - 1)
                    Case "SLOT"
                        TempMeasName = thisMeas.MeasName.Substring(0, thisMeas.MeasName.Length - 2)
                    Case Else
                        TempMeasName = thisMeas.MeasName.Substring(0, thisMeas.MeasName.Length - 1)
                End Select

                ' The entries are objects, so the new coordinates are visible through the caller's
                ' list.
                If TempMeasName = CURMEASNAME Then
                    thisMeas.xnom = XNOM
                    thisMeas.ynom = YNOM
                    thisMeas.znom = ZNOM
                End If

            Next
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Splits on the first character of delim and drops every empty field except the first. For
    ''' example, "a,,b," gives {"a","b"}, while ",a" gives {"","a"}.
    ''' </summary>
    Private Function Split_and_removeconsecdelims(ByVal str As String, ByVal delim As String) As String()
        Dim retArray() As String
        Dim tempArray() As String
        Dim actualentries As Integer
        tempArray = str.Split(CType(delim, Char))
        ' Sized with one spare slot and then cut back to the entries actually kept.
        ReDim retArray(tempArray.Length)
        actualentries = -1
        For idx As Integer = 0 To tempArray.GetUpperBound(0)
            ' The first field is always kept, so an empty input returns a single empty string.
            If idx = 0 Then
                actualentries = actualentries + 1
                retArray(actualentries) = tempArray(idx)
            Else
                If tempArray(idx) <> "" Then
                    actualentries = actualentries + 1
                    retArray(actualentries) = tempArray(idx)
                End If
            End If
        Next
        ReDim Preserve retArray(actualentries)
        Return retArray
    End Function

    ''' <summary>
    ''' Comparer for List.Sort using String.CompareTo, which is culture-sensitive; grouping only
    ''' needs equal names to end up adjacent.
    ''' </summary>
    Private Shared Function comparemeasname(ByVal x As meas_with_index, ByVal y As meas_with_index) As Integer
        Return x.MeasName.CompareTo(y.MeasName)
    End Function
    ''' <summary>
    ''' Comparer that restores ascending row order after the name sort.
    ''' </summary>
    Private Shared Function compareindex(ByVal x As meas_with_index, ByVal y As meas_with_index) As Integer
        Return x.Index.CompareTo(y.Index)
    End Function

End Class

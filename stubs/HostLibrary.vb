' Stand-in for the host library (namespaces dgBASE_TRANS, dcsGrabEngNET, ErrorsAndEvents), which is
' not to be had here. It holds only what the plug-in uses: the members the host sets before it calls
' Translate, an in-memory store in place of the host's database, and the CSV and log writers.

Namespace dgBASE_TRANS

    ''' <summary>
    ''' The header of the translator's definition, as the host hands it in.
    ''' </summary>
    Public Class TransDefHeader
        Public IsNominal As Integer
        Public defSINGLEOUTFILE As Boolean
    End Class

    Public MustInherit Class dgBASE_TRANS_Plugin
        Public FileName As String
        Public _strOrigFileName As String
        Public LogFile As String
        Public ConnString As String
        Public _Sessionid As Long
        Public _ValidationRule_ID As Integer
        Public defHeader As New TransDefHeader
        Public _HeaderRec As New Dcs_DataPullSessionInfo
        ' With no reference nominals the host hands one element that holds Nothing.
        Public _ValidMeasArray() As Dcs_DataPullSessionInfo.MEASTYPE = {Nothing}

        ' In place of the host's database: each exported sample's measurements under original file
        ' name and sequence number.
        Private Shared ReadOnly Stored As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Dcs_DataPullSessionInfo.MEASTYPE())

        Public ReadOnly Property OriginalFileName As String
            Get
                Return _strOrigFileName
            End Get
        End Property

        Public MustOverride Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer

        ''' <summary>
        ''' Reads back what ExportData stored for that sample of that file, as the host reads its
        ''' database; Nothing when it stored nothing.
        ''' </summary>
        Public Shared Function StoredMeasurements(origFileName As String, seqNo As String) As Dcs_DataPullSessionInfo.MEASTYPE()
            Dim meas() As Dcs_DataPullSessionInfo.MEASTYPE = Nothing
            Stored.TryGetValue(origFileName & "|" & seqNo, meas)
            Return meas
        End Function

        ''' <summary>
        ''' Stores the sample's measurements and returns how many; 0 when that sample of that file
        ''' is stored already.
        ''' </summary>
        Public Function ExportData(SampleArray() As Dcs_DataPullSession_ChildInfo, measArray() As Dcs_DataPullSessionInfo.MEASTYPE,
                                   seqNo As String, measDateTime As DateTime, header As TransDefHeader, logFile As String,
                                   origFileName As String, connString As String, firstTime As Boolean) As Integer
            If Not Stored.TryAdd(origFileName & "|" & seqNo, measArray) Then Return 0
            Return measArray.Length
        End Function

        ''' <summary>
        ''' Appends the sample's measurements to outFileName, one CSV line a measurement.
        ''' </summary>
        Public Sub ExportData_DB2CSV(SampleArray() As Dcs_DataPullSession_ChildInfo, measArray() As Dcs_DataPullSessionInfo.MEASTYPE,
                                     seqNo As String, measDateTime As DateTime, header As TransDefHeader, logFile As String,
                                     origFileName As String, outFileName As String)
            Using out As New IO.StreamWriter(outFileName, True)
                For Each m In measArray
                    out.WriteLine(String.Join(",", seqNo, m.MeasName, m.MeasDir, m.nom, m.udl, m.ldl, m.actl, m.xnom, m.ynom, m.znom))
                Next
            End Using
        End Sub
    End Class

End Namespace

Namespace dcsGrabEngNET.dcs_timer

    Public Class Dcs_DataPullSessionInfo
        Public IsNominal As Integer

        Public Class MEASTYPE
            Public MeasName, MeasDir, description, area As String
            Public nom, udl, ldl, actl, xnom, ynom, znom, veci, vecj, veck As Double
            Public valid_featmatch, valid_proximity, valid_InSpec As Integer
        End Class
    End Class

    ''' <summary>
    ''' One sample of a data-pull session and the result of its load.
    ''' </summary>
    Public Class Dcs_DataPullSession_ChildInfo
        Public DPSessionParentID As Long
        Public ConnString, LoadType, FileFormatValidity, S_SequenceNumber, ReportSentMessage As String
        Public S_DateTime, TranslationStartDateTime, TranslationEndDateTime, LoadEndDateTime As DateTime
        Public Status, FeaturesRead, FeaturesLoaded, NumNominals, NumFeatureMatch, NumProximityMatch, NumInSpecMatch As Integer
        Public PercentFeatureMatch, PercentProximityMatch, PercentInSpecMatch As Double

        ''' <summary>
        ''' Opens the sample's record where connString points.
        ''' </summary>
        Public Sub InitChild(connString As String)
            Me.ConnString = connString
        End Sub
    End Class

End Namespace

Namespace ErrorsAndEvents

    Public Module dcs_Stdio
        ''' <summary>
        ''' Appends text as a line to logFile.
        ''' </summary>
        Public Sub AddStatusLog(text As String, logFile As String, level As Integer)
            IO.File.AppendAllText(logFile, text & Environment.NewLine)
        End Sub
    End Module

End Namespace

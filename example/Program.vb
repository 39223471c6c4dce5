''' <summary>
''' Does the host's part: loads the first file as a nominal load, then each further file as an actual
''' load against the measurements that the nominal load exported, and prints each sample's result.
''' </summary>
Module Program
    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: dotnet run --project example -- NOMINAL.csv ACTUAL.csv [MORE.csv ...]")
            Return 2
        End If
        Dim nominals() As Dcs_DataPullSessionInfo.MEASTYPE = {Nothing}
        For i = 0 To args.Length - 1
            Dim isNominal = If(i = 0, 1, 0)
            Dim plugin As New dgDATAPAGE_ACCUTECH_Plugin With {.FileName = args(i), ._strOrigFileName = args(i), .LogFile = args(i) & ".log",
                                                            ._ValidationRule_ID = 2, ._ValidMeasArray = nominals}
            plugin.defHeader.IsNominal = isNominal
            plugin._HeaderRec.IsNominal = isNominal
            Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
            Console.WriteLine($"{args(i)}: Translate returned {plugin.Translate(samples)}")
            For Each s In If(samples, {})
                Console.WriteLine($"  {s.S_SequenceNumber}: LoadType={s.LoadType} FileFormatValidity={s.FileFormatValidity} Status={s.Status} " &
                                  $"FeaturesRead={s.FeaturesRead} FeaturesLoaded={s.FeaturesLoaded} PercentFeatureMatch={s.PercentFeatureMatch} " &
                                  $"PercentProximityMatch={s.PercentProximityMatch} PercentInSpecMatch={s.PercentInSpecMatch} ReportSentMessage={s.ReportSentMessage}")
            Next
            If i = 0 AndAlso samples IsNot Nothing Then
                nominals = If(dgBASE_TRANS_Plugin.StoredMeasurements(args(0), samples(0).S_SequenceNumber), nominals)
            End If
        Next
        Return 0
    End Function
End Module

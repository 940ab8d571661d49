Public Class ExcelSafeRangeBatcher

    Dim mlstBatches As New List(Of String)
    Public Sub New()

    End Sub

    Public Sub AddRange(ByVal rangeAsString As String)
        'Takes a string of Excel ranges and bundles them into batches
        'Size constraint is 255 characters, after which you get #Name? 

        Dim astrRanges() As String
        Dim strRange As String

        'First break the string into its components
        astrRanges = Split(rangeAsString, ",")
        'Now create the batches
        'First we need to initialize the list
        If mlstBatches.Count = 0 Then
            ' Keeps Count - 1 valid below; later calls keep filling the last batch.
            mlstBatches.Add("")
        End If
        For Each strRange In astrRanges
            'Check if the size of the resulting string exceeds our limit
            If Len(mlstBatches(mlstBatches.Count - 1) & strRange) > 220 Then
                'Too big. Try the next batch
                mlstBatches.Add("")
            End If
            'Now, add the range
            If Not mlstBatches(mlstBatches.Count - 1) = "" Then
                'Don't add a comma if the current batch is empty, otherwise do
                mlstBatches(mlstBatches.Count - 1) &= ","
            End If
            mlstBatches(mlstBatches.Count - 1) &= strRange
        Next

    End Sub


    Public ReadOnly Property RangeBatchesList() As List(Of String)
        Get
            ' Returns the live list, so caller edits affect later AddRange calls.
            Return mlstBatches
        End Get
    End Property



End Class

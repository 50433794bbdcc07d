' Fetches market statistics for a list of type ids from the market statistics endpoint in batches
' of at most 150 ids, sending one request per batch. Four overloads share the same loop: two
' filter by any number of regions and two by a single system, and each pair returns either the
' whole response wrapper or only its data. Each batch builds a query, looks up the relative URL
' for MarketStatisticsList, sends it through GenericRequestAsync, reports progress and, on
' success, moves the index window forward. The first failed batch ends the call, and successful
' batches are merged into the first response's statistics list.
Option Strict On
Imports System.Collections.Concurrent
Imports Services.Core
Imports Services.EveOnline.Enums
Imports Services.EveOnline.EndPoints

Namespace EveCentral
Partial Public Class EveCentralEndPoint
    Inherits EndPointEntity
    ''' <summary>
    ''' Region-filtered overload that returns the full response wrapper, so callers can inspect
    ''' Errors as well as the data.
    ''' </summary>
    Public Async Function GetMarketStatisticsResponseAsync(typeIds() As Integer, regionIds() As Integer, Optional hours As Integer = 24, Optional minQuantity As Integer = 1, Optional raiseEvents As Boolean = False, Optional prog As IProgress(Of Integer) = Nothing) As Task(Of EveCentralResponse(Of DataEntities.MarketStatisticsList))

        ' An empty or Nothing array would give zero batches, so it is rejected before any request
        ' is made.
        If typeIds Is Nothing OrElse typeIds.Length = 0 Then
            Throw New ArgumentException("'typeIds' needs to be an array that's not nothing and have atleast one member.", "typeIds")

        End If

        ' Rounds up so a partial last batch still gets a request: 320 ids give Ceiling(2.13) = 3
        ' batches.
        Dim batchCount = CInt(Math.Ceiling(typeIds.Length / 150.0))

        Dim startIndex = 0
        ' The window starts at 0..149, or 0..Length-1 when there are fewer than 150 ids. IIf
        ' returns Object, so Option Strict needs the CInt. Both branches are plain values, so
        ' evaluating both of them is harmless.
        Dim endIndex As Integer = CInt(IIf(149 > typeIds.Length - 1, typeIds.Length - 1, 149))
        Dim responseCollection As New List(Of EveCentralResponse(Of DataEntities.MarketStatisticsList))
        For i = 1 To batchCount
            Dim queryTempList As New List(Of String)
            For j = startIndex To endIndex
                queryTempList.Add(String.Format("typeid={0}", typeIds(j).ToString()))
            Next

            ' Every batch repeats all the region filters. A Nothing or empty array adds none,
            ' which leaves the query unrestricted by region.
            If regionIds IsNot Nothing Then
                For Each regionId In regionIds
                    queryTempList.Add(String.Format("regionlimit={0}", regionId.ToString()))
                Next
            End If

            ' hours and minQ are sent with every batch, so all batches use the same time window
            ' and minimum quantity.
            queryTempList.Add(String.Format("hours={0}", hours.ToString))
            queryTempList.Add(String.Format("minQ={0}", minQuantity.ToString))

            Dim queryString As String = GenerateQueryString(Nothing, queryTempList.ToArray)

            Dim relativeStr As String = String.Empty
            ' If the key is missing, TryGetValue sets relativeStr to Nothing, which String.Concat
            ' treats as empty. The URL is then just the base URL plus the query.
            Me._relativeUrlDictionary.TryGetValue(DataEntityTypes.MarketStatisticsList, relativeStr)
            Dim uri As Uri = New Uri(String.Concat(MarketStatisticsBaseUrl, relativeStr, queryString))

            ' The last argument is a name built from ComputeHash of the full URI, so each distinct
            ' batch query, including its filters, gets its own ".dat" name.
            Dim response = Await GenericRequestAsync(Of EveCentralResponse(Of DataEntities.MarketStatisticsList), DataEntities.MarketStatisticsList)(uri, True, "/EveCentral", Nothing, $"/{ComputeHash(uri.ToString())}.dat").ConfigureAwait(False)
            If prog IsNot Nothing Then
                ' Reports the number of ids in this batch, not a running total or a percentage.
                ' With 320 ids the reports are 150, 150 and 20, so a caller that sums them reaches
                ' typeIds.Length.
                prog.Report(endIndex + 1 - startIndex)
            End If

            If response.Errors.Count = 0 Then
                responseCollection.Add(response)
                startIndex += 150
                ' Moves the window forward by 150 and clamps its end to the last index. With 320
                ' ids the windows are 0..149, 150..299 and then 300..319.
                If endIndex + 150 > typeIds.Length - 1 Then
                    endIndex = typeIds.Length - 1
                Else
                    endIndex += 150
                End If

            Else
                If raiseEvents Then
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
                End If
                ' The failed response is returned on its own, and batches already collected in
                ' responseCollection are not included in it.
                Return response

            End If

        Next
        If responseCollection.Count = 1 Then
            Return responseCollection(0)

        ElseIf responseCollection.Count > 1 Then
            ' Merges by appending every later batch's MarketStatistics onto the first response's
            ' list. The first response object is changed in place, and its other fields come from
            ' batch one only.
            Dim response = responseCollection(0)
            For i = 1 To responseCollection.Count - 1
                response.ResponseData.MarketStatistics.AddRange(responseCollection(i).ResponseData.MarketStatistics)
            Next
            Return response

        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' System-filtered twin of the region overload: it takes a single systemId instead of a region
    ''' array, and batching, progress and merging work the same way.
    ''' </summary>
    Public Async Function GetMarketStatisticsResponseAsync(typeIds() As Integer, systemId As Integer, Optional hours As Integer = 24, Optional minQuantity As Integer = 1, Optional raiseEvents As Boolean = False, Optional prog As IProgress(Of Integer) = Nothing) As Task(Of EveCentralResponse(Of DataEntities.MarketStatisticsList))

        If typeIds Is Nothing OrElse typeIds.Length = 0 Then
            Throw New ArgumentException("'typeIds' needs to be an array that's not nothing and have atleast one member.", "typeIds")

        End If

        Dim batchCount = CInt(Math.Ceiling(typeIds.Length / 150.0))

        Dim startIndex = 0
        Dim endIndex As Integer = CInt(IIf(149 > typeIds.Length - 1, typeIds.Length - 1, 149))
        Dim responseCollection As New List(Of EveCentralResponse(Of DataEntities.MarketStatisticsList))
        For i = 1 To batchCount
            Dim queryTempList As New List(Of String)
            For j = startIndex To endIndex
                queryTempList.Add(String.Format("typeid={0}", typeIds(j).ToString()))
            Next

            ' Only a positive systemId adds usesystem. Zero or a negative value sends the query
            ' with no system restriction.
            If systemId > 0 Then
                queryTempList.Add(String.Format("usesystem={0}", systemId.ToString()))
            End If

            queryTempList.Add(String.Format("hours={0}", hours.ToString))
            queryTempList.Add(String.Format("minQ={0}", minQuantity.ToString))

            Dim queryString As String = GenerateQueryString(Nothing, queryTempList.ToArray)

            Dim relativeStr As String = String.Empty
            Me._relativeUrlDictionary.TryGetValue(DataEntityTypes.MarketStatisticsList, relativeStr)
            Dim uri As Uri = New Uri(String.Concat(MarketStatisticsBaseUrl, relativeStr, queryString))

            ' Same request and naming as the region overload. Because the hash covers the
            ' usesystem parameter, each system produces distinct names.
            Dim response = Await GenericRequestAsync(Of EveCentralResponse(Of DataEntities.MarketStatisticsList), DataEntities.MarketStatisticsList)(uri, True, "/EveCentral", Nothing, $"/{ComputeHash(uri.ToString())}.dat").ConfigureAwait(False)
            If prog IsNot Nothing Then
                prog.Report(endIndex + 1 - startIndex)
            End If

            If response.Errors.Count = 0 Then
                responseCollection.Add(response)
                startIndex += 150
                If endIndex + 150 > typeIds.Length - 1 Then
                    endIndex = typeIds.Length - 1
                Else
                    endIndex += 150
                End If

            Else
                If raiseEvents Then
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
                End If
                ' Returns the wrapper of the first failing batch, so its Errors can be read by the
                ' caller even when raiseEvents is False.
                Return response

            End If

        Next
        If responseCollection.Count = 1 Then
            Return responseCollection(0)

        ElseIf responseCollection.Count > 1 Then
            ' Later batches are appended in request order, so the merged list follows the order of
            ' the typeIds slices.
            Dim response = responseCollection(0)
            For i = 1 To responseCollection.Count - 1
                response.ResponseData.MarketStatistics.AddRange(responseCollection(i).ResponseData.MarketStatistics)
            Next
            Return response

        End If
        Return Nothing

    End Function


    ''' <summary>
    ''' Region-filtered overload that returns only ResponseData. Errors reach the caller only
    ''' through OnErrorOccurred, and only when raiseEvents is True.
    ''' </summary>
    Public Async Function GetMarketStatisticsAsync(typeIds() As Integer, regionIds() As Integer, Optional hours As Integer = 24, Optional minQuantity As Integer = 1, Optional raiseEvents As Boolean = False, Optional prog As IProgress(Of Integer) = Nothing) As Task(Of DataEntities.MarketStatisticsList)

        If typeIds Is Nothing OrElse typeIds.Length = 0 Then
            Throw New ArgumentException("'typeIds' needs to be an array that's not nothing and have atleast one member.", "typeIds")

        End If

        Dim batchCount = CInt(Math.Ceiling(typeIds.Length / 150.0))

        Dim startIndex = 0
        Dim endIndex As Integer = CInt(IIf(149 > typeIds.Length - 1, typeIds.Length - 1, 149))
        Dim responseCollection As New List(Of EveCentralResponse(Of DataEntities.MarketStatisticsList))
        For i = 1 To batchCount
            Dim queryTempList As New List(Of String)
            For j = startIndex To endIndex
                queryTempList.Add(String.Format("typeid={0}", typeIds(j).ToString()))
            Next

            ' As in the response overload, every region limit is added to each batch's query.
            If regionIds IsNot Nothing Then
                For Each regionId In regionIds
                    queryTempList.Add(String.Format("regionlimit={0}", regionId.ToString()))
                Next
            End If

            queryTempList.Add(String.Format("hours={0}", hours.ToString))
            queryTempList.Add(String.Format("minQ={0}", minQuantity.ToString))

            Dim queryString As String = GenerateQueryString(Nothing, queryTempList.ToArray)

            Dim relativeStr As String = String.Empty
            Me._relativeUrlDictionary.TryGetValue(DataEntityTypes.MarketStatisticsList, relativeStr)
            Dim uri As Uri = New Uri(String.Concat(MarketStatisticsBaseUrl, relativeStr, queryString))

            ' Uses the same GenericRequestAsync call and hashed name as the other overloads, so a
            ' query with the same URI maps to the same ".dat" name whichever overload sent it.
            Dim response = Await GenericRequestAsync(Of EveCentralResponse(Of DataEntities.MarketStatisticsList), DataEntities.MarketStatisticsList)(uri, True, "/EveCentral", Nothing, $"/{ComputeHash(uri.ToString())}.dat").ConfigureAwait(False)
            If prog IsNot Nothing Then
                prog.Report(endIndex + 1 - startIndex)
            End If

            If response.Errors.Count = 0 Then
                responseCollection.Add(response)
                startIndex += 150
                If endIndex + 150 > typeIds.Length - 1 Then
                    endIndex = typeIds.Length - 1
                Else
                    endIndex += 150
                End If

            Else
                If raiseEvents Then
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
                End If
                ' On failure the caller gets only the data part of the failing batch's response.
                ' With raiseEvents False, the errors themselves are not passed on.
                Return response.ResponseData

            End If

        Next
        If responseCollection.Count = 1 Then
            Return responseCollection(0).ResponseData

        ElseIf responseCollection.Count > 1 Then
            ' The first batch's data object receives the statistics of all later batches and is
            ' the object returned.
            Dim response = responseCollection(0)
            For i = 1 To responseCollection.Count - 1
                response.ResponseData.MarketStatistics.AddRange(responseCollection(i).ResponseData.MarketStatistics)
            Next
            Return response.ResponseData

        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' System-filtered overload that returns only ResponseData. It combines the usesystem rule with
    ''' the data-only failure behavior.
    ''' </summary>
    Public Async Function GetMarketStatisticsAsync(typeIds() As Integer, systemId As Integer, Optional hours As Integer = 24, Optional minQuantity As Integer = 1, Optional raiseEvents As Boolean = False, Optional prog As IProgress(Of Integer) = Nothing) As Task(Of DataEntities.MarketStatisticsList)

        If typeIds Is Nothing OrElse typeIds.Length = 0 Then
            Throw New ArgumentException("'typeIds' needs to be an array that's not nothing and have atleast one member.", "typeIds")

        End If

        Dim batchCount = CInt(Math.Ceiling(typeIds.Length / 150.0))

        Dim startIndex = 0
        Dim endIndex As Integer = CInt(IIf(149 > typeIds.Length - 1, typeIds.Length - 1, 149))
        Dim responseCollection As New List(Of EveCentralResponse(Of DataEntities.MarketStatisticsList))
        For i = 1 To batchCount
            Dim queryTempList As New List(Of String)
            For j = startIndex To endIndex
                queryTempList.Add(String.Format("typeid={0}", typeIds(j).ToString()))
            Next

            ' Same rule as the other system overload: usesystem is added only when systemId is
            ' greater than zero.
            If systemId > 0 Then
                queryTempList.Add(String.Format("usesystem={0}", systemId.ToString()))
            End If

            queryTempList.Add(String.Format("hours={0}", hours.ToString))
            queryTempList.Add(String.Format("minQ={0}", minQuantity.ToString))

            Dim queryString As String = GenerateQueryString(Nothing, queryTempList.ToArray)

            Dim relativeStr As String = String.Empty
            Me._relativeUrlDictionary.TryGetValue(DataEntityTypes.MarketStatisticsList, relativeStr)
            Dim uri As Uri = New Uri(String.Concat(MarketStatisticsBaseUrl, relativeStr, queryString))

            Dim response = Await GenericRequestAsync(Of EveCentralResponse(Of DataEntities.MarketStatisticsList), DataEntities.MarketStatisticsList)(uri, True, "/EveCentral", Nothing, $"/{ComputeHash(uri.ToString())}.dat").ConfigureAwait(False)
            If prog IsNot Nothing Then
                prog.Report(endIndex + 1 - startIndex)
            End If

            ' Only a batch with no errors advances the window. A batch with errors ends the loop
            ' through the Return below.
            If response.Errors.Count = 0 Then
                responseCollection.Add(response)
                startIndex += 150
                If endIndex + 150 > typeIds.Length - 1 Then
                    endIndex = typeIds.Length - 1
                Else
                    endIndex += 150
                End If

            Else
                If raiseEvents Then
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
                End If
                ' Returns the failing batch's data without its Errors, and earlier successful
                ' batches are dropped.
                Return response.ResponseData

            End If

        Next
        If responseCollection.Count = 1 Then
            Return responseCollection(0).ResponseData

        ElseIf responseCollection.Count > 1 Then
            ' Merging mutates responseCollection(0).ResponseData, the same object that is
            ' returned.
            Dim response = responseCollection(0)
            For i = 1 To responseCollection.Count - 1
                response.ResponseData.MarketStatistics.AddRange(responseCollection(i).ResponseData.MarketStatistics)
            Next
            Return response.ResponseData

        End If
        Return Nothing

    End Function
End Class

End Namespace

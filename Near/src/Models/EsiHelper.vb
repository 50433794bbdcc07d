Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Near.Models.Structs

Namespace Models

    ''' <summary>
    ''' The ESI settings shared by all API classes, and the name to character id look-up.
    ''' </summary>
    Public NotInheritable Class EsiHelper

#Region "Fields"
        ''' <summary>
        ''' ESI resolves at most this many names per request.
        ''' </summary>
        Private Const _maxNamesPerRequest As Integer = 500
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the configuration (ESI address) every API class is created with.
        ''' </summary>
        Public Shared ReadOnly Property Config As New Configuration()

#End Region

        Private Sub New()
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Looks up the character ids of the names (POST /universe/ids/). Returns one result per
        ''' name, in the given order: the name as ESI writes it with its id, or the given name with
        ''' id 0 when no character has it. Returns Nothing when ESI answers with an error.
        ''' </summary>
        Public Shared Async Function ValidateNames(names As List(Of String)) As Task(Of List(Of NameValidationResult))
            Dim found As New Dictionary(Of String, NameValidationResult)(StringComparer.OrdinalIgnoreCase)
            Dim api As New UniverseApi(Config)

            For i = 0 To names.Count - 1 Step _maxNamesPerRequest
                Dim response = Await api.PostUniverseIdsAsyncWithHttpInfo(names.Skip(i).Take(_maxNamesPerRequest).Select(Function(n) n.Trim()).ToList()).ConfigureAwait(False)
                If response.StatusCode <> 200 Then Return Nothing
                If response.Data?.Characters Is Nothing Then Continue For
                For Each c In response.Data.Characters
                    found(c.Name) = New NameValidationResult(c.Name, c.Id.GetValueOrDefault())
                Next
            Next

            Dim results As New List(Of NameValidationResult)
            For Each name In names
                Dim result As NameValidationResult
                If Not found.TryGetValue(name.Trim(), result) Then result = New NameValidationResult(name, 0)
                results.Add(result)
            Next
            Return results
        End Function

#End Region

    End Class

End Namespace

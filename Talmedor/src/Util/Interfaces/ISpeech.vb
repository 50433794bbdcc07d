' Contract for speech handling built on System.Speech: grammars are created and reloaded on a
' recognition engine passed ByRef, semantic results are processed with an optional synthesizer,
' and synonyms are added, removed or extended.
Imports System.Speech.Recognition
Imports System.Speech.Synthesis

Namespace Util.Interfaces
    Public Interface ISpeech

#Region "Methods"

        Function CreateGrammar(ByRef recognitionEngine As SpeechRecognitionEngine) As Boolean
        Function ReloadGrammar(ByRef recognitionEngine As SpeechRecognitionEngine) As Boolean
        Function TryProcessSemantics(ByRef semantics As SemanticValue, Optional ByVal synthesizer As SpeechSynthesizer = Nothing) As Boolean
        Sub AddSynonym()
        Sub RemoveSynonym()
        Function AddToSynonym() As Boolean

#End Region

    End Interface
End Namespace

Imports Essence.Core

''' <summary>
''' One data core loaded from the loose files of the test data folder, shared by a test class.
''' </summary>
Public Class LooseCoreFixture
    Public ReadOnly Property Loader As CoreLoader = CoreLoader.Load(Function() New DataCore(CoreLoader.DataDir))

    Public ReadOnly Property Core As DataCore
        Get
            Return Loader.Core
        End Get
    End Property
End Class

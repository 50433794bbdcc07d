' Models update instructions read from XML. Each UpdateInstruction holds an application version, a
' message and a list of Instruction entries, and each Instruction has an id and a type. Both
' classes implement IXmlListItem, whose Parse builds a fresh object from an XmlHelper node, and
' ParseToListValue relies on this to turn child "Instruction" elements into the list. Their
' equality operators compare selected fields, not references.
Imports Talmedor.Util

Namespace Deployment
    <Serializable>
    Public Class Instruction
        Implements Interfaces.IXmlListItem(Of Instruction)

        Private _id As String
        Public ReadOnly Property Id As String
            Get
                Return _id
            End Get
        End Property

        Private _instructionType As Enums.UpdateInstructions
        Public ReadOnly Property InstructionType As Enums.UpdateInstructions
            Get
                Return _instructionType
            End Get
        End Property

        ''' <summary>
        ''' The null checks use Is so that the overloaded = is not re-entered. Two Nothings are
        ''' equal and one Nothing is not; otherwise Id and type must both match. Equals and
        ''' GetHashCode are not overridden, so collections still compare by reference.
        ''' </summary>
        Public Shared Operator =(ByVal a As Instruction, ByVal b As Instruction) As Boolean
            If a Is Nothing AndAlso b Is Nothing Then
                Return True
            End If

            If (a Is Nothing AndAlso b IsNot Nothing) OrElse (a IsNot Nothing AndAlso b Is Nothing) Then
                Return False
            End If

            If a._id = b._id AndAlso a._instructionType = b._instructionType Then
                Return True
            End If

            Return False
        End Operator

        Public Shared Operator <>(ByVal a As Instruction, ByVal b As Instruction) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>
        ''' Leaves Id null and the type at its zero value. Such an instance is only good for calling
        ''' Parse, which ignores the current object and returns a new one.
        ''' </summary>
        Sub New()

        End Sub

        Protected Friend Sub New(ByVal xmlData As XmlHelper)
            ParseInternal(xmlData)
        End Sub

        Private Sub ParseInternal(ByVal xmlData As XmlHelper)
            ' The attribute is read as an integer and cast. CType does not check that the number
            ' names a defined enum member, so an unknown value is kept as its raw number.
            _instructionType = CType(xmlData.ParseToValue(Of Integer)("Type", Util.Enums.XmlEntities.Attribute, Nothing), Enums.UpdateInstructions)
            _id = xmlData.ParseToValue(Of String)("Id", Util.Enums.XmlEntities.Attribute, Nothing)
        End Sub

        Public Function Parse(ByVal xmlData As XmlHelper) As Instruction Implements Interfaces.IXmlListItem(Of Instruction).Parse
            Return New Instruction(xmlData)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1}", _id, _instructionType.ToString())
        End Function
    End Class

    <Serializable>
    Public Class UpdateInstruction
        Implements Interfaces.IXmlListItem(Of UpdateInstruction)

        Private _applicationVersion As Version
        Public ReadOnly Property ApplicationVersion As Version
            Get
                Return _applicationVersion
            End Get
        End Property

        Private _message As String
        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

        Private _instructions As List(Of Instruction)
        Public ReadOnly Property Instructions As IReadOnlyList(Of Instruction)
            Get
                Return _instructions
            End Get
        End Property

        Public Shared Operator =(ByVal a As UpdateInstruction, ByVal b As UpdateInstruction) As Boolean
            If a Is Nothing AndAlso b Is Nothing Then
                Return True
            End If

            If (a Is Nothing AndAlso b IsNot Nothing) OrElse (a IsNot Nothing AndAlso b Is Nothing) Then
                Return False
            End If

            ' Only message and version are compared, so entries whose instruction lists differ
            ' still count as equal. Version's own = operator handles null versions.
            If a._message = b._message AndAlso a._applicationVersion = b._applicationVersion Then
                Return True
            End If

            Return False
        End Operator

        Public Shared Operator <>(ByVal a As UpdateInstruction, ByVal b As UpdateInstruction) As Boolean
            Return Not a = b
        End Operator

        Sub New()
        End Sub

        Protected Friend Sub New(ByVal xmlData As XmlHelper)
            ParseInternal(xmlData)
        End Sub

        Private Sub ParseInternal(ByVal xmlData As XmlHelper)
            _applicationVersion = Version.Parse(xmlData.ParseToValue(Of String)("Version", Util.Enums.XmlEntities.Attribute, Nothing))
            _message = xmlData.ParseToValue(Of String)("Message", Util.Enums.XmlEntities.DescendantElement, Nothing)
            _instructions = xmlData.ParseToListValue(Of Instruction)("Instruction")
        End Sub

        Public Function Parse(ByVal xmlData As XmlHelper) As UpdateInstruction Implements Interfaces.IXmlListItem(Of UpdateInstruction).Parse
            Return New UpdateInstruction(xmlData)
        End Function

        Public Overrides Function ToString() As String
            ' For example, version 1.2.0 with message "Fixes" gives "1.2.0: Fixes".
            Return String.Format("{0}: {1}", _applicationVersion, _message)
        End Function
    End Class
End Namespace

Namespace Models.Enums

    ''' <summary>
    ''' The clipboard formats the N.I.S. reads. Each name is a clipboard format name, in the order
    ''' they are looked for; the text format has the value 0.
    ''' </summary>
    Public Enum DataFormat
        Text = 0
    End Enum

End Namespace

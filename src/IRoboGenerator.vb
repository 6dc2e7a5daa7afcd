Public Interface IRoboGenerator

    ReadOnly Property Id As String

    ReadOnly Property DisplayName As String

    ''' <summary>
    ''' All input to a run arrives through the context argument.
    ''' </summary>
    Sub Run(context As RoboGeneratorContext)

End Interface

Namespace enumConstants

    ''' <summary>
    ''' Textart eines Textelements, verglichen mit ISHGSingleText.TextType; die Werte sind die von
    ''' ISHGSingleText.TextTypes.
    ''' </summary>
    Public Enum GraphTextType
        simpletext = TORTERIOGraphObjects.ISHGSingleText.TextTypes.SingleText
    End Enum

End Namespace

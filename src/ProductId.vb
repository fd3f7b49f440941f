''' <summary>
''' The product numbers that a registered code can carry.
''' </summary>
Friend Enum ProductId
    RenlaLixAddIn = 145
    RenlaLixProfessional = 146
    RenlaLixEnterprise = 147
    RenlaLixExclusive = 149
End Enum

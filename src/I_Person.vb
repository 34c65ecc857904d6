''' <summary>
''' Contract for inserting a Person and for looking one up by RUC.
''' </summary>
Public Interface I_Person
    Function Insert_Person(ByVal objDato As Person) As Boolean
    Function Select_Persona_by_RUC(ByVal objDato As Person) As Person
End Interface

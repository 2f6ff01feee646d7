Namespace _Apunte

    ''' <summary>
    ''' The version of the data model of the database: 2 when the forms designer views exist.
    ''' </summary>
    Public Enum enum_DatamodelVersion
        DatamodelVersion1 = 1
        DatamodelVersion2 = 2
    End Enum

End Namespace

Namespace Global.Integration_Enums

    Public Enum enSBO_LoadFormTypes
        ''' <summary>
        ''' The wrapper binds to the client's open form with the UniqueID given; the client's own
        ''' forms, such as the AR invoice, need no XML file.
        ''' </summary>
        sBO_FromXml
    End Enum

End Namespace

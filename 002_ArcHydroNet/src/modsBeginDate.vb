''' <summary>
''' Copies the caller's begin-date string into the module-wide sBeginDate field, then returns that
''' same value.
''' </summary>
Module modsBeginDate

    Public sBeginDate As String

    Function GetBeginDate(ByRef sBDate As String) As String
        sBeginDate = sBDate
        GetBeginDate = sBeginDate
    End Function

End Module

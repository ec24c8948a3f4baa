''' <summary>
''' Stand-in for the product's hidden string table, which these sources do not hold. Each id gives
''' a placeholder made from the id alone, so that code joining these strings runs.
''' </summary>
Module StringResources
    Public Function GetString(ByVal id As Integer) As String
        Return "{" & id & "}"
    End Function
End Module

Namespace StringTable

    ''' <summary>
    ''' Таблица строк, которые PrintCheck и PrintDG берут по номеру. Самих строк в этом исходном
    ''' коде нет, поэтому любой запрос строки завершается исключением.
    ''' </summary>
    Public Class StringLookup

        Public Shared Function GetString(ByVal index As Integer) As String
            Throw New NotSupportedException("String " & index.ToString & " is not available: the string table is not part of this source.")
        End Function

    End Class
End Namespace

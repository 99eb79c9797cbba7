Imports FenvoRix.Foundation

Public Module PersonExtensions

    ''' <summary>
    ''' Compiles the semicolon-separated string of any person's valid work emails.  If the people parameter
    '''   is nothing or is empty, an empty string is returned.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ValidWorkEmailsToSemicolonSeparatedString(ByVal people As IEnumerable(Of Person)) As String

        If people.IsNullOrEmpty Then
            Return String.Empty
        End If

        ' Addresses that fail the check are dropped. The parts are joined with "; ", so two valid
        ' addresses give one string with a single separator between them.
        Return String.Join("; ", people.Select(Function(x) x.WorkEmail).Where(Function(x) x.IsValidEmailAddress(";"c)))

    End Function

End Module

''' <summary>
''' Row-format domain codes numbered from zero: Transaction is 0, Selection is 1 and Report is 2.
''' </summary>
Public Enum DataGridViewRowFormatDomainCodesEnum
    Transaction
    Selection
    Report
End Enum

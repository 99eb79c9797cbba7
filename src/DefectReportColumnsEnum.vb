''' <summary>
''' Columns of a defect report, numbered from zero in declaration order, so inserting or reordering
''' members changes the values of every later column.
''' </summary>
Public Enum DefectReportColumnsEnum
    Description
    DefectLocations
    ServiceProvider
    CompletionDate
    BookedStartDate
    ForecastedStartDate
    StartDate
    ForecastedCompletionDate
    BookedCompletionDate
    User
    DefectType
    DefectCategory
    DefectDetail
    DefectAction
End Enum

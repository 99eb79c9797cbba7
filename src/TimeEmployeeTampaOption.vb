''' <summary>
''' <para>
''' 1 - UpToHistoricTime - A new record is created if a record with the exact start time is not found, records are end dated instead of being deleted
''' 2 - NewToHistoricTime - New records are created if a record with the exact start time is not found ONLY if that records gap length is more than the standard required mins.
''' 3 - CreateUpdateNoDelete - Perform the standard OSC Half Hour Functionality
''' </para>
''' </summary>
<System.ComponentModel.Browsable(False)>
Public Enum TimeEmployeeTampaOption
    ''' <summary>
    ''' Members are numbered from 1, so an unset value of 0 matches none of the three options.
    ''' </summary>
    UpToHistoricTime = 1
    NewToHistoricTime = 2
    CreateUpdateNoDelete = 3

End Enum

''' <summary>
''' <para>
''' 1	- Format_User_ID - 6 Digits for Grundig or Cluster BAM40/60 time clocks
''' </para>
''' </summary>
Public Enum TimeEmployeelEncodingSequenceOption

    ''' <summary>
    ''' Explicitly 1, so a default-initialised value of 0 matches no member.
    ''' </summary>
    Format_User_ID = 1

End Enum

''' <summary>
''' The screen opened for a person when they log on (Person.AutoScreenOpenOnLogon). NoScreen is 0,
''' the value the schema gives every existing person.
''' </summary>
Public Enum AutoScreenEnum
    NoScreen = 0
End Enum

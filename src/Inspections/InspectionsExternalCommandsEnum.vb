' Command names passed as the first command-line argument to Inspections Management.
Namespace Inspections
  Public Enum InspectionsExternalCommandsEnum
    CreateInspection
    EditInspection
    CompleteInspection
  End Enum
End Namespace

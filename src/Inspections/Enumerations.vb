' Enumerations for inspections: the external commands, the answer (no, yes, both or neither) on
' which a question needs detail or a photo, and the possible responses. System.ComponentModel
' supplies the Description attributes that hold the display text.
Imports System.ComponentModel

Namespace Inspections
    Public Enum InspectionsExternalCommandsEnum
        CreateInspection
        EditInspection
        CompleteInspection
    End Enum

    Public Enum InspectionQuestionRequiresDetailEnum
        <Description("Detail Req. on No")> RequiredOnNo
        <Description("Detail Req. on Yes")> RequiredOnYes
        <Description("Detail Req. on Both")> RequiredOnBoth
        <Description("Detail not Required")> NotRequired
    End Enum

    Public Enum InspectionQuestionRequiresPhotoEnum
        <Description("Photo Req. on No")> RequiredOnNo
        <Description("Photo Req. on Yes")> RequiredOnYes
        <Description("Photo Req. on Both")> RequiredOnBoth
        <Description("Photo not Required")> NotRequired
    End Enum

    ''' <summary>
    ''' Unanswered is 0, the default value of the enum, so a response that has never been set reads
    ''' as Unanswered.
    ''' </summary>
    Public Enum InspectionQuestionResponseEnum
        Unanswered
        NotApplicable
        Yes
        No
    End Enum

End Namespace

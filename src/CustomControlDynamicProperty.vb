Imports System
Imports FenvoRix.Foundation.DynamicEntity

''' <summary>
''' Represents a dynamic property based on a report column i.e. from which we can return the value of the column on a particular entity
''' </summary>
''' <seealso cref="Excel.ExcelDynamicEntityColumnDescriptor"/>
''' <threadsafety static="false" instance="false"/>
Public Class CustomControlDynamicProperty
    Inherits DynamicPropertyDescriptor

#Region "Fields"

    Private _CustomControl As CustomControl

#End Region

#Region "Methods"

    ''' <summary>
    ''' Constructor which sets the name and data type of the property.
    ''' </summary>
    ''' <param name="customControl">The report column to base the dynamic property on.</param>
    Public Sub New(ByVal customControl As CustomControl)
        ' The property name is the control ID as text, so it stays stable even if the label
        ' changes.
        MyBase.New(customControl.CustomControlID.ToString, customControl.GetReturnDataType)
        _CustomControl = customControl
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the report column for this dynamic property.
    ''' </summary>
    Public ReadOnly Property CustomControl As CustomControl
        Get
            Return _CustomControl
        End Get
    End Property

    ''' <summary>
    ''' Gets the display name for the property, which is the column header.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' The user-facing name comes from the control's label rather than its ID.
            Return Me.CustomControl.Label
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Gets the value of this report column from a given Dynamic Property container.
    ''' </summary>
    ''' <param name="o">Report column value container to retrieve the value from.</param>
    Public Overrides Function GetValue(ByVal o As Object) As Object
        ' Objects that do not hold custom control values yield Nothing rather than an error.
        Dim cccValueContainer As ICustomControlValueContainer = TryCast(o, ICustomControlValueContainer)
        If (cccValueContainer Is Nothing) Then Return Nothing

        Dim cccValue As CustomControlValue = GetCustomControlValue(cccValueContainer)
        ' Also Nothing when the container has no value for this control.
        Return cccValue?.Value
    End Function

    Private Function GetCustomControlValue(ByVal fromContainer As ICustomControlValueContainer) As CustomControlValue
        Return fromContainer.CustomControlValues.TryGetCustomControlValue(CustomControl)
    End Function

End Class

''' <summary>
''' Copies custom control values from one container into another of the same runtime type,
''' overwriting the target's value for each control it already has and adding a new value for each
''' control it lacks. Values in the target whose control is absent from the source are left
''' unchanged.
''' </summary>
<HideModuleName>
Public Module ICustomControlValueContainerExtensions

    <Runtime.CompilerServices.Extension>
    Public Sub GetCustomControlValuesFrom(thisCustomControlValueContainer As ICustomControlValueContainer, sourceCustomControlValueContainer As ICustomControlValueContainer)
        ' The exact runtime types are compared, so a subclass and its base class count as
        ' different.
        If thisCustomControlValueContainer.GetType IsNot sourceCustomControlValueContainer.GetType Then
            Throw New ArgumentException("thisCustomControlValueContainer and sourceCustomControlValueContainer has different class types." & vbNewLine &
                                        "thisCustomControlValueContainer: " & thisCustomControlValueContainer.GetType.Name & vbNewLine &
                                        "sourceCustomControlValueContainer: " & sourceCustomControlValueContainer.GetType.Name)
        End If

        ' ToDictionary throws if the target holds two values for the same control.
        Dim customControlValues = thisCustomControlValueContainer.CustomControlValues.ToDictionary(Function(ccv) ccv.CustomControl)
        For Each sourceValue In sourceCustomControlValueContainer.CustomControlValues
            Dim foundCustomControlValue As CustomControlValue = Nothing
            If customControlValues.TryGetValue(sourceValue.CustomControl, foundCustomControlValue) Then
                foundCustomControlValue.Value = sourceValue.Value
            Else
                ' The new value is created with the target container as its owner before it is
                ' added.
                foundCustomControlValue = New CustomControlValue(sourceValue.CustomControl, thisCustomControlValueContainer)
                foundCustomControlValue.Value = sourceValue.Value
                thisCustomControlValueContainer.CustomControlValues.Add(foundCustomControlValue)
            End If
        Next
    End Sub

End Module

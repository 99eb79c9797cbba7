Imports System.Linq.Expressions
Imports FenvoRix.Foundation

Partial Public Class SystemFunction
    Inherits [Function]

    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        Return False
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        'return base condition, System, apps, reports can only be read
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Only read requests pass, even when the base check allows more.
        Return permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read)
    End Function

    Private Function CalendarDaysSinceCompletion(a As Activity) As Long?
        ' With no completion date the result stays Nothing, so formulas can tell an open activity
        ' from one completed today.
        Dim result As Long? = Nothing
        If a.CompletionDate.HasValue Then
            Dim intervalInDays = GetDaysBetween(a.CompletionDate, Date.Today, "CalendarDaysBetween", a.Workflow.WorkflowCalendar, False)
            result = intervalInDays
        End If
        Return result
    End Function

    Private Class SystemCustomControlFunction(Of TFunctionParameter)
        Inherits SystemFunction

        Private _CustomValueContainerOrErrorMessageFunction As Func(Of TFunctionParameter, Object)
        Public Property CustomValueContainerOrErrorMessageFunction As Func(Of TFunctionParameter, Object)
            Get
                Return _CustomValueContainerOrErrorMessageFunction
            End Get
            Set(value As Func(Of TFunctionParameter, Object))
                _CustomValueContainerOrErrorMessageFunction = value
            End Set
        End Property

        Private _CustomControl As CustomControl
        Public Property CustomControl As CustomControl
            Get
                Return _CustomControl
            End Get
            Set(value As CustomControl)
                _CustomControl = value
            End Set
        End Property

        Protected Overrides Function GetInnerFunction() As [Delegate]
            ' The value type picks the delegate's return type: Decimal, nullable DateTime or
            ' String.
            Select Case Me.CustomControl.ValueType
                Case CustomControl.CustomControlValueTypeEnum.Number, CustomControl.CustomControlValueTypeEnum.Currency
                    Return New Func(Of TFunctionParameter, Decimal)(
                        Function(p As TFunctionParameter)
                            Dim vc = TryCast(CustomValueContainerOrErrorMessageFunction(p), ICustomControlValueContainer)
                            ' Because the delegate returns Decimal, Nothing here and at the next
                            ' check becomes 0, so a missing container or value reads as zero
                            ' rather than null.
                            If vc Is Nothing Then Return Nothing

                            ' Matches by reference, so CustomControl must be the same instance
                            ' held in the container's values; if several match, the first is used.
                            Dim v = vc.CustomControlValues.FirstOrDefault(Function(ccv) ccv.CustomControl Is Me.CustomControl)
                            If v?.Value Is Nothing Then
                                Return Nothing
                            End If

                            ' The stored value must be boxed as Decimal; a boxed Double or Integer
                            ' throws InvalidCastException.
                            Dim vDecimal = DirectCast(v.Value, Decimal)
                            Return vDecimal
                        End Function)

                Case CustomControl.CustomControlValueTypeEnum.Date, CustomControl.CustomControlValueTypeEnum.DateAndTime
                    Return New Func(Of TFunctionParameter, DateTime?)(
                        Function(p As TFunctionParameter)
                            Dim vc = TryCast(CustomValueContainerOrErrorMessageFunction(p), ICustomControlValueContainer)
                            If vc Is Nothing Then Return Nothing

                            Dim v = vc.CustomControlValues.FirstOrDefault(Function(ccv) ccv.CustomControl Is Me.CustomControl)
                            If v Is Nothing Then Return Nothing

                            ' Works for a boxed DateTime or Nothing, so an unset date stays null
                            ' instead of becoming a default date.
                            Dim vDateTime = DirectCast(v.Value, DateTime?)
                            Return vDateTime
                        End Function)

                Case CustomControl.CustomControlValueTypeEnum.Text, CustomControl.CustomControlValueTypeEnum.Email, CustomControl.CustomControlValueTypeEnum.Url, CustomControl.CustomControlValueTypeEnum.UncPath
                    Return Function(p As TFunctionParameter)
                               Dim vcOrMessage = CustomValueContainerOrErrorMessageFunction(p)
                               Dim vc = TryCast(vcOrMessage, ICustomControlValueContainer)
                               ' Anything that is not a container is taken as an error message and
                               ' returned as the text.
                               If vc Is Nothing Then Return vcOrMessage.ToString

                               Dim v = vc.CustomControlValues.FirstOrDefault(Function(ccv) ccv.CustomControl Is Me.CustomControl)
                               ' A missing value or control gives an empty string, not Nothing.
                               Dim vString = If(v?.Value, String.Empty).ToString
                               Return vString
                           End Function

                Case CustomControl.CustomControlValueTypeEnum.FunctionCall
                    Throw New NotImplementedException("Function Calls are not supported as Functions. This will not happen. Fuck that and all it stands for.")

                Case Else
                    Throw New NotImplementedException("Custom control value type """ & Me.CustomControl.ValueType.ToString & """ not implemented.")
            End Select
        End Function
    End Class

End Class

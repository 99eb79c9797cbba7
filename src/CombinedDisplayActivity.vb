' Narrowing conversions return the entity held in one slot. Converting to JobActivity or
' DefectActivity gives Nothing when the wrapped activity is not that subtype, because the
' constructor fills those slots with TryCast.
Partial Public Class CombinedDisplayActivity

    Public Shared Narrowing Operator CType(ByVal dynamicEntity As CombinedDisplayActivity) As Activity
        Return dynamicEntity.Entity1
    End Operator

    Public Shared Narrowing Operator CType(ByVal dynamicEntity As CombinedDisplayActivity) As JobActivity
        Return dynamicEntity.Entity2
    End Operator

    Public Shared Narrowing Operator CType(ByVal dynaicEntity As CombinedDisplayActivity) As DefectActivity
        Return dynaicEntity.Entity3
    End Operator

End Class

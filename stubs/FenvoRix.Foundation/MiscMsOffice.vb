' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): MsOffice, which Office programs are installed and the running Outlook.
Namespace FenvoRix.Foundation

    ''' <summary>Which Office programs are installed, and the running Outlook: here the Office stand-in (stubs/Office).</summary>
    Public NotInheritable Class MsOffice

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsOutlookInstalled As Boolean
            Get
                Return GetInstalledVersion("Outlook.Application") > 0
            End Get
        End Property

        ''' <summary>Outlook 2007 is version 12.</summary>
        Public Shared ReadOnly Property IsOutlook2007OrLaterInstalled As Boolean
            Get
                Return GetInstalledVersion("Outlook.Application") >= 12
            End Get
        End Property

        ''' <summary>Outlook 2010 is version 14.</summary>
        Public Shared ReadOnly Property IsOutlook2010OrLaterInstalled As Boolean
            Get
                Return GetInstalledVersion("Outlook.Application") >= 14
            End Get
        End Property

        Public Shared ReadOnly Property IsExcel2007OrLaterInstalled As Boolean
            Get
                Return GetInstalledVersion("Excel.Application") >= 12
            End Get
        End Property

        ''' <summary>The stand-in's Outlook, which holds one shared in-memory profile, as the single running Outlook does.</summary>
        Public Shared Function GetOutlookApplicationInstance() As Microsoft.Office.Interop.Outlook.Application
            Return New Microsoft.Office.Interop.Outlook.Application
        End Function

        ''' <summary>The stand-in answers as version 16 for each program it holds, and 0 for any other.</summary>
        Private Shared Function GetInstalledVersion(progId As String) As Integer
            Return If(GetType(Microsoft.Office.Interop.Outlook.Application).Assembly.GetType("Microsoft.Office.Interop." & progId) IsNot Nothing, 16, 0)
        End Function

    End Class

End Namespace

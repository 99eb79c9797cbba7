' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): MsOffice, which Office programs are installed and the running Outlook.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace FenvoRix.Foundation

    ''' <summary>Looks up installed Office programs by their COM ProgID (and its current version in the registry).</summary>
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

        ''' <summary>
        ''' The running Outlook, or else a new Outlook.Application: through COM when Outlook is
        ''' registered, otherwise the interop assembly's Application class (as New would make it).
        ''' </summary>
        Public Shared Function GetOutlookApplicationInstance() As Object
            Try
                Return Marshal.GetActiveObject("Outlook.Application")
            Catch ex As Exception
            End Try
            Dim comType = Type.GetTypeFromProgID("Outlook.Application")
            If comType IsNot Nothing Then Return Activator.CreateInstance(comType)
            Dim interopType = AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetType("Microsoft.Office.Interop.Outlook.Application", False)).FirstOrDefault(Function(t) t IsNot Nothing)
            If interopType Is Nothing Then Throw New InvalidOperationException("Outlook is not installed.")
            Return Activator.CreateInstance(interopType)
        End Function

        ''' <summary>The major version under HKCR\&lt;progId&gt;\CurVer ("Outlook.Application.16" gives 16); 0 when the program isn't registered.</summary>
        Private Shared Function GetInstalledVersion(progId As String) As Integer
            Try
                If Type.GetTypeFromProgID(progId) Is Nothing Then Return 0
                Using key = Registry.ClassesRoot.OpenSubKey(progId & "\CurVer")
                    Dim curVer = TryCast(key?.GetValue(Nothing), String)
                    Dim version As Integer
                    If curVer IsNot Nothing AndAlso Integer.TryParse(curVer.Substring(curVer.LastIndexOf("."c) + 1), version) Then Return version
                    Return 1
                End Using
            Catch ex As Exception
                Return 0
            End Try
        End Function

    End Class

End Namespace

' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): WindowsUI.CsMessageBox, the framework's message box.
Imports System.Windows.Forms

Namespace FenvoRix.Foundation.WindowsUI

    ''' <summary>Shows a WinForms message box in front of the active form (when there is one).</summary>
    Public NotInheritable Class CsMessageBox

        Private Sub New()
        End Sub

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Dim owner As Form = Form.ActiveForm
            If owner IsNot Nothing Then Return MessageBox.Show(owner, text, caption, buttons, icon)
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function

    End Class

End Namespace

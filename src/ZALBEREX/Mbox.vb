Namespace ZALBEREX
''' <summary>
''' The program's message box: shows text and title over the owner with the icon of the style.
''' </summary>
Public Class Mbox

    Public Enum mbStyle
        mbCritical
        mbExclamation
        mbWarning
        mbInformation
    End Enum

    Public Shared Function MBox(ByVal owner As IWin32Window, ByVal text As String, ByVal style As mbStyle, ByVal title As String) As DialogResult
        Dim icon As MessageBoxIcon
        Select Case style
            Case mbStyle.mbCritical
                icon = MessageBoxIcon.Error
            Case mbStyle.mbExclamation
                icon = MessageBoxIcon.Exclamation
            Case mbStyle.mbWarning
                icon = MessageBoxIcon.Warning
            Case Else
                icon = MessageBoxIcon.Information
        End Select
        Return MessageBox.Show(owner, text, title, MessageBoxButtons.OK, icon)
    End Function

End Class
End Namespace

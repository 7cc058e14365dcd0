Namespace Windows.Forms

    Public Enum Icons
        Properties
        Alert
        ico_Warning_24
        arrow3_16
        eks_16
        ok_green_asteriks2_16
        KomError
        Communication
        [Error]
        Check
    End Enum

    ''' <summary>
    ''' Gives the icons of the controls. No art ships with the library, so each one is the nearest
    ''' system icon at the size asked for.
    ''' </summary>
    Public NotInheritable Class IconStorage

        Private Sub New()
        End Sub

        Public Shared Function GetIcon(ByVal Icon As Icons, ByVal Size As Integer) As Icon
            Dim icoSystem As Icon
            Select Case Icon
                Case Icons.Alert, Icons.ico_Warning_24
                    icoSystem = SystemIcons.Warning
                Case Icons.eks_16, Icons.KomError, Icons.Error
                    icoSystem = SystemIcons.Error
                Case Icons.ok_green_asteriks2_16, Icons.Check
                    icoSystem = SystemIcons.Information
                Case Else
                    icoSystem = SystemIcons.Application
            End Select
            Return New Icon(icoSystem, Size, Size)
        End Function

    End Class

End Namespace

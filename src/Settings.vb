Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono writes a setting that still holds its default as a blank value, so the default is
        ''' lost after the first Save. Setting each such value explicitly keeps it.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each v As System.Configuration.SettingsPropertyValue In PropertyValues
                If v.UsingDefaultValue Then Me(v.Name) = v.PropertyValue
            Next
        End Sub

    End Class

End Namespace

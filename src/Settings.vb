Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono raises no SettingsSaving and writes a setting that was never set as a blank value,
        ''' so its default is lost after the first Save. Setting each value before saving keeps it.
        ''' </summary>
        Public Overrides Sub Save()
            For Each p As System.Configuration.SettingsProperty In Properties
                Me(p.Name) = Me(p.Name)
            Next
            MyBase.Save()
        End Sub

    End Class

End Namespace

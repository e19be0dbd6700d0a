Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Settings still at their default are stored with their value; Mono's settings provider
        ''' would otherwise write them empty and a later load would read "" in place of the default.
        ''' Mono marks a value as default only once it has been read, so each value is read first.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As System.Configuration.SettingsPropertyValue In PropertyValues
                Dim current As Object = value.PropertyValue
                If value.UsingDefaultValue Then value.PropertyValue = current
            Next
        End Sub

    End Class

End Namespace

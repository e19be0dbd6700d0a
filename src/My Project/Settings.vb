Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Settings still at their default are stored with their value; Mono's settings provider
        ''' would otherwise write them empty and a later load would read "" in place of the default.
        ''' A setting not read in this run is read first: only then does Mono mark it as default.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As System.Configuration.SettingsPropertyValue In PropertyValues
                Dim current As Object = value.PropertyValue
                If value.UsingDefaultValue Then value.PropertyValue = current
            Next
        End Sub

    End Class

End Namespace

Namespace My
    
    Partial Friend NotInheritable Class MySettings
        ' Mono's settings provider saves a setting still at its default as empty text, and an
        ' empty Texture names no folder; assigning each default before a save writes it out.
        Private Sub WriteDefaults(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each value As Configuration.SettingsPropertyValue In PropertyValues
                If value.UsingDefaultValue Then Me(value.Name) = value.PropertyValue
            Next
        End Sub
    End Class
End Namespace

''' <summary>
''' Exposes TimeSpan.MinValue as a shared read-only minimum time value.
''' </summary>
Friend NotInheritable Class TimeLimits

    Public Shared ReadOnly MinimumTime As TimeSpan = TimeSpan.MinValue

End Class
